' Configures the set-PLU-stock-quantity function with two flags, captioned as defaults for
' disabling a PLU at zero quantity and for countdown, and read back by enum number.
Namespace FunctionFlags
    Public Class cSetPLUStockQty
        Inherits cBaseFunctionFlags


        Public Enum Flags
            DisablePLUOnZeroQtyDefault = 1
            CountDownEnabledDefault = 2
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)


            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.DisablePLUOnZeroQtyDefault) = "Disable PLU On Zero Qty Default"
            m_objFlagsControl.FlagText(Flags.CountDownEnabledDefault) = "CountDown Enabled Default"
            Flags1Enabled(True)


            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            ' No fields are loaded from the record, since the function keeps only flags.
            MyBase.New(objrec)

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                ' DisablePLUOnZeroQtyDefault reads slot 1 and CountDownEnabledDefault slot 2.
                Return m_arrFlag1(eFlag)
            End Get
        End Property


    End Class

End Namespace
