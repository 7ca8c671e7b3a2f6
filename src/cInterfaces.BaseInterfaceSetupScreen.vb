' Builds an interface's setup screen from a table of field definitions, each keyed by a field
' position in the underlying record m_objRec. LoadRecord first hides every pooled control in
' m_arrControl. It then claims one named control per definition, lays the controls out in
' label/control rows, and fills them from the record or from defaults. MapValues copies the edited
' values back by field type, and SaveRecord calls it before m_objRec.Update, so LoadRecord must
' run first to attach controls. ReposControls re-stacks only the rows still marked visible. The
' subclasses register their fields in their constructors, add typed record accessors, and react to
' combo selections.
Partial Public Class cInterfaces
    Inherits cRecordset

    Partial Public Class cBaseInterfaceRec

        ''' <summary>
        ''' Data type of a field; it picks which typed record accessor is used (StringField,
        ''' LongField, DoubleField) when loading and mapping. A field typed eNone is neither loaded
        ''' nor written back.
        ''' </summary>
        Public Enum eNumFieldType
            eNone
            eText
            eLong
            eDouble
        End Enum

        ''' <summary>
        ''' Kind of screen control a field gets. eNone matches no case in LoadRecord, so such a
        ''' field gets no control and is skipped by MapValues.
        ''' </summary>
        Public Enum eNumControlType
            eNone
            eInputBox
            eComboBox
            eFlagsControl
            eEnquiry
        End Enum


        ''' <summary>
        ''' Pairs a field's caption label with its input control and keeps its own visibility flag.
        ''' A control's Visible property can read False while its parent is hidden, so ReposControls
        ''' relies on m_bVisibleState instead.
        ''' </summary>
        Public Class cControlRec
            Public m_lblLabel As Label
            Public m_objControl As Control
            Public m_bVisibleState As Boolean

            ''' <summary>
            ''' Sets the flag before the controls so the intended state is recorded even when the
            ''' label or control is Nothing.
            ''' </summary>
            Public Sub HideControl()
                m_bVisibleState = False
                If (Not m_lblLabel Is Nothing) Then
                    m_lblLabel.Visible = False
                End If
                If (Not m_objControl Is Nothing) Then
                    m_objControl.Visible = False
                End If
            End Sub
            Public Sub ShowControl()
                m_bVisibleState = True
                If (Not m_lblLabel Is Nothing) Then
                    m_lblLabel.Visible = True
                End If
                If (Not m_objControl Is Nothing) Then
                    m_objControl.Visible = True
                End If

            End Sub

            ''' <summary>
            ''' Reads a string from whichever control type is attached. An input box gives its text,
            ''' a combo gives the selected item's ItemData rather than its displayed text, and a
            ''' button gives its caption. Anything else, or a combo with no selection, yields an
            ''' empty string. Setting the value only reaches input boxes and buttons, so writes to a
            ''' combo are ignored.
            ''' </summary>
            Public Property TextValue As String
                Get
                    Dim szResult As String
                    Dim objInput As CustomControl.InputBox
                    Dim objCombo As CustomControl.ComboBoxEx
                    Dim objbutton As CustomControl.fsButton
                    Dim objitem As CustomControl.ComboBoxExItem

                    szResult = String.Empty

                    objInput = TryCast(m_objControl, CustomControl.InputBox)
                    If (Not objInput Is Nothing) Then
                        szResult = objInput.Text
                    Else
                        objCombo = TryCast(m_objControl, CustomControl.ComboBoxEx)
                        If (Not objCombo Is Nothing) Then
                            objitem = objCombo.SelectedItem
                            If (Not objitem Is Nothing) Then
                                If (objitem.ItemData Is Nothing) Then
                                    szResult = String.Empty
                                Else
                                    szResult = objitem.ItemData
                                End If
                            Else
                                szResult = String.Empty
                            End If
                        Else
                            objbutton = TryCast(m_objControl, CustomControl.fsButton)
                            If (Not objbutton Is Nothing) Then
                                szResult = objbutton.Text
                            Else
                                szResult = String.Empty
                            End If
                        End If
                    End If
                    Return szResult
                End Get
                Set(szValue As String)
                    Dim objInput As CustomControl.InputBox
                    Dim objbutton As CustomControl.fsButton

                    objInput = TryCast(m_objControl, CustomControl.InputBox)
                    If (Not objInput Is Nothing) Then
                        objInput.Text = szValue
                    Else
                        objbutton = TryCast(m_objControl, CustomControl.fsButton)
                        If (Not objbutton Is Nothing) Then
                            objbutton.Text = szValue
                        End If
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Numeric read of the control: an input box parses its own value and a combo returns
            ''' the selected item's DoubleItemData. Any other control, or no selection, gives 0.
            ''' Only an input box accepts a write.
            ''' </summary>
            Public Property doubleValue As Double
                Get
                    Dim dblResult As Double = 0.0
                    Dim objInput As CustomControl.InputBox
                    Dim objCombo As CustomControl.ComboBoxEx
                    Dim objitem As CustomControl.ComboBoxExItem

                    objInput = TryCast(m_objControl, CustomControl.InputBox)
                    If (Not objInput Is Nothing) Then
                        dblResult = objInput.DoubleValue
                    Else
                        objCombo = TryCast(m_objControl, CustomControl.ComboBoxEx)
                        If (Not objCombo Is Nothing) Then
                            objitem = objCombo.SelectedItem
                            If (Not objitem Is Nothing) Then
                                dblResult = objitem.DoubleItemData
                            Else
                                dblResult = 0.0
                            End If
                        Else
                            dblResult = 0.0
                        End If
                    End If

                    ' Assigning to the property's own name inside Get sets the value the getter
                    ' returns.
                    doubleValue = dblResult
                End Get
                Set(dblValue As Double)
                    Dim objInput As CustomControl.InputBox

                    objInput = TryCast(m_objControl, CustomControl.InputBox)
                    If (Not objInput Is Nothing) Then
                        ' The Double is converted to text implicitly, so the box shows it in the
                        ' current culture's number format.
                        objInput.Text = dblValue
                    End If
                End Set
            End Property
            ''' <summary>
            ''' Like doubleValue, but a flags control also answers, returning its combined Flag
            ''' value; this is how MapValues stores flag fields typed eLong.
            ''' </summary>
            Public Property LongValue As Long
                Get
                    Dim lngResult As Long = 0
                    Dim objInput As CustomControl.InputBox
                    Dim objCombo As CustomControl.ComboBoxEx
                    Dim objitem As CustomControl.ComboBoxExItem
                    Dim objFlags As CustomControl.FlagsControl

                    objInput = TryCast(m_objControl, CustomControl.InputBox)
                    If (Not objInput Is Nothing) Then
                        lngResult = objInput.LongValue
                    Else
                        objCombo = TryCast(m_objControl, CustomControl.ComboBoxEx)
                        If (Not objCombo Is Nothing) Then
                            objitem = objCombo.SelectedItem
                            If (Not objitem Is Nothing) Then
                                lngResult = objitem.LongItemData
                            Else
                                lngResult = 0
                            End If
                        Else
                            objFlags = TryCast(m_objControl, CustomControl.FlagsControl)
                            If (Not objFlags Is Nothing) Then
                                lngResult = objFlags.Flag
                            Else
                                lngResult = 0
                            End If
                        End If
                    End If

                    LongValue = lngResult
                End Get
                Set(lngValue As Long)
                    Dim objInput As CustomControl.InputBox

                    objInput = TryCast(m_objControl, CustomControl.InputBox)
                    If (Not objInput Is Nothing) Then
                        objInput.Text = lngValue
                    End If
                End Set
            End Property

            ''' <summary>
            ''' Applies the length limit, mask, password mode and decimal places from a field
            ''' definition. Only input boxes take these settings; for any other control the call has
            ''' no effect.
            ''' </summary>
            Public Sub SetInputBoxParams(iInputLen As Integer, eMask As CustomControl.InputBox.MaskOptions, bPassword As Boolean, iDP As Integer)
                Dim objinput As CustomControl.InputBox
                Dim objCombo As CustomControl.ComboBoxEx
                objinput = TryCast(m_objControl, CustomControl.InputBox)
                If (Not objinput Is Nothing) Then
                    objinput.MaxLength = iInputLen
                    objinput.PopupType = eMask
                    objinput.ISPassword = bPassword
                    objinput.DecimalPlaces = iDP
                Else
                    objCombo = TryCast(m_objControl, CustomControl.ComboBoxEx)
                    If (Not objCombo Is Nothing) Then
                    End If
                End If
            End Sub
        End Class

        ''' <summary>
        ''' One screen field: its label, layout width, character limit, control kind, option list
        ''' and default text. m_objControl stays Nothing until LoadRecord attaches a pooled control,
        ''' and fields without a control are skipped by ReposControls and MapValues.
        ''' </summary>
        Public Class cFieldDef
            Public m_iPos As Integer
            Public m_eFieldType As eNumFieldType
            Public m_szLabel As String
            Public m_iScreenWidth As Integer
            Public m_iMaxChars As Integer
            Public m_bPassword As Boolean
            Public m_eControlType As eNumControlType
            Public m_objControl As cControlRec
            ''' <summary>
            ''' Holds ComboBoxExItem objects for combo fields, and plain strings for flag fields,
            ''' where each string becomes the caption of flags 1, 2, 3 and so on.
            ''' </summary>
            Public m_arrComboItems As ArrayList
            Public m_szDefaultVal As String

            ''' <summary>
            ''' Never returns Nothing: an unset default reads as an empty string, so LoadRecord can
            ''' assign it straight to a control's Text.
            ''' </summary>
            Public Property DefaultString As String
                Get
                    Dim szResult As String
                    If (Not (m_szDefaultVal Is Nothing)) Then
                        szResult = m_szDefaultVal
                    Else
                        szResult = String.Empty
                    End If

                    Return szResult
                End Get
                Set(szValue As String)
                    m_szDefaultVal = szValue
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Default indexer, so obj(3) returns the definition for record field 3. An unknown
        ''' position returns Nothing instead of throwing, and every caller checks for that.
        ''' </summary>
        Default Public ReadOnly Property GetFieldDef(iPos As Integer) As cFieldDef
            Get
                Dim objResult As cFieldDef = Nothing

                If (m_arrFieldDefs.ContainsKey(iPos)) Then
                    objResult = m_arrFieldDefs(iPos)
                End If

                Return objResult
            End Get
        End Property

        ''' <summary>
        ''' Changes a field's caption on the live label. It then always makes the field visible,
        ''' even when no definition exists for that position.
        ''' </summary>
        Public Sub SetLabelText(iPos As Integer, szText As String)
            Dim objField As cFieldDef

            objField = GetFieldDef(iPos)
            If (Not objField Is Nothing) Then
                ' Kept as the field's label, so the ReposControls that follows shows it too.
                objField.m_szLabel = szText
                If (Not objField.m_objControl Is Nothing) Then
                    If (Not objField.m_objControl.m_lblLabel Is Nothing) Then
                        objField.m_objControl.m_lblLabel.Text = szText
                    End If
                End If

            End If

            ' Runs even when objField is Nothing; SetControlVisible ignores an unknown position.
            SetControlVisible(iPos, True)
        End Sub

        ''' <summary>
        ''' Shows or hides the field's label and control together without moving anything, so a
        ''' ReposControls call is needed to close or open the gap in the layout.
        ''' </summary>
        Public Sub SetControlVisible(iPos As Integer, bVisible As Boolean)
            Dim objField As cFieldDef

            objField = GetFieldDef(iPos)
            If (Not objField Is Nothing) Then
                If (Not objField.m_objControl Is Nothing) Then
                    If (bVisible) Then
                        objField.m_objControl.ShowControl()
                    Else
                        objField.m_objControl.HideControl()
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Reads or writes the control's plain Text property, whatever its type. For a combo this
        ''' is the displayed text, not the ItemData that TextValue returns. Missing definitions or
        ''' controls read as an empty string, and writes to them are dropped.
        ''' </summary>
        Public Property ControlText(iPos As Integer) As String
            Get
                Dim szResult As String
                Dim objFieldDef As cFieldDef

                szResult = String.Empty
                objFieldDef = GetFieldDef(iPos)
                If (Not objFieldDef Is Nothing) Then
                    If (Not objFieldDef.m_objControl Is Nothing) Then
                        If (Not objFieldDef.m_objControl.m_objControl Is Nothing) Then
                            szResult = objFieldDef.m_objControl.m_objControl.Text
                        End If
                    End If
                End If

                Return szResult
            End Get
            Set(value As String)
                Dim objFieldDef As cFieldDef

                objFieldDef = GetFieldDef(iPos)
                If (Not objFieldDef Is Nothing) Then
                    If (Not objFieldDef.m_objControl Is Nothing) Then
                        If (Not objFieldDef.m_objControl.m_objControl Is Nothing) Then
                            objFieldDef.m_objControl.m_objControl.Text = value
                        End If
                    End If
                End If

            End Set
        End Property

        ''' <summary>
        ''' Attaches a pooled control to each field definition, positions it in a single column, and
        ''' loads its value from m_objRec. If there is no record, it uses defaults instead. Always
        ''' returns True.
        ''' </summary>
        Public Overridable Function LoadRecord(objForm As Form, eType As cInterfaces.eInterfaceType) As Boolean
            Dim objFieldDef As cFieldDef
            Dim objComboItem As CustomControl.ComboBoxExItem
            Dim iTop As Integer
            Dim iNumTextBoxes As Integer = 1
            Dim iNumCombos As Integer = 1
            Dim iNumFlags As Integer = 1
            Dim iLeft As Integer = 20
            Dim iLabelWidth As Integer = 20
            Dim iInputWidth As Integer = 180
            Dim objRec As cControlRec

            ' Hides every pooled control first, so controls left over from a previously loaded
            ' interface do not stay on the form.
            If (Not (m_arrControl Is Nothing)) Then
                If (m_arrControl.Count > 0) Then
                    For Each objCtrlEntry As DictionaryEntry In m_arrControl
                        CType(objCtrlEntry.Value, cControlRec).HideControl()
                    Next
                End If
            End If
            ' Rows start 40 pixels from the top. Each row then adds the control's height plus a
            ' 2-pixel gap: a 20-pixel input puts the next row at 62.
            iTop = 40
            For Each objEntry As DictionaryEntry In m_arrFieldDefs
                objFieldDef = CType(objEntry.Value, cFieldDef)
                objRec = Nothing
                ' Input boxes and enquiry fields share the "txtstringval" counter, while combos
                ' and flags have their own. For fields ordered input, combo, input, the controls
                ' claimed are txtstringval1, comcombo1 and txtstringval2.
                Select Case objFieldDef.m_eControlType
                    Case eNumControlType.eInputBox
                        objRec = GetControl("txtstringval" & iNumTextBoxes)

                    Case eNumControlType.eEnquiry
                        objRec = GetControl("txtstringval" & iNumTextBoxes)

                    Case eNumControlType.eComboBox
                        objRec = GetControl("comcombo" & iNumCombos)

                    Case eNumControlType.eFlagsControl
                        objRec = GetControl("flags" & iNumFlags)
                End Select
                ' If no pooled control has the computed name, the field is skipped and its counter
                ' does not advance. The next field of the same kind then asks for the same name
                ' again.
                If (Not objRec Is Nothing) Then
                    If (Not objRec.m_lblLabel Is Nothing) Then
                        objRec.m_lblLabel.Top = iTop
                        objRec.m_lblLabel.Left = iLeft
                        ' Labels get the full 180-pixel column width. The input sits at 20 + 180 +
                        ' 6 = 206 pixels from the left, so every control in the column lines up.
                        objRec.m_lblLabel.Width = iInputWidth
                        objRec.m_lblLabel.Text = objFieldDef.m_szLabel & ":"
                        iLabelWidth = objRec.m_lblLabel.Width
                    End If
                    objRec.m_objControl.Top = iTop
                    objRec.m_objControl.Left = iLeft + iInputWidth + 6
                    ' Recording the pairing here is what lets SetLabelText, ControlText,
                    ' ReposControls and MapValues reach the control later by field position.
                    objFieldDef.m_objControl = objRec
                    objRec.m_objControl.Width = objFieldDef.m_iScreenWidth
                    Select Case objFieldDef.m_eControlType
                        Case eNumControlType.eFlagsControl
                            Dim objFlags As CustomControl.FlagsControl
                            Dim FlagNum As Integer

                            objFlags = TryCast(objRec.m_objControl, CustomControl.FlagsControl)
                            If (Not objFlags Is Nothing) Then
                                ' Flag captions are numbered from 1 in list order. The control's
                                ' height is then set to MaxHeight so the next row starts below all
                                ' the flags.
                                FlagNum = 1
                                objFlags.ClearFlagDescriptions()
                                If (Not objFieldDef.m_arrComboItems Is Nothing) Then
                                    For Each szItem As String In objFieldDef.m_arrComboItems
                                        objFlags.FlagText(FlagNum) = szItem
                                        FlagNum += 1
                                    Next
                                End If
                                objRec.m_objControl.Height = objFlags.MaxHeight

                                ' Only eLong flag fields load a stored value; when there is no
                                ' record they start with all flags cleared (0).
                                Select Case objFieldDef.m_eFieldType
                                    Case eNumFieldType.eText
                                    Case eNumFieldType.eLong

                                        If (Not m_objRec Is Nothing) Then
                                            objFlags.Flag = m_objRec.LongField(CInt(objEntry.Key))
                                        Else
                                            objFlags.Flag = 0
                                        End If
                                End Select

                            End If


                        ' Enquiry fields use the same text-box pool as input boxes, but with the
                        ' NoEditPopup mask. For doubles, 2 decimal places are used, as in the
                        ' input-box branch.
                        Case eNumControlType.eEnquiry

                            Select Case objFieldDef.m_eFieldType
                                Case eNumFieldType.eText
                                    objRec.SetInputBoxParams(objFieldDef.m_iMaxChars, CustomControl.InputBox.MaskOptions.NoEditPopup, objFieldDef.m_bPassword, 0)
                                    If (Not m_objRec Is Nothing) Then
                                        Dim szText As String

                                        szText = m_objRec.StringField(CInt(objEntry.Key))
                                        szText = m_objRec.StringField(CInt(objEntry.Key))
                                        ' A stored empty string falls back to the field's default,
                                        ' so a blank record shows the default text instead of an
                                        ' empty box.
                                        If (szText.Length = 0) Then
                                            szText = objFieldDef.DefaultString
                                        End If
                                        objRec.m_objControl.Text = szText
                                    Else
                                        objRec.m_objControl.Text = objFieldDef.DefaultString
                                    End If

                                Case eNumFieldType.eLong
                                    objRec.SetInputBoxParams(objFieldDef.m_iMaxChars, CustomControl.InputBox.MaskOptions.NoEditPopup, objFieldDef.m_bPassword, 0)
                                    If (Not m_objRec Is Nothing) Then
                                        ' The Long is converted to text implicitly. With no record
                                        ' the box shows "0" rather than being left empty.
                                        objRec.m_objControl.Text = m_objRec.LongField(CInt(objEntry.Key))
                                    Else
                                        objRec.m_objControl.Text = "0"
                                    End If

                                Case eNumFieldType.eDouble
                                    objRec.SetInputBoxParams(objFieldDef.m_iMaxChars, CustomControl.InputBox.MaskOptions.NoEditPopup, objFieldDef.m_bPassword, 2)
                                    If (Not m_objRec Is Nothing) Then
                                        objRec.m_objControl.Text = m_objRec.DoubleField(CInt(objEntry.Key))
                                    Else
                                        objRec.m_objControl.Text = "0"
                                    End If

                            End Select

                        ' Editable input boxes: text fields accept any characters (AlphaAll),
                        ' while long and double fields are limited to NumericOnly. Doubles are
                        ' shown to 2 decimal places.
                        Case eNumControlType.eInputBox
                            Select Case objFieldDef.m_eFieldType
                                Case eNumFieldType.eText
                                    objRec.SetInputBoxParams(objFieldDef.m_iMaxChars, CustomControl.InputBox.MaskOptions.AlphaAll, objFieldDef.m_bPassword, 0)
                                    If (Not m_objRec Is Nothing) Then
                                        Dim szText As String

                                        szText = m_objRec.StringField(CInt(objEntry.Key))
                                        szText = m_objRec.StringField(CInt(objEntry.Key))
                                        If (szText.Length = 0) Then
                                            szText = objFieldDef.DefaultString
                                        End If
                                        objRec.m_objControl.Text = szText
                                    Else
                                        objRec.m_objControl.Text = objFieldDef.DefaultString
                                    End If

                                Case eNumFieldType.eLong
                                    objRec.SetInputBoxParams(objFieldDef.m_iMaxChars, CustomControl.InputBox.MaskOptions.NumericOnly, objFieldDef.m_bPassword, 0)
                                    If (Not m_objRec Is Nothing) Then
                                        objRec.m_objControl.Text = m_objRec.LongField(CInt(objEntry.Key))
                                    Else
                                        objRec.m_objControl.Text = "0"
                                    End If

                                Case eNumFieldType.eDouble
                                    objRec.SetInputBoxParams(objFieldDef.m_iMaxChars, CustomControl.InputBox.MaskOptions.NumericOnly, objFieldDef.m_bPassword, 2)
                                    If (Not m_objRec Is Nothing) Then
                                        objRec.m_objControl.Text = m_objRec.DoubleField(CInt(objEntry.Key))
                                    Else
                                        objRec.m_objControl.Text = "0"
                                    End If

                            End Select

                        ' Rebuilds the combo each load: it clears the old items, sets up the
                        ' column, then adds this field's items. The loop variable is typed
                        ' ComboBoxExItem, so each list entry must be one.
                        Case eNumControlType.eComboBox
                            Dim objCombo As CustomControl.ComboBoxEx

                            objCombo = TryCast(objRec.m_objControl, CustomControl.ComboBoxEx)
                            If (Not objCombo Is Nothing) Then
                                objCombo.Items.Clear()
                                objCombo.AddCol(1, 700)
                                If (Not objFieldDef.m_arrComboItems Is Nothing) Then
                                    For Each objComboItem In objFieldDef.m_arrComboItems
                                        objCombo.Items.Add(CType(objComboItem, Object))
                                    Next
                                End If
                                ' Selects the entry whose item data matches the stored value, read
                                ' with the accessor for the field type. With no record, Nothing is
                                ' passed as the item data to select.
                                Select Case objFieldDef.m_eFieldType
                                    Case eNumFieldType.eText

                                        If (Not m_objRec Is Nothing) Then
                                            objCombo.SelectedItemData = m_objRec.StringField(CInt(objEntry.Key))
                                        Else
                                            objCombo.SelectedItemData = Nothing
                                        End If

                                    Case eNumFieldType.eLong

                                        If (Not m_objRec Is Nothing) Then
                                            objCombo.SelectedItemData = m_objRec.LongField(CInt(objEntry.Key))
                                        Else
                                            objCombo.SelectedItemData = Nothing
                                        End If

                                    Case eNumFieldType.eDouble
                                        If (Not m_objRec Is Nothing) Then
                                            objCombo.SelectedItemData = m_objRec.DoubleField(CInt(objEntry.Key))
                                        Else
                                            objCombo.SelectedItemData = Nothing
                                        End If
                                End Select
                            End If
                    End Select
                    ' The row's height is read after the type-specific setup, so a flags control's
                    ' enlarged height counts toward the next row's position.
                    iTop += objRec.m_objControl.Height + 2
                    objRec.ShowControl()

                    Select Case objFieldDef.m_eControlType
                        Case eNumControlType.eEnquiry
                            iNumTextBoxes += 1
                        Case eNumControlType.eInputBox
                            iNumTextBoxes += 1
                        Case eNumControlType.eComboBox
                            iNumCombos += 1
                        Case eNumControlType.eFlagsControl
                            iNumFlags += 1
                    End Select
                End If
            Next
            ' The test button goes 10 pixels below the last row; only its Top is changed, so it
            ' keeps its designed horizontal position.
            If (Me.WantTestButton) Then
                objRec = GetControl("btntest")
                If (Not objRec Is Nothing) Then
                    objRec.TextValue = TestButtonText
                    objRec.m_objControl.Top = iTop + 10
                    objRec.ShowControl()
                End If
            End If
            Return True
        End Function

        ''' <summary>
        ''' Re-stacks the rows whose m_bVisibleState is True, using the same 40-pixel start, 2-pixel
        ''' gap and 206-pixel control offset as LoadRecord. Hidden rows take no space. Labels are
        ''' rewritten from m_szLabel, which picks up captions changed through SetLabelText.
        ''' </summary>
        Public Sub ReposControls()
            Dim objFieldDef As cFieldDef
            Dim iTop As Integer = 40
            Dim iLeft As Integer = 20
            Dim iLabelWidth As Integer = 20
            Dim iInputWidth As Integer = 180

            If (m_arrFieldDefs.Count > 0) Then
                For Each objEntry As DictionaryEntry In m_arrFieldDefs
                    objFieldDef = CType(objEntry.Value, cFieldDef)
                    If (Not objFieldDef.m_objControl Is Nothing) Then
                        If (Not objFieldDef.m_objControl.m_objControl Is Nothing) Then
                            If (objFieldDef.m_objControl.m_bVisibleState) Then
                                If (Not objFieldDef.m_objControl.m_lblLabel Is Nothing) Then
                                    objFieldDef.m_objControl.m_lblLabel.Top = iTop
                                    objFieldDef.m_objControl.m_lblLabel.Left = iLeft
                                    objFieldDef.m_objControl.m_lblLabel.Width = iInputWidth
                                    objFieldDef.m_objControl.m_lblLabel.Text = objFieldDef.m_szLabel & ":"
                                    iLabelWidth = objFieldDef.m_objControl.m_lblLabel.Width
                                End If
                                objFieldDef.m_objControl.m_objControl.Top = iTop
                                objFieldDef.m_objControl.m_objControl.Left = iLeft + iInputWidth + 6
                                iTop += objFieldDef.m_objControl.m_objControl.Height + 2
                            End If
                        End If
                    End If
                Next
                ' The test button is placed and shown only if at least one visible row was laid
                ' out. With no visible rows it stays where it was.
                If (iTop > 40) Then
                    If (Me.WantTestButton) Then
                        Dim ORec As cControlRec

                        ORec = GetControl("btntest")
                        If (Not ORec Is Nothing) Then
                            ORec.TextValue = TestButtonText
                            ORec.m_objControl.Top = iTop + 10
                            ORec.ShowControl()
                        End If
                    End If
                End If
            End If
        End Sub

        ''' <summary>
        ''' Copies each attached control's value into m_objRec, using the accessor that matches the
        ''' field type and the definition's key as the field index. Fields with no control, or typed
        ''' eNone, are left untouched. Text fields use TextValue, so a combo stores its selected
        ''' ItemData and a flags control stores an empty string.
        ''' </summary>
        Public Sub MapValues()
            Dim objFieldDef As cFieldDef

            For Each objEntry As DictionaryEntry In m_arrFieldDefs
                objFieldDef = CType(objEntry.Value, cFieldDef)
                If (Not objFieldDef.m_objControl Is Nothing) Then
                    Select Case objFieldDef.m_eFieldType
                        Case eNumFieldType.eText
                            If (Not m_objRec Is Nothing) Then
                                m_objRec.StringField(CInt(objEntry.Key)) = objFieldDef.m_objControl.TextValue
                            End If

                        Case eNumFieldType.eLong
                            If (Not m_objRec Is Nothing) Then
                                m_objRec.LongField(CInt(objEntry.Key)) = objFieldDef.m_objControl.LongValue
                            End If

                        Case eNumFieldType.eDouble
                            If (Not m_objRec Is Nothing) Then
                                m_objRec.DoubleField(CInt(objEntry.Key)) = objFieldDef.m_objControl.doubleValue
                            End If

                    End Select
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns True only when m_objRec exists and its Update succeeds. Passing no form skips
        ''' MapValues, so the record is saved without the on-screen edits.
        ''' </summary>
        Public Overridable Function SaveRecord(objForm As Form) As Boolean
            Dim bOk As Boolean = False

            If (Not objForm Is Nothing) Then
                MapValues()
            End If
            If (Not m_objRec Is Nothing) Then
                bOk = m_objRec.Update()
            End If

            Return bOk

        End Function

    End Class

    ''' <summary>
    ''' Three-field interface (URL, timeout, location) with a test button; the typed properties read
    ''' and write the same record fields that the screen edits.
    ''' </summary>
    Public Class cMyCheckInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Property URL As String
            Get
                If (Not m_objRec Is Nothing) Then
                    Return m_objRec.StringField(1)
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If (Not m_objRec Is Nothing) Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property
        Public Property Location As String
            Get
                If (Not m_objRec Is Nothing) Then
                    Return m_objRec.StringField(3)
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If (Not m_objRec Is Nothing) Then
                    m_objRec.StringField(3) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Reads below 30, including a missing record, are raised to 30. A stored 0 reads as 30,
        ''' while a stored 45 reads as 45. The setter stores the value unchanged through LongField.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim iResult As Integer = 0

                If (Not m_objRec Is Nothing) Then
                    iResult = m_objRec.IntField(2)
                End If

                If (iResult < 30) Then
                    iResult = 30
                End If

                Return iResult
            End Get
            Set(value As Integer)
                If (Not m_objRec Is Nothing) Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Field keys 1–3 match the indexes used by URL, TimeOut and Location. The URL box is 500
        ''' pixels wide with 254 characters allowed, and the other two boxes take 10 characters
        ''' each.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "Location", 100, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            WantTestButton = True
        End Sub

    End Class

    ''' <summary>
    ''' Two-field interface, URL and timeout, with a test button. It uses the same field indexes and
    ''' timeout floor as cMyCheckInterface.
    ''' </summary>
    Public Class cKitchenBrainsInterface
        Inherits cBaseInterfaceRec


        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Property URL As String
            Get
                If (Not m_objRec Is Nothing) Then
                    Return m_objRec.StringField(1)
                End If
                Return String.Empty
            End Get
            Set(value As String)
                If (Not m_objRec Is Nothing) Then
                    m_objRec.StringField(1) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Same rule as in cMyCheckInterface: any value under 30, or no record, reads as 30.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim iResult As Integer = 0

                If (Not m_objRec Is Nothing) Then
                    iResult = m_objRec.IntField(2)
                End If

                If (iResult < 30) Then
                    iResult = 30
                End If

                Return iResult
            End Get
            Set(value As Integer)
                If (Not m_objRec Is Nothing) Then
                    m_objRec.LongField(2) = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Registers fields 1 and 2 only, so LoadRecord lays out two rows followed by the test
        ''' button.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            WantTestButton = True
        End Sub
    End Class

    Partial Public Class cOLDRoomsInterface
        Inherits cBaseInterfaceRec


        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)

        End Sub

        ''' <summary>
        ''' Lets the base class load and lay out all fields first, then calls MakeScreen with the
        ''' current CommsMode.
        ''' </summary>
        Public Overrides Function LoadRecord(objForm As Form, eType As cInterfaces.eInterfaceType) As Boolean
            Dim bOk As Boolean

            bOk = MyBase.LoadRecord(objForm, eType)
            MakeScreen(CommsMode)
            Return bOk

        End Function

        ''' <summary>
        ''' Handles a committed combo choice; iPos is the field position of the combo that raised
        ''' it. Position 1 picks the system and position 2 the communications mode; other positions
        ''' are ignored.
        ''' </summary>
        Public Overrides Sub SelectionChangeCommitted(sender As Object, e As EventArgs, iPos As Integer)
            Dim objcombo As CustomControl.ComboBoxEx
            Dim eNewSystem As enumRoomsSystem
            Dim eNewCommsMode As enumCommsMode

            ' The sender is cast directly, so this handler expects only ComboBoxEx senders.
            objcombo = CType(sender, CustomControl.ComboBoxEx)
            Select Case iPos
                Case 1
                    ' The item data is converted to an integer and then to the enum. A selection
                    ' with no item data converts to 0.
                    eNewSystem = CInt(objcombo.SelectedItemData)
                    ' Each system fills preset text into field 3, and for most systems into fields
                    ' 5 and 6 as well. A field is filled only while it is empty, so values the
                    ' user has entered survive a change of system.
                    Select Case eNewSystem
                        Case enumRoomsSystem.eKinetics
                            If (Me.ControlText(3).Length = 0) Then
                                Me.ControlText(3) = "http://www.kxonline.co.uk/WebServices/KxEPOS.asmx"
                            End If
                        Case enumRoomsSystem.eHighLevelSoftware
                            If (Me.ControlText(3).Length = 0) Then
                                Me.ControlText(3) = "https://uat.high-level-software.com/hotels"
                            End If
                            If (Me.ControlText(5).Length = 0) Then
                                Me.ControlText(5) = "YOUR_USERNAME"
                            End If
                            If (Me.ControlText(6).Length = 0) Then
                                Me.ControlText(6) = "YOUR_PASSWORD"
                            End If
                        Case enumRoomsSystem.eRezLynx
                            If (Me.ControlText(3).Length = 0) Then
                                Me.ControlText(3) = "https://muk.rezlynx.net/rlxsoapredir/rlxsoap.asmx"
                            End If
                            If (Me.ControlText(5).Length = 0) Then
                                Me.ControlText(5) = "YOUR_VENDOR_ID"
                            End If
                            If (Me.ControlText(6).Length = 0) Then
                                Me.ControlText(6) = "YOUR_PASSWORD"
                            End If
                        Case enumRoomsSystem.eWelcomeSystems
                            If (Me.ControlText(3).Length = 0) Then
                                Me.ControlText(3) = "http://203.0.113.10:63429"
                            End If
                            If (Me.ControlText(5).Length = 0) Then
                                Me.ControlText(5) = "YOUR_API_KEY"
                            End If
                            If (Me.ControlText(6).Length = 0) Then
                                Me.ControlText(6) = "YOUR_PASSWORD"
                            End If
                        Case enumRoomsSystem.eMews
                            If (Me.ControlText(3).Length = 0) Then
                                Me.ControlText(3) = "https://demo.mews.li"
                            End If
                            If (Me.ControlText(5).Length = 0) Then
                                Me.ControlText(5) = "YOUR_CLIENT_TOKEN"
                            End If
                            If (Me.ControlText(6).Length = 0) Then
                                Me.ControlText(6) = "YOUR_ACCESS_TOKEN"
                            End If
                    End Select

                ' The layout is first re-stacked from the current visibility states, then
                ' MakeScreen is called with the newly chosen mode.
                Case 2
                    eNewCommsMode = CInt(objcombo.SelectedItemData)
                    ReposControls()
                    MakeScreen(eNewCommsMode)
            End Select

        End Sub

    End Class


End Class
