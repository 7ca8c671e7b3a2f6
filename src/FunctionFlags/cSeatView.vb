' Configures the seat-view function with a single flag captioned "Use Covers For Seats" and no
' other setup fields; the indexer returns that flag from slot 1.
Namespace FunctionFlags
    Public Class cSeatView
        Inherits cBaseFunctionFlags


        Public Enum Flags
            ''' <summary>
            ''' The member name is spelt UseCoversFopSeats, and callers must use it as written.
            ''' </summary>
            UseCoversFopSeats = 1
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            'flags

            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.UseCoversFopSeats) = "Use Covers For Seats"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)


        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property
    End Class

End Namespace
