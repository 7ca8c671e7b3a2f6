''' <summary>
''' J19: keyboard keys, function keys and theme files. Keyboard 7900, PLUs 7950-7959.
''' </summary>
Public Class KeyboardTests

    <Fact>
    Public Sub KeyboardKeysAreFoundByCellAndNameTheirItem()
        Dim szPath As String = TestDatabase.AppPath
        Dim objPaidOut As cFunctionsRec = New cFunctions().FindFunctionByType(cFunctions.FunctionKey.PaidOut)
        Assert.Equal(cFunctions.FunctionKey.PaidOut, objPaidOut.m_eFunctionType)
        Assert.True(New cFunctions().MustBeSignedOn(objPaidOut.m_lFunctionNo))
        InsertRow(New cPlu, "PluNo", 7950, "Description", "Tea", "Modifier1Prefix", "Pot of")
        Call New cPlu().Cache()
        InsertRow(New cKeyboardDet, "KeyboardNo", 7900, "PageNo", 1, "KeyRow", 2, "KeyCol", 3, "KeyText", "T",
               "KeyType", CustomControl.KeyboardControl.cButton.enumKeyTypes.ePlu, "KeyOffset", 7950, "UseItemDescription", True, "KeyColour", 255)
        InsertRow(New cKeyboardDet, "KeyboardNo", 7900, "PageNo", 1, "KeyRow", 2, "KeyCol", 4, "KeyText", "PO",
               "KeyType", CustomControl.KeyboardControl.cButton.enumKeyTypes.eFunctionKey, "KeyOffset", objPaidOut.m_lFunctionNo, "UseItemDescription", False)

        ' A fresh load: the compact engine reads the key columns by position.
        Dim objKeys As New cKeyboardDet
        objKeys.Cache()
        Dim objKey As cKeyboardDetRec = objKeys.FindCache(7900, 1, 3, 2)
        Assert.Equal(255L, objKey.m_KeyColour)
        Assert.Equal("Pot of Tea", objKey.KeyText)
        Assert.Equal("PO", objKeys.FindCache(7900, 1, 4, 2).KeyText)
        Assert.Null(objKeys.FindCache(7900, 1, 2, 3))
        Assert.True(objKeys.FindCache(7900).HasKeys(False))
        objKeys.RemoveCacheRec("7900,1,3,2")
        Assert.Null(objKeys.FindCache(7900, 1, 3, 2))
    End Sub

    <Fact>
    Public Sub ThemeControlsAreSavedToAThemeFileAndLoadedBack()
        Dim szPath As String = TestDatabase.AppPath
        Dim objFont As New CustomControl.InputBox With {.Name = "txtFontName", .Text = "Arial"}
        Dim objColour As New CustomControl.ColorPicker With {.Name = "btnButtonColour"}
        objColour.Color = Drawing.Color.FromArgb(255, 10, 20, 30)
        Dim objApply As New Windows.Forms.CheckBox With {.Name = "chkApplyColour", .Checked = True}
        Dim objThemes As New cThemes
        objThemes.AddControl(objFont, cThemes.cControlRec.eTable.eNone, "")
        objThemes.AddControl(objColour, cThemes.cControlRec.eTable.eNone, "")
        objThemes.AddControl(objApply, cThemes.cControlRec.eTable.eNone, "")
        Directory.CreateDirectory(szPath & "Themes")
        Assert.True(objThemes.Save(szPath, "t7900", "Night", True, ""))

        objFont.Text = "Courier"
        objColour.Color = Drawing.Color.White
        objApply.Checked = False
        Dim objTheme As cThemes.cThemeRec = objThemes.Load(szPath & "Themes/t7900.txt")
        Assert.Equal("Night", objTheme.Description)
        Assert.Equal("t7900", objTheme.GUID)
        Assert.True(objTheme.MasterTheme)
        Assert.Equal("Arial", objFont.Text)
        Assert.Equal(Drawing.Color.FromArgb(255, 10, 20, 30).ToArgb(), objColour.Color.ToArgb())
        Assert.True(objApply.Checked)
        objThemes.DeleteFile(szPath, "t7900", "", False)
        Assert.False(File.Exists(szPath & "Themes/t7900.txt"))
    End Sub

    <Fact>
    Public Sub PresetThemeIsSavedToAThmFileNamedAfterItAndLoadedBack()
        Dim szPath As String = TestDatabase.AppPath
        Dim objTheme As New cGlobalOptions.cPresetTheme
        objTheme.m_Description = "Dark Blue / Night"
        objTheme.m_FontName = "Tahoma"
        objTheme.m_FontSize = 14
        objTheme.m_Theme = CustomControl.fsButton.Themes.eWinCEOrange
        objTheme.m_ButtonColour = Drawing.Color.FromArgb(-65536)
        Assert.True(objTheme.SaveTheme(szPath))
        Assert.True(File.Exists(szPath & "DarkBlueNight.thm"))

        Dim objLoaded As New cGlobalOptions.cPresetTheme
        Assert.True(objLoaded.LoadTheme(szPath & "DarkBlueNight.thm"))
        Assert.Equal("Dark Blue / Night", objLoaded.m_Description)
        Assert.Equal("Tahoma", objLoaded.m_FontName)
        Assert.Equal(14, objLoaded.m_FontSize)
        Assert.Equal(CustomControl.fsButton.Themes.eWinCEOrange, objLoaded.m_Theme)
        Assert.Equal(-65536, objLoaded.m_ButtonColour.ToArgb())
        Assert.False(New cGlobalOptions.cPresetTheme With {.m_Description = " / "}.SaveTheme(szPath))
        Assert.False(objLoaded.LoadTheme(szPath & "Missing.thm"))
    End Sub

End Class
