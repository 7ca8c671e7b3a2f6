' Sets up which table information to show. Combo 1 lists eight modes, from NONE to course status,
' and the constructor stores the chosen code in m_eMode. No flags are labelled, and the single
' Flags member is 0.
Namespace FunctionFlags
Public Class cShowTableInfo
    Inherits cBaseFunctionFlags

    Enum Flags
        ''' <summary>
        ''' The only flag value is 0, so the indexer reads slot 0, unlike the other functions here,
        ''' which start at 1.
        ''' </summary>
        NONE = 0
    End Enum

    ''' <summary>
    ''' The combo offers all eight members, each with its own value as item data.
    ''' </summary>
    Public Enum eMode
        eNONE = 0
        eShowOwner = 1
        eTimeOpened = 2
        eTimeLastOrdered = 3
        eSubTotal = 4
        eCovers = 5
        eBillPrinted = 6
        eCourseStatus = 7
    End Enum
    Public m_eMode As eMode

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        Me.m_objCombo1.Items.Clear()

        ' One column of width 500 holds each item's text in Text(1).
        Me.m_objCombo1.AddCol(1, 500)

        '/*
        ' * NONE
        ' */
        Dim objComboItem As New CustomControl.ComboBoxExItem()

        objComboItem.ItemData = eMode.eNONE
        objComboItem.Text(1) = "NONE"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Show Owner */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eShowOwner
        objComboItem.Text(1) = "Show Owner"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Time Opened */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eTimeOpened
        objComboItem.Text(1) = "Time Opened"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Time Last Ordered */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eTimeLastOrdered
        objComboItem.Text(1) = "Time Last Ordered"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Sub Total */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eSubTotal
        objComboItem.Text(1) = "SubTotal"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Covers */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eCovers
        objComboItem.Text(1) = "Covers"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Bill Printed */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eBillPrinted
        ' eBillPrinted is shown as "Time Since Bill Print", but the stored code is still 6.
        objComboItem.Text(1) = "Time Since Bill Print"
        Me.m_objCombo1.Items.Add(objComboItem)

        '/* Course Status */
        objComboItem = New CustomControl.ComboBoxExItem()
        objComboItem.ItemData = eMode.eCourseStatus
        objComboItem.Text(1) = "Course Status"
        Me.m_objCombo1.Items.Add(objComboItem)

        ' Combo 1 is labelled only after all eight items are in.
        Me.Combo1Enabled("Mode:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        '/* Setup from Parent Data */
        If (Not Me.m_objRec Is Nothing) Then
            ' Converted implicitly to eMode; for example, a stored 5 becomes eCovers.
            Me.m_eMode = Me.m_objRec.m_lDropDownVal1
        End If
    End Sub

    Default ReadOnly Property GetFlag(ByVal eFlag As cShowTableInfo.Flags) As Boolean
        Get
            Return Me.m_arrFlag1(eFlag)
        End Get
    End Property
End Class
End Namespace
