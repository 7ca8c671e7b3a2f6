' Configures the mobile-number function. Setup fills combo 1 with seating areas headed by "<NONE>"
' and labels three flags for bill allocation and wait-list handling. The constructor copies the
' chosen area into m_lSeatingArea.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cMobileNumber
        Inherits cBaseFunctionFlags
        ''' <summary>
        ''' The seating area for the waiting list, taken from m_lDropDownVal1. It is 0 when no
        ''' record exists.
        ''' </summary>
        Public m_lSeatingArea As Long

        Public Enum Flags
            AllocateBillNumber = 1
            AddToWaitListOnStoreTable = 2
            AddToWaitListOnStoreTab = 3
        End Enum

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' The combo is emptied and given a single 500-wide column before cSeatingAreas adds
            ' its rows. This keeps repeated setup from leaving old entries in the list.
            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)


            Dim objSeats As New EposDatabase.cSeatingAreas
            objSeats.InitCombo(m_objCombo1, "<NONE>")
            Combo1Enabled("Save To Waiting List:")

            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.AllocateBillNumber) = "Allocate Bill Number"
            m_objFlagsControl.FlagText(Flags.AddToWaitListOnStoreTable) = "Add To WaitList On Store Table"
            m_objFlagsControl.FlagText(Flags.AddToWaitListOnStoreTab) = "Add To WaitList On Store Tab"
            Flags1Enabled(True)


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
