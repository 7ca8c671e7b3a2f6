' Configures the kitchen order view: combo 1 picks which orders to show, and combo 2 picks the
' seating area, with an "All Areas" entry. The constructor stores both choices. Flag descriptions
' are cleared and Flags1Enabled is not called.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cViewKitchenOrders
        Inherits cBaseFunctionFlags
        Public m_eOrderType As enumShowOrders
        Public m_lSeatingArea As Long

        ''' <summary>
        ''' Numbered implicitly 0, 1 and 2, matching the item data of combo 1 and the stored
        ''' m_lDropDownVal1. eALL is the value when no record exists.
        ''' </summary>
        Public Enum enumShowOrders
            eALL
            eInPreparation
            eReadyForCollection
        End Enum

        Public Enum Flags
            NONE = 1
        End Enum

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objFlagsControl.ClearFlagDescriptions()
            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("All", enumShowOrders.eALL))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("In Preparation", enumShowOrders.eInPreparation))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Ready For Collection", enumShowOrders.eReadyForCollection))
            Combo1Enabled("Show Orders:")


            ' Emptied and given one 500-wide column before cSeatingAreas fills it.
            m_objCombo2.Items.Clear()
            m_objCombo2.AddCol(1, 500)


            Dim objSeats As New EposDatabase.cSeatingAreas
            objSeats.InitCombo(m_objCombo2, "All Areas")
            Combo2Enabled("Area:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
                ' The stored number is converted implicitly, so 2 gives eReadyForCollection.
                Me.m_eOrderType = Me.m_objRec.m_lDropDownVal1
                Me.m_lSeatingArea = Me.m_objRec.m_lDropDownVal2
            End If

        End Sub

    End Class

End Namespace
