' Binds a registered set of form controls to theme values and moves those values between
' pipe-delimited text files in the Themes folder under the app path and three database stores.
' Controls are registered with AddControl and keyed by their upper-cased Name. Load reads a file
' into a cThemeRec and pushes matching values into the controls. LoadFromDefaults fills the
' controls from the Options, options-detail and EcrConfig records, and ApplyTheme writes the
' control values back to those stores and can restamp colours and fonts on the keyboard tables.
' Save and DeleteFile handle single files, using ToSend and ToDelete subfolders when acting for a
' non-master company, and GetVal and SetValue are the shared conversions between control and
' string.
Imports System.Drawing
Imports System.Windows.Forms

Public Class cThemes
    Inherits cRecordset

    ''' <summary>
    ''' The first constructor call builds this collection, and every later instance shares it
    ''' through the ProgramInfo property.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection

    ''' <summary>
    ''' Holds one theme's header values and its raw file lines. Load fills it, and SaveTheme writes
    ''' the lines back out unchanged.
    ''' </summary>
    Public Class cThemeRec
        Private m_szGUID As String = String.Empty
        Private m_szDescription As String = String.Empty
        Private m_bMaster As Boolean

        ''' <summary>
        ''' Does nothing when the GUID is empty. szAppPath is joined directly, so it must end with a
        ''' separator: "C:\App\" and GUID "abc" give "C:\App\Themes\abc.txt".
        ''' </summary>
        Public Sub SaveTheme(ByVal szAppPath As String)
            If Me.m_szGUID IsNot Nothing AndAlso Me.m_szGUID.Length > 0 Then
                Dim szPath As String = szAppPath & "Themes\" & Me.m_szGUID & ".txt"

                ' With no stored lines, the theme file is deleted rather than rewritten as an
                ' empty file.
                If Me.m_arrLines.Count > 0 Then
                    Dim objFile As System.IO.StreamWriter
                    objFile = cUtilities.OpenStreamWriter(szAppPath & "Themes\" & Me.m_szGUID & ".txt", False, False)
                    If objFile IsNot Nothing Then
                        For Each szLine As String In Me.m_arrLines
                            Call objFile.WriteLine(szLine)
                        Next
                        Call cUtilities.CloseStreamWriter(objFile)

                    End If
                Else
                    cUtilities.DeleteFile(szPath)
                End If
            End If
        End Sub

        ''' <summary>
        ''' Load adds every accepted line here, including the GUID, DESC and MASTER header lines, so
        ''' SaveTheme reproduces the whole file in its original order.
        ''' </summary>
        Public m_arrLines As New ArrayList

        Public Sub AddLine(ByVal szLine As String)
            Me.m_arrLines.Add(szLine)
        End Sub

        Public Property MasterTheme() As Boolean
            Get
                Return Me.m_bMaster
            End Get
            Set(ByVal value As Boolean)
                Me.m_bMaster = value
            End Set
        End Property

        Public Property GUID() As String
            Get
                ' Returns an empty string instead of Nothing, so callers can use Length without a
                ' null check.
                If Me.m_szGUID Is Nothing Then
                    Return String.Empty
                Else
                    Return Me.m_szGUID
                End If
            End Get
            Set(value As String)
                Me.m_szGUID = value
            End Set
        End Property

        Public Property Description() As String
            Get
                If Me.m_szDescription Is Nothing Then
                    Return String.Empty
                Else
                    Return Me.m_szDescription
                End If
            End Get
            Set(value As String)
                Me.m_szDescription = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Links one registered control to its theme-file key (the upper-cased control name) and to the
    ''' store and field its value is loaded from and saved to.
    ''' </summary>
    Public Class cControlRec
        Public m_objControl As Control
        Public m_szKey As String

        ''' <summary>
        ''' Chooses the store for a control's value. eNone controls are never loaded or stored, but
        ''' ApplyTheme reads two of them by key as action flags.
        ''' </summary>
        Public Enum eTable
            eNone
            eGlobal
            eTerminalConfig
            eOptionsDet
        End Enum

        Public m_eTable As eTable
        ''' <summary>
        ''' Holds a column name for eGlobal and eTerminalConfig controls; for eOptionsDet it holds
        ''' the number of a cOptionsDet.eRecordType value.
        ''' </summary>
        Public m_szField As String
    End Class

    ''' <summary>
    ''' Keyed by upper-cased control name. A Hashtable gives no defined order, so each loop over it
    ''' must work regardless of the order it visits controls in.
    ''' </summary>
    Private m_arrControls As New Hashtable

    Public Sub DisableControls()
        For Each oData As DictionaryEntry In m_arrControls
            Dim oRec As cControlRec = oData.Value
            oRec.m_objControl.Enabled = False
        Next
    End Sub

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Always returns a cThemeRec, which is empty when the file is missing or cannot be opened.
    ''' Every matched value is also pushed into the registered controls, so the form shows the
    ''' file's contents after the call.
    ''' </summary>
    Public Function Load(ByVal szFile As String) As cThemeRec
        Dim oTheme As New cThemeRec

        If cUtilities.FileExists(szFile) = True Then
            Dim objFile As System.IO.StreamReader
            objFile = cUtilities.OpenFileStreamReader(szFile)

            If objFile IsNot Nothing Then
                Dim szStr As String = String.Empty

                ' szStr starts as an empty string so the loop is entered; it ends once ReadLine
                ' returns Nothing at the end of the stream.
                Do While szStr IsNot Nothing
                    szStr = objFile.ReadLine()
                    If szStr IsNot Nothing AndAlso szStr.Length > 0 Then
                        Dim arrSplit() As String = szStr.Split("|")

                        ' Lines without a '|' are dropped entirely and not kept in the record.
                        ' Only the first two parts are used, so "COMTHEME|3" gives field COMTHEME
                        ' and value "3", while "A|b|c" keeps only "b".
                        If arrSplit.Length >= 2 Then
                            oTheme.AddLine(szStr)

                            Dim szField As String = cUtilities.StringtoString(arrSplit(0))
                            Dim szVal As String = cUtilities.StringtoString(arrSplit(1))

                            Dim bDone As Boolean = False
                            Dim bOK As Boolean

                            'Some special ones:
                            If szField = "DESC" Then
                                oTheme.Description = szVal
                                bDone = True
                            End If

                            If szField = "GUID" Then
                                oTheme.GUID = szVal
                                bDone = True
                            End If

                            If szField = "MASTER" Then
                                oTheme.MasterTheme = cUtilities.StringToBool(szVal)
                                bDone = True
                            End If

                            ' Header keys are never pushed to controls. Any other field goes to
                            ' the first control whose key matches, and unmatched fields stay only
                            ' in the record's lines.
                            If m_arrControls.Count > 0 Then
                                If bDone = False Then
                                    For Each oData As DictionaryEntry In m_arrControls
                                        Dim oRec As cControlRec = oData.Value
                                        If oRec.m_szKey = szField Then
                                            If szField = "COMTHEME" Then
                                                Threading.Thread.Sleep(0)

                                            End If
                                            bOK = SetValue(oRec.m_objControl, szVal)
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                Loop
                cUtilities.CloseStreamReader(objFile)
            End If
        End If

        Return oTheme
    End Function

    ''' <summary>
    ''' Tests the control against five types independently. A control of none of those types is left
    ''' unchanged and the function returns False.
    ''' </summary>
    Private Function SetValue(ByVal objControl As Control, ByVal szVal As String) As Boolean
        Dim bOK As Boolean = False

        ' Selects by item data rather than by display text, so the stored value is the numeric
        ' item data written by GetVal.
        If TypeOf objControl Is CustomControl.ComboBoxEx Then
            Dim oCombo As CustomControl.ComboBoxEx = objControl
            Dim iVal As Integer = cUtilities.StringToInt(szVal)
            oCombo.SelectedItemData = iVal
            bOK = True
        End If

        If TypeOf objControl Is CustomControl.InputBox Then
            Dim oInputBox As CustomControl.InputBox = objControl
            oInputBox.Text = szVal
            bOK = True
        End If

        If TypeOf objControl Is CustomControl.ColorPicker Then
            Dim oColourpick As CustomControl.ColorPicker = objControl
            Dim iVal As Integer = cUtilities.StringToInt(szVal)
            ' The value is the signed ARGB integer written by GetVal; for example, -16777216 gives
            ' opaque black.
            oColourpick.Color = Drawing.Color.FromArgb(iVal)
            bOK = True
        End If

        If TypeOf objControl Is CustomControl.FontCombo.FontComboBox Then
            Dim oFontCombo As CustomControl.FontCombo.FontComboBox = objControl
            oFontCombo.SelectedItem = szVal
            bOK = True
        End If

        If TypeOf objControl Is System.Windows.Forms.CheckBox Then
            Dim oCheck As CheckBox = objControl
            oCheck.Checked = cUtilities.StringToBool(szVal)
            bOK = True
        End If
        Return bOK
    End Function

    ''' <summary>
    ''' Makes three passes, one per store. If a recordset fails to open or has no row, the controls
    ''' for that store keep their current values.
    ''' </summary>
    Public Sub LoadFromDefaults()
        Dim oRec As cControlRec
        Dim oOpt As New cGlobalOptions
        Dim oEcr As New cTerminalConfig

        If oOpt.Open("Select * From Options Where RowNo=1") = True Then
            If oOpt.EOF = False Then
                For Each oData As DictionaryEntry In m_arrControls
                    oRec = oData.Value
                    If oRec.m_eTable = cControlRec.eTable.eGlobal Then
                        Me.SetValue(oRec.m_objControl, oOpt.Fields(oRec.m_szField))
                    End If
                Next
            End If
        End If
        ' Close is called whether or not Open succeeded.
        oOpt.Close()

        For Each oData As DictionaryEntry In m_arrControls
            oRec = oData.Value

            If oRec.m_eTable = cControlRec.eTable.eOptionsDet Then
                Dim odet As New cOptionsDet

                Try
                    ' The field text is converted implicitly to the enum, so it must hold the
                    ' record type's number, such as "12". Text that cannot be converted throws,
                    ' and that control is skipped.
                    Dim eType As cOptionsDet.eRecordType = oRec.m_szField
                    Dim szVal As String = odet.GetValue(eType)
                    Me.SetValue(oRec.m_objControl, szVal)
                Catch ex As Exception

                End Try
            End If
        Next

        ' The query has no filter, so values come from whichever row the recordset is positioned
        ' on after opening.
        If oEcr.Open("Select * From EcrConfig") = True Then
            If oEcr.EOF = False Then
                For Each oData As DictionaryEntry In m_arrControls
                    oRec = oData.Value
                    If oRec.m_eTable = cControlRec.eTable.eTerminalConfig Then
                        Me.SetValue(oRec.m_objControl, oEcr.Fields(oRec.m_szField))
                    End If
                Next
            End If
        End If
        oEcr.Close()

    End Sub

    ''' <summary>
    ''' Runs in four stages: it collects font, colour and button-theme values from controls with
    ''' specific keys, writes the stored values to Options, options-detail and EcrConfig, and then
    ''' applies the two eNone checkbox actions. The result comes from the EcrConfig Update if that
    ''' table opened, otherwise from the Options Update; options-detail errors do not affect it.
    ''' </summary>
    Public Function ApplyTheme() As Boolean
        Dim bOK As Boolean = False
        Dim oRec As cControlRec
        Dim szVal As String = String.Empty
        Dim oOpt As New cGlobalOptions
        Dim oEcr As New cTerminalConfig
        Dim oKeyHead As New cKeyboardHead
        Dim oFBarDet As New cFunctionBarDet
        Dim oPayDet As New cPaymentKeybDet
        Dim oRepDet As New cReportsKeybDet
        Dim oKeyDet As New cKeyboardDet
        Dim oMainMenu As New cMainMenuKeybDet

        Dim eTheme As CustomControl.fsButton.Themes
        Dim szFontName As String = String.Empty
        Dim fSize As Single
        Dim eFontStyle As FontStyle
        Dim lFontCol As Long
        Dim lBackCol As Long

        ' Everything is collected before use because Hashtable order is arbitrary. Keys missing
        ' from the form leave their defaults: 0, or an empty font name.
        For Each oData As DictionaryEntry In m_arrControls
            oRec = oData.Value
            szVal = Me.GetVal(oRec.m_objControl)

            Select Case oRec.m_szKey
                Case "COMTHEME"
                    eTheme = cUtilities.StringToInt(szVal)
                Case "COMFONTNAME"
                    szFontName = cUtilities.StringtoString(szVal)
                Case "COMFONTSIZE"
                    fSize = cUtilities.StringToSingle(szVal)
                Case "COMFONTSTYLE"
                    eFontStyle = cUtilities.StringToInt(szVal)
                Case "BTNBUTTONTEXTCOLOUR"
                    lFontCol = cUtilities.StringToLong(szVal)
                Case "BTNBUTTONCOLOUR"
                    lBackCol = cUtilities.StringToLong(szVal)
            End Select
        Next

        'Need to write down globals:
        If oOpt.Open("Select * From Options Where RowNo=1") = True Then
            ' Row 1 is created when absent, so the later Update always has a row to write.
            If oOpt.EOF = True Then
                oOpt.AddNew()
                oOpt.Fields("RowNo") = 1
            Else
                oOpt.Edit()
            End If

            For Each oData As DictionaryEntry In m_arrControls
                oRec = oData.Value
                szVal = Me.GetVal(oRec.m_objControl)
                ' Empty values are skipped, so a blank control never overwrites a stored column.
                If szVal.Length > 0 Then
                    If oRec.m_eTable = cControlRec.eTable.eGlobal Then
                        oOpt.Fields(oRec.m_szField) = szVal
                    End If
                End If
            Next

            bOK = oOpt.Update
        End If
        oOpt.Close()

        For Each oData As DictionaryEntry In m_arrControls
            oRec = oData.Value
            szVal = Me.GetVal(oRec.m_objControl)
            If szVal.Length > 0 Then
                If oRec.m_eTable = cControlRec.eTable.eOptionsDet Then
                    Dim odet As New cOptionsDet
                    Try
                        Dim eType As cOptionsDet.eRecordType = oRec.m_szField
                        Call odet.GetValue(eType)
                        Call odet.UpdateDetRec(eType, szVal)
                    Catch ex As Exception

                    End Try
                End If
            End If
        Next

        'ECR_CONFIG
        If oEcr.Open("Select * From EcrConfig") = True Then
            ' EcrConfig gets a new row when it is empty; otherwise the row it is positioned on is
            ' edited.
            If oEcr.EOF = True Then
                oEcr.AddNew()
            Else
                oEcr.Edit()
            End If

            For Each oData As DictionaryEntry In m_arrControls
                oRec = oData.Value
                szVal = Me.GetVal(oRec.m_objControl)
                If szVal.Length > 0 Then
                    If oRec.m_eTable = cControlRec.eTable.eTerminalConfig Then
                        oEcr.Fields(oRec.m_szField) = szVal
                    End If
                End If
            Next

            bOK = oEcr.Update
        End If
        oEcr.Close()


        ' Only eNone controls are checked here, and of those only the two flag checkboxes below
        ' trigger any action.
        For Each oData As DictionaryEntry In m_arrControls
            oRec = oData.Value
            Select Case oRec.m_eTable
                Case cControlRec.eTable.eNone

                    Select Case oRec.m_szKey
                        ' When checked, every row of the five key tables gets the collected button
                        ' colour and text colour as ARGB integers, and each table is then cached
                        ' again along with the keyboard head. For example, white text is stored as
                        ' -1.
                        Case "CHKAPPLYCOLOUR"
                            Dim bDo As Boolean = cUtilities.StringToBool(Me.GetVal(oRec.m_objControl))
                            If bDo = True Then
                                oKeyDet.Execute("UPDATE " & oKeyDet.TableName & " SET KeyColour=" & lBackCol, True)
                                oKeyDet.Execute("UPDATE " & oKeyDet.TableName & " SET TextColour=" & lFontCol, True)
                                oKeyDet.Cache()

                                oMainMenu.Execute("UPDATE " & oMainMenu.TableName & " SET KeyColour=" & lBackCol, True)
                                oMainMenu.Execute("UPDATE " & oMainMenu.TableName & " SET TextColour=" & lFontCol, True)
                                oMainMenu.Cache()

                                oFBarDet.Execute("UPDATE " & oFBarDet.TableName & " SET KeyColour=" & lBackCol, True)
                                oFBarDet.Execute("UPDATE " & oFBarDet.TableName & " SET TextColour=" & lFontCol, True)
                                oFBarDet.Cache()

                                oPayDet.Execute("UPDATE " & oPayDet.TableName & " SET KeyColour=" & lBackCol, True)
                                oPayDet.Execute("UPDATE " & oPayDet.TableName & " SET TextColour=" & lFontCol, True)
                                oPayDet.Cache()

                                oRepDet.Execute("UPDATE " & oRepDet.TableName & " SET KeyColour=" & lBackCol, True)
                                oRepDet.Execute("UPDATE " & oRepDet.TableName & " SET TextColour=" & lFontCol, True)
                                oRepDet.Cache()

                                oKeyHead.Cache()

                            End If
                        ' Apostrophes in the font name are doubled to keep the SQL string literal
                        ' intact. The size uses the invariant culture, so 12.5 is written as
                        ' "12.5" and never "12,5". FontBold receives the whole FontStyle value, so
                        ' Bold plus Italic stores 3.
                        Case "CHKAPPLYTOALLKEYBOARDS"
                            Dim bDo As Boolean = cUtilities.StringToBool(Me.GetVal(oRec.m_objControl))
                            If bDo = True Then
                                oKeyDet.Execute("UPDATE " & oKeyDet.TableName & " SET FontFamily='" & szFontName.Replace("'", "''") & "'", True)
                                oKeyDet.Execute("UPDATE " & oKeyDet.TableName & " SET FontSize=" & fSize.ToString(System.Globalization.CultureInfo.InvariantCulture), True)
                                oKeyDet.Execute("UPDATE " & oKeyDet.TableName & " SET FontBold=" & eFontStyle, True)
                                oKeyDet.Cache()

                                oMainMenu.Execute("UPDATE " & oMainMenu.TableName & " SET FontFamily='" & szFontName.Replace("'", "''") & "'", True)
                                oMainMenu.Execute("UPDATE " & oMainMenu.TableName & " SET FontSize=" & fSize.ToString(System.Globalization.CultureInfo.InvariantCulture), True)
                                oMainMenu.Execute("UPDATE " & oMainMenu.TableName & " SET FontBold=" & eFontStyle, True)
                                oMainMenu.Cache()

                                oFBarDet.Execute("UPDATE " & oFBarDet.TableName & " SET FontFamily='" & szFontName.Replace("'", "''") & "'", True)
                                oFBarDet.Execute("UPDATE " & oFBarDet.TableName & " SET FontSize=" & fSize.ToString(System.Globalization.CultureInfo.InvariantCulture), True)
                                oFBarDet.Execute("UPDATE " & oFBarDet.TableName & " SET FontBold=" & eFontStyle, True)
                                oFBarDet.Cache()

                                oPayDet.Execute("UPDATE " & oPayDet.TableName & " SET FontFamily='" & szFontName.Replace("'", "''") & "'", True)
                                oPayDet.Execute("UPDATE " & oPayDet.TableName & " SET FontSize=" & fSize.ToString(System.Globalization.CultureInfo.InvariantCulture), True)
                                oPayDet.Execute("UPDATE " & oPayDet.TableName & " SET FontBold=" & eFontStyle, True)
                                oPayDet.Cache()

                                oRepDet.Execute("UPDATE " & oRepDet.TableName & " SET FontFamily='" & szFontName.Replace("'", "''") & "'", True)
                                oRepDet.Execute("UPDATE " & oRepDet.TableName & " SET FontSize=" & fSize.ToString(System.Globalization.CultureInfo.InvariantCulture), True)
                                oRepDet.Execute("UPDATE " & oRepDet.TableName & " SET FontBold=" & eFontStyle, True)
                                oRepDet.Cache()

                                ' The button theme is applied to every keyboard head row, but only
                                ' when the keyboards option is checked.
                                oKeyHead.Execute("UPDATE " & oKeyHead.TableName & " SET Theme = " & CInt(eTheme), True)
                                oKeyHead.Cache()
                            End If

                    End Select
            End Select
        Next

        Return bOK
    End Function

    ''' <summary>
    ''' Writes the GUID, DESC and MASTER header lines, then one KEY|value line for each control
    ''' whose value is not empty. Returns True as soon as the file opens. szCompanyCode must not be
    ''' Nothing because its Length is read.
    ''' </summary>
    Public Function Save(ByVal szAppPath As String, ByVal szFileGUID As String, ByVal szDesc As String, ByVal bMaster As Boolean, szCompanyCode As String) As Boolean
        Dim szRoot As String = szAppPath & "Themes\" & szFileGUID & ".txt"
        Dim bOK As Boolean = False

        Dim objFile As System.IO.StreamWriter
        objFile = cUtilities.OpenStreamWriter(szAppPath & "Themes\" & szFileGUID & ".txt", False, False)
        If objFile IsNot Nothing Then
            bOK = True
            Call objFile.WriteLine("GUID|" & szFileGUID)
            ' Load keeps only the text before a second '|', so a description containing '|' is
            ' shortened when it is read back.
            Call objFile.WriteLine("DESC|" & szDesc)
            ' Concatenating a Boolean writes "True" or "False".
            Call objFile.WriteLine("MASTER|" & bMaster)

            Dim szVal As String = Nothing
            Dim oRec As cControlRec

            For Each oData As DictionaryEntry In m_arrControls
                oRec = oData.Value
                szVal = Me.GetVal(oRec.m_objControl)
                If szVal.Length > 0 Then
                    Call objFile.WriteLine(oRec.m_szKey & "|" & szVal)
                End If
            Next
            cUtilities.CloseStreamWriter(objFile)

            'If we are minor company, copy to "ToSend" folder

            If bMaster = False AndAlso szCompanyCode.Length > 0 Then
                'Copy to ToSend
                cUtilities.CopyFile(szRoot, szAppPath & "Themes\ToSend\" & szFileGUID & ".txt")
            End If

        End If
        Return bOK
    End Function

    ''' <summary>
    ''' When bMaster is False, the main file is deleted, and a copy is first placed in
    ''' Themes\ToDelete if a company code is given. When bMaster is True, the main file stays. The
    ''' ToSend copy is removed in both cases.
    ''' </summary>
    Public Sub DeleteFile(ByVal szAppPath As String, ByVal szFileGuid As String, ByVal szCompanyCode As String, ByVal bMaster As Boolean)
        'bMaster is false if we are viewing as a minor company in minor mode
        Dim szPath As String = szAppPath & "Themes\" & szFileGuid & ".txt"

        If bMaster = False Then

            If szCompanyCode.Length > 0 Then
                'Copy to delete folder too
                cUtilities.CopyFile(szPath, szAppPath & "Themes\ToDelete\" & szFileGuid & ".txt")
            End If

            cUtilities.DeleteFile(szPath)
        End If


        cUtilities.DeleteFile(szAppPath & "Themes\ToSend\" & szFileGuid & ".txt")

    End Sub

    ''' <summary>
    ''' Relies on implicit conversions to String. ComboBoxEx gives its item data as a number,
    ''' CheckBox gives "True" or "False", and ColorPicker gives a signed ARGB integer, so opaque red
    ''' becomes "-65536". Unsupported control types give an empty string, which callers treat as no
    ''' value.
    ''' </summary>
    Private Function GetVal(ByVal objControl As Control) As String
        Dim szVal As String = String.Empty
        Dim bOK As Boolean = False

        If TypeOf objControl Is CustomControl.ComboBoxEx Then
            Dim oCombo As CustomControl.ComboBoxEx = objControl
            szVal = oCombo.SelectedItemData
            bOK = True
        End If

        If TypeOf objControl Is CustomControl.InputBox Then
            Dim oInputBox As CustomControl.InputBox = objControl
            szVal = oInputBox.Text
            bOK = True
        End If

        If TypeOf objControl Is CheckBox Then
            Dim oCheck As CheckBox = objControl
            szVal = oCheck.Checked
            bOK = True
        End If

        If TypeOf objControl Is CustomControl.ColorPicker Then
            Dim oColorPick As CustomControl.ColorPicker = objControl
            szVal = oColorPick.Color.ToArgb
            szVal = cUtilities.StringtoString(szVal)
            bOK = True
        End If

        If TypeOf objControl Is CustomControl.FontCombo.FontComboBox Then
            Dim oFontCombo As CustomControl.FontCombo.FontComboBox = objControl
            szVal = oFontCombo.SelectedItem
            bOK = True
        End If

        szVal = cUtilities.StringtoString(szVal)
        Return szVal
    End Function


    ''' <summary>
    ''' The upper-cased control Name serves as both the lookup key and the theme-file field name. If
    ''' the name is already registered, the later call is ignored and the first registration stays.
    ''' </summary>
    Public Sub AddControl(ByVal objControl As Control, ByVal eTableType As cControlRec.eTable, ByVal szField As String)
        Dim szKey As String = objControl.Name.ToUpper

        If Me.m_arrControls.ContainsKey(szKey) = False Then
            Dim oRec As New cControlRec
            oRec.m_objControl = objControl
            oRec.m_szKey = szKey
            oRec.m_eTable = eTableType
            oRec.m_szField = szField
            Me.m_arrControls.Add(szKey, oRec)
        End If
    End Sub

    ''' <summary>
    ''' Only the first instance creates and fills the shared program-info collection; later
    ''' instances reuse it.
    ''' </summary>
    Public Sub New()
        Me.TableName = String.Empty
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eThemes, "Themes", "frmThemes", 0, True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Lists each .txt file from the Themes folder in the order GetFiles returns for eLatestFirst.
    ''' Because each file goes through Load, the registered controls end up holding the values of
    ''' the last file listed. The GUID is kept in ItemData2 for later lookup.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim oItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim oRec As cThemeRec

        Dim arrFiles As ArrayList = cUtilities.GetFiles(szAppPath & "Themes", "*.txt", clsCompareFileInfo.eSortOrder.eLatestFirst)
        If arrFiles IsNot Nothing Then
            For Each szFile As String In arrFiles
                oRec = Load(szFile)
                If oRec IsNot Nothing Then
                    oItem = New CustomControl.RoundedListview.RoundedListViewItem
                    oItem.Subitem(1, 1) = String.Empty
                    oItem.Subitem(2, 1) = oRec.Description
                    oItem.ItemData2 = oRec.GUID

                    objView.AddItem(oItem)
                End If
            Next
        End If

    End Sub


End Class
