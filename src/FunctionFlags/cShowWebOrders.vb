' Configures the web-orders view with four display flags and no combos. Setup labels slots 1 to 4
' and enables the flag control before the base setup. Callers read each option with
' obj(Flags.ShowPhone) and similar calls.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cShowWebOrders
        Inherits cBaseFunctionFlags

        Public Enum Flags
            ShowForcePrintToKP = 1
            ShowReference = 2
            ShowPrintCountdown = 3
            ShowPhone = 4
        End Enum

        ''' <summary>
        ''' The enum value is the index into m_arrFlag1, so ShowPhone reads element 4.
        ''' </summary>
        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.ShowForcePrintToKP) = "Show Force Print To KP"
            m_objFlagsControl.FlagText(Flags.ShowReference) = "Show Reference"
            m_objFlagsControl.FlagText(Flags.ShowPrintCountdown) = "Show CountDown To Print"
            m_objFlagsControl.FlagText(Flags.ShowPhone) = "Show Phone No"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            ' Nothing is copied from the record, because every setting here is a flag read through
            ' GetFlag.
            If Me.m_objRec Is Nothing = False Then
            End If

        End Sub
    End Class
End Namespace
