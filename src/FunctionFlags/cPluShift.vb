' Configures the PLU-shift function with one flag and a numeric "Shift By" field; the constructor
' copies the stored double into m_lShiftBy.
Namespace FunctionFlags

    Public Class cPluShift
        Inherits cBaseFunctionFlags

        'Plu Shift Flags
        Public Enum Flags
            ShiftStaysAfterItem = 1
        End Enum

        Public m_lShiftBy As Long

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.ShiftStaysAfterItem) = "Shift Stays After Item"

            Flags1Enabled(True)


            DoubleValue1Enabled(0, "Shift By:")


            ' Called after both the flag caption and the numeric field are set up.
            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' Converting to Long rounds rather than truncates: a stored 1.6 gives a shift of
                ' 2.
                m_lShiftBy = m_objRec.m_dDoubleVal1
            End If

        End Sub


        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class


End Namespace
