' Configures the pager-number function, which has no labelled flags. Setup offers a seating-area
' combo headed by "<NONE>". The constructor stores the chosen area in m_lSeatingArea, which
' defaults to 0.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cPagerNumber
        Inherits cBaseFunctionFlags
        Public m_lSeatingArea As Long

        Public Enum Flags
            ''' <summary>
            ''' This is the sole member. InitSetupScreen neither labels slot 1 nor calls
            ''' Flags1Enabled.
            ''' </summary>
            NONE = 1
        End Enum

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' Cleared and set to one 500-wide column before the seating areas are loaded.
            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)


            Dim objSeats As New EposDatabase.cSeatingAreas
            objSeats.InitCombo(m_objCombo1, "<NONE>")
            Combo1Enabled("Save To Waiting List:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_lSeatingArea = 0
            If Me.m_objRec Is Nothing = False Then
                Me.m_lSeatingArea = Me.m_objRec.m_lDropDownVal1
            End If

        End Sub

    End Class

End Namespace
