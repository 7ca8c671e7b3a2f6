' Base class for the per-function settings objects in this namespace. It keeps the function's
' record, unpacks the record's flag number into a boolean array, and drives a setup screen whose
' labels, combos, input boxes and flags control are handed in by the caller. The caller first
' wires the controls in through the Init methods. A subclass's InitSetupScreen override then
' captions and shows the controls it needs and calls this InitSetupScreen last, which loads every
' wired control from the record. Shared helpers fill drawer combos with fixed choices whose item
' data are the enum values below.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    ''' <summary>
    ''' Subclasses add a Flags enum whose values index m_arrFlag1, plus fields that their
    ''' constructors copy from the record; the control fields are only assigned by the Init methods.
    ''' </summary>
    Public Class cBaseFunctionFlags

#Region " Fields "
        '-------------------------------------------------------------------------------

        Protected m_objRec As cFunctionsRec

        ''' <summary>
        ''' The upper bound of 16 gives 17 elements. The constructor fills elements 1 to 16 and
        ''' never sets element 0, so every Flags enum here starts at 1 and must stay at 16 or below.
        ''' </summary>
        Protected m_arrFlag1(16) As Boolean

        ''' <summary>
        ''' Control references stored by the Init methods. The Enabled, Visible and InitSetupScreen
        ''' methods use them without Nothing checks, so the matching Init call has to come first.
        ''' </summary>
        Protected m_objlblCombo1 As Label
        Protected m_objCombo1 As ComboBoxEx
        Protected m_objlblCombo2 As Label
        Protected m_objCombo2 As ComboBoxEx
        Protected m_objlblDoubleVal1 As Label
        Protected m_objtxtDoubleVal1 As InputBox

        Protected m_objlblDoubleVal2 As Label
        Protected m_objtxtDoubleVal2 As InputBox

        Protected m_objlblStringVal1 As Label
        Protected m_objtxtStringVal1 As InputBox

        Protected m_objlblStringVal2 As Label
        Protected m_objtxtStringVal2 As InputBox

        Protected m_objFlagsControl As FlagsControl

#End Region


#Region "Enum"
        ''' <summary>
        ''' Item data for InitDrawerCombo. For example, None (0) is the "Dont Open Drawer" entry and
        ''' ClerkAssignedDrawers (4) is "Clerk Assigned".
        ''' </summary>
        Public Enum DrawerFlags
            None = 0
            Drawer1 = 1
            Drawer2 = 2
            BothDrawers = 3
            ClerkAssignedDrawers = 4
        End Enum
        '-------------------------------------------------------------------------------
        Public Enum ClerkDrawerFlags
            ''' <summary>
            ''' Item data for InitClerkDrawerCombo. Values 1 to 3 match DrawerFlags, but 0 here
            ''' means Media Control rather than no drawer.
            ''' </summary>
            MediaControl = 0
            Drawer1 = 1
            Drawer2 = 2
            BothDrawers = 3
        End Enum
#End Region


#Region "Methods"
        '-------------------------------------------------------------------------------
        Public Shared Sub InitDrawerCombo(ByVal objCombo As ComboBoxEx)
            ' Rebuilds the combo with one 500-wide column and five items in enum order. Each
            ' item's data is the DrawerFlags value itself, so choosing "Both Drawers" carries 3.
            Dim objItem As ComboBoxExItem

            ' Clearing first means a second call on the same combo does not duplicate the entries.
            objCombo.Items.Clear()
            objCombo.AddCol(1, 500)

            objItem = New ComboBoxExItem
            objItem.ItemData = DrawerFlags.None
            objItem.Col(1) = "Dont Open Drawer"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = DrawerFlags.Drawer1
            objItem.Col(1) = "Drawer 1"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = DrawerFlags.Drawer2
            objItem.Col(1) = "Drawer 2"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = DrawerFlags.BothDrawers
            objItem.Col(1) = "Both Drawers"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = DrawerFlags.ClerkAssignedDrawers
            objItem.Col(1) = "Clerk Assigned"
            objCombo.Items.Add(objItem)
        End Sub
        '-------------------------------------------------------------------------------
        Public Shared Sub InitClerkDrawerCombo(ByVal objCombo As ComboBoxEx)
            ' Same pattern as InitDrawerCombo, but with four ClerkDrawerFlags items and no "Clerk
            ' Assigned" entry.
            Dim objItem As ComboBoxExItem

            objCombo.Items.Clear()
            objCombo.AddCol(1, 500)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.MediaControl
            objItem.Col(1) = "Media Control"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.Drawer1
            objItem.Col(1) = "Drawer 1"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.Drawer2
            objItem.Col(1) = "Drawer 2"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.BothDrawers
            objItem.Col(1) = "Both Drawers"
            objCombo.Items.Add(objItem)
        End Sub
        '-------------------------------------------------------------------------------
        Public Shared Sub InitClerkDrawerCombo(ByVal objCombo As ComboBoxEx2)
            ' Overload for ComboBoxEx2 that has the same items and order as the ComboBoxEx
            ' version, so a change to one list has to be copied to the other.
            Dim objItem As ComboBoxExItem

			objCombo.Items.Clear()

			objCombo.AddCol(1, 500)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.MediaControl
            objItem.Col(1) = "Media Control"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.Drawer1
            objItem.Col(1) = "Drawer 1"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.Drawer2
            objItem.Col(1) = "Drawer 2"
            objCombo.Items.Add(objItem)

            objItem = New ComboBoxExItem
            objItem.ItemData = ClerkDrawerFlags.BothDrawers
            objItem.Col(1) = "Both Drawers"
            objCombo.Items.Add(objItem)
        End Sub
		'-------------------------------------------------------------------------------
		Public Shared Sub InitDrawerCombo(ByVal objCombo As ComboBoxEx2)
			' ComboBoxEx2 counterpart of the first InitDrawerCombo; keep its five items and their
			' order in step with that version.
			Dim objItem As ComboBoxExItem

			objCombo.Items.Clear()

			objCombo.AddCol(1, 500)

			objItem = New ComboBoxExItem
			objItem.ItemData = DrawerFlags.None
			objItem.Col(1) = "Dont Open Drawer"
			objCombo.Items.Add(objItem)

			objItem = New ComboBoxExItem
			objItem.ItemData = DrawerFlags.Drawer1
			objItem.Col(1) = "Drawer 1"
			objCombo.Items.Add(objItem)

			objItem = New ComboBoxExItem
			objItem.ItemData = DrawerFlags.Drawer2
			objItem.Col(1) = "Drawer 2"
			objCombo.Items.Add(objItem)

			objItem = New ComboBoxExItem
			objItem.ItemData = DrawerFlags.BothDrawers
			objItem.Col(1) = "Both Drawers"
			objCombo.Items.Add(objItem)

			objItem = New ComboBoxExItem
			objItem.ItemData = DrawerFlags.ClerkAssignedDrawers
			objItem.Col(1) = "Clerk Assigned"
			objCombo.Items.Add(objItem)
		End Sub
		'-------------------------------------------------------------------------------
		Public Sub InitCombo1(ByRef objLabel As Label, ByRef objCombo As ComboBoxEx)
            ' The form's own controls are stored, not copies, so later Text and Visible changes
            ' made through these fields show on the form.
            m_objlblCombo1 = objLabel
            m_objCombo1 = objCombo
        End Sub
        '-------------------------------------------------------------------------------
        Public Overridable Sub ComboChanged(ByVal objCombo As ComboBox, ByVal iCombo As Integer)
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub InitCombo2(ByRef objLabel As Label, ByRef objCombo As ComboBoxEx)
            m_objlblCombo2 = objLabel
            m_objCombo2 = objCombo
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub InitDoubleValue1(ByRef objLabel As Label, ByRef objTxtDoubleVal As InputBox)
            m_objlblDoubleVal1 = objLabel
            m_objtxtDoubleVal1 = objTxtDoubleVal
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub InitDoubleValue2(ByRef objLabel As Label, ByRef objTxtDoubleVal As InputBox)
            m_objlblDoubleVal2 = objLabel
            m_objtxtDoubleVal2 = objTxtDoubleVal
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub InitStringValue1(ByRef objLabel As Label, ByRef objTxtStringVal As InputBox)
            m_objlblStringVal1 = objLabel
            m_objtxtStringVal1 = objTxtStringVal
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub InitStringValue2(ByRef objLabel As Label, ByRef objTxtStringVal As InputBox)
            m_objlblStringVal2 = objLabel
            m_objtxtStringVal2 = objTxtStringVal
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub InitFlags1(ByRef objFlagsControl As FlagsControl)
            m_objFlagsControl = objFlagsControl
        End Sub
        '-------------------------------------------------------------------------------

        Public Sub Combo1Enabled(ByRef szCaption As String)
            m_objlblCombo1.Text = szCaption
            m_objlblCombo1.Visible = True
            m_objCombo1.Visible = True
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub Combo1Visible(ByRef bVisible As Boolean)
            ' The label and the combo are shown or hidden together.
            m_objlblCombo1.Visible = bVisible
            m_objCombo1.Visible = bVisible
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub Combo2Visible(ByRef bVisible As Boolean)
            m_objlblCombo2.Visible = bVisible
            m_objCombo2.Visible = bVisible
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub Combo2Enabled(ByRef szCaption As String)
            m_objlblCombo2.Text = szCaption
            m_objlblCombo2.Visible = True
            m_objCombo2.Visible = True
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub DoubleValue1Enabled(ByRef iDp As Integer, ByRef szCaption As String)
            ' iDp sets the box's decimal places. The shown callers pass 0, which makes the box
            ' take whole-number entries.
            m_objlblDoubleVal1.Text = szCaption
            m_objlblDoubleVal1.Visible = True
            m_objtxtDoubleVal1.Visible = True
            m_objtxtDoubleVal1.DecimalPlaces = iDp
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub DoubleValue2Enabled(ByRef iDp As Integer, ByRef szCaption As String)
            m_objlblDoubleVal2.Text = szCaption
            m_objlblDoubleVal2.Visible = True
            m_objtxtDoubleVal2.Visible = True
            m_objtxtDoubleVal2.DecimalPlaces = iDp
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub StringValue1Enabled(ByRef szCaption As String, ByRef ePopupType As InputBox.MaskOptions, ByVal iMaxChars As Integer, ByVal iWidth As Integer)
            ' A max length below 1 falls back to 100 characters. For example, 0 gives 100, while
            ' 30 stays 30.
            If iMaxChars < 1 Then
                iMaxChars = 100
            End If
            ' Decimal places are forced to 0 for a text box, and the popup type comes from the
            ' caller's mask option.
            m_objtxtStringVal1.DecimalPlaces = 0
            m_objtxtStringVal1.PopupType = ePopupType
            m_objtxtStringVal1.MaxLength = iMaxChars

            m_objlblStringVal1.Text = szCaption
            m_objlblStringVal1.Visible = True
            m_objtxtStringVal1.Visible = True
            ' The width is changed only for a positive value, so 0 keeps the width set on the
            ' form.
            If iWidth > 0 Then
                m_objtxtStringVal1.Width = iWidth
            End If
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub StringValue1Disabled()
            m_objlblStringVal1.Visible = False
            m_objtxtStringVal1.Visible = False
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub StringValue2Enabled(ByRef szCaption As String, ByRef ePopupType As InputBox.MaskOptions, ByVal iMaxChars As Integer)
            ' Uses the same 100-character fallback as StringValue1Enabled, but this variant has no
            ' width parameter.
            If iMaxChars < 1 Then
                iMaxChars = 100
            End If
            m_objtxtStringVal2.DecimalPlaces = 0
            m_objtxtStringVal2.PopupType = ePopupType
            m_objtxtStringVal2.MaxLength = iMaxChars

            m_objlblStringVal2.Text = szCaption
            m_objlblStringVal2.Visible = True
            m_objtxtStringVal2.Visible = True
        End Sub
        '-------------------------------------------------------------------------------
        Public Sub Flags1Enabled(ByVal bVisible As Boolean)
            ' Unlike the other Enabled methods, this one takes a visibility value, so True shows
            ' the flags control and False hides it.
            m_objFlagsControl.Visible = bVisible
        End Sub
        '-------------------------------------------------------------------------------
        Public Overridable Sub SetDefaults(ByRef comDropDown1 As ComboBoxEx, ByRef comDropDown2 As ComboBoxEx, ByRef txtDoubleVal1 As InputBox, ByRef txtStringVal1 As InputBox, ByRef txtStringVal2 As InputBox, ByRef FlagsControl1 As FlagsControl, ByRef txtDoubleVal2 As InputBox)
        End Sub
        '-------------------------------------------------------------------------------
        Public Overridable Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' Runs after the subclass has captioned its controls and filled its combos, so each
            ' control gets its record value once its items exist. This replaces the record stored
            ' by the constructor, and the record is read without a Nothing check, so one must be
            ' passed here.
            m_objRec = objrec

            ' The whole flag number goes to the flags control; m_arrFlag1 is not unpacked again
            ' from this record.
            m_objFlagsControl.Flag = m_objRec.m_lFlag1

            ' Both combos are loaded even when a subclass leaves them hidden, so every control has
            ' to be wired, not only the ones that are shown.
            m_objCombo1.SelectedItemData = m_objRec.m_lDropDownVal1
            m_objCombo2.SelectedItemData = m_objRec.m_lDropDownVal2

            ' CStr formats the double in the current culture, so 2.0 shows as "2" and 2.5 as
            ' "2.5".
            m_objtxtDoubleVal1.Text = CStr(m_objRec.m_dDoubleVal1)
            m_objtxtDoubleVal2.Text = CStr(m_objRec.m_dDoubleVal2)

            m_objtxtStringVal1.Text = m_objRec.m_szStringVal1
            m_objtxtStringVal2.Text = m_objRec.m_szStringVal2
        End Sub

#End Region


#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            ' A Nothing record is accepted here. In that case the flags stay False and subclass
            ' fields keep their defaults.
            m_objRec = objrec

            If m_objRec Is Nothing = False Then
                ' Elements 1 to 16 are passed one by one, together with the record's flag number,
                ' to cRecordset.ConvertDecimalToFlag. These are the same elements that the
                ' subclasses' GetFlag accessors read.
                Call cRecordset.ConvertDecimalToFlag(m_objRec.m_lFlag1, m_arrFlag1(1), m_arrFlag1(2), m_arrFlag1(3), m_arrFlag1(4), m_arrFlag1(5), m_arrFlag1(6), m_arrFlag1(7), m_arrFlag1(8), m_arrFlag1(9), m_arrFlag1(10), m_arrFlag1(11), m_arrFlag1(12), m_arrFlag1(13), m_arrFlag1(14), m_arrFlag1(15), m_arrFlag1(16))
            End If
        End Sub

#End Region

    End Class
End Namespace
