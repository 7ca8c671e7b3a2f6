' Configures the next-seat function: a numeric field for the seat number and two flags. The
' constructor reads the record's first double value into m_lSeatNo, and the indexer reports the
' flags.
Namespace FunctionFlags



    Public Class cNextSeat
        Inherits cBaseFunctionFlags

        Public Enum Flags
            AllocateSeatIfDoesNotExist = 1
            PreviousSeat = 2
        End Enum

        Public m_lSeatNo As Long = 0

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            DoubleValue1Enabled(0, "Seat No:")

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.AllocateSeatIfDoesNotExist) = "Allocate Seat If Does Not Exist"
            m_objFlagsControl.FlagText(Flags.PreviousSeat) = "Previous Seat"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                ' Converting the double to Long rounds to the nearest whole number with halves
                ' going to even, so 2.5 becomes seat 2 and 3.5 becomes seat 4.
                m_lSeatNo = m_objRec.m_dDoubleVal1
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class


End Namespace
