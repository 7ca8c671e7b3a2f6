' Builds one shared list of font names, sorted by name, and fills font combo boxes from it. The
' first construction seeds the list with a fixed set of names. It then merges in names from a
' Fonts.txt cache in the application folder. If that file is absent, it instead enumerates the
' installed font families that support a regular style, adding each one and writing it to a new
' cache. AddFont is the single way into the list and drops empty and repeated names. The InitCombo
' overloads read the list and need a constructor to have run first, while GetInstalledFonts stands
' apart and queries the system on each call.
Imports CustomControl.FontCombo
Imports System.Collections
Imports System.IO
Imports System.Drawing
Imports System.Drawing.Text
Public Class cFontFamily
	''' <summary>
	''' Shared by every instance and created only by the first constructor call. Keys and values are
	''' both the font name, so enumeration yields names in sorted key order. It stays Nothing until
	''' that first call, which AddFont tolerates but InitCombo does not.
	''' </summary>
	Private Shared m_arrFonts As SortedList = Nothing

	Private Sub AddFont(ByVal szFont As String)
		' Null or empty names are ignored, and so is any call made while the shared list does not
		' yet exist.
		If Not szFont Is Nothing AndAlso szFont.Length > 0 AndAlso Not m_arrFonts Is Nothing Then
			' SortedList.Add throws on a key already present, so this check lets the fixed names,
			' the cache file and the installed families overlap freely. For example, Arial from
			' the fixed list and Arial read from Fonts.txt end up as one entry.
			If Not m_arrFonts.ContainsKey(szFont) Then
				m_arrFonts.Add(szFont, szFont)
			End If
		End If
	End Sub


	''' <summary>
	''' Queries the system afresh on each call and leaves the shared list untouched. The result is a
	''' Hashtable, so names come back in no defined order, unlike the sorted list InitCombo uses.
	''' Only families with a regular style are kept, the same filter CreateFontFile applies.
	''' </summary>
	Public Function GetInstalledFonts() As Hashtable
        Dim arrFonts As New Hashtable()

        Dim ff As FontFamily

        For Each ff In System.Drawing.FontFamily.Families
            If ff.IsStyleAvailable(FontStyle.Regular) Then
                ' Names are checked before adding because Hashtable.Add throws on a duplicate key.
                If Not arrFonts.ContainsKey(ff.Name) Then
                    arrFonts.Add(ff.Name, ff.Name)
                End If
            End If
        Next

        Return arrFonts
    End Function

	''' <summary>
	''' Only the first instance fills the shared list. Later instances skip the whole block, so
	''' their szAppPath is never used and no file is read or written again. szAppPath is joined to
	''' Fonts.txt by plain concatenation, so it must already end with a directory separator.
	''' </summary>
	Public Sub New(ByVal szAppPath As String)
		If m_arrFonts Is Nothing Then
            m_arrFonts = New SortedList()

            ' These names go into the list whether or not the fonts are installed. They are in
            ' place before CreateFontFile merges in cached or installed names.
            AddFont("Agency FB")
            AddFont("Algerian")
            AddFont("Andalus")
            AddFont("Angsana New")
            AddFont("AngsanaUPC")
            AddFont("Aparajita")
            AddFont("Arabic Typesetting")
            AddFont("Arial")
            AddFont("Arial Black")
            AddFont("Arial Narrow")
            AddFont("Arial Rounded MT Bold")
            AddFont("Arial Unicode MS")
            AddFont("Baskerville Old Face")
            AddFont("Batang")
            AddFont("BatangChe")
            AddFont("Bauhaus 93")
            AddFont("Bell MT")
            AddFont("Berlin Sans FB")
            AddFont("Bernard MT Condensed")
            AddFont("Blackadder ITC")
            AddFont("Bodoni MT")
            AddFont("Bodoni MT Black")
            AddFont("Bodoni MT Condensed")
            AddFont("Bodoni MT Poster Compressed")
            AddFont("Book Antiqua")
            AddFont("Bookman Old Style")
            AddFont("Bookshelf Symbol 7")
            AddFont("Bradley Hand ITC")
            AddFont("Britannic Bold")
            AddFont("Broadway")
            AddFont("Browallia New")
            AddFont("BrowalliaUPC")
            AddFont("Buxton Sketch")
            AddFont("Calibri")
            AddFont("Californian FB")
            AddFont("Calisto MT")
            AddFont("Cambria")
            AddFont("Cambria Math")
            AddFont("Candara")
            AddFont("Castellar")
            AddFont("Centaur")
            AddFont("Century")
            AddFont("Century Gothic")
            AddFont("Century Schoolbook")
            AddFont("Chiller")
            AddFont("Colonna MT")
            AddFont("Comic Sans MS")
            AddFont("Consolas")
            AddFont("Constantia")
            AddFont("Cooper Black")
            AddFont("Copperplate Gothic Bold")
            AddFont("Copperplate Gothic Light")
            AddFont("Corbel")
            AddFont("Cordia New")
            AddFont("CordiaUPC")
            AddFont("Courier New")
            AddFont("Curlz MT")
            AddFont("DaunPenh")
            AddFont("David")
            AddFont("DFKai-SB")
            AddFont("DilleniaUPC")
            AddFont("DokChampa")
            AddFont("Dotum")
            AddFont("DotumChe")
            AddFont("Ebrima")
            AddFont("Edwardian Script ITC")
            AddFont("Elephant")
            AddFont("Engravers MT")
            AddFont("Eras Bold ITC")
            AddFont("Eras Demi ITC")
            AddFont("Eras Light ITC")
            AddFont("Eras Medium ITC")
            AddFont("Estrangelo Edessa")
            AddFont("EucrosiaUPC")
            AddFont("Euphemia")
            AddFont("FangSong")
            AddFont("Felix Titling")
            AddFont("Footlight MT Light")
            AddFont("Forte")
            AddFont("Franklin Gothic Book")
            AddFont("Franklin Gothic Demi")
            AddFont("Franklin Gothic Demi Cond")
            AddFont("Franklin Gothic Heavy")
            AddFont("Franklin Gothic Medium")
            AddFont("Franklin Gothic Medium Cond")
            AddFont("FrankRuehl")
            AddFont("FreesiaUPC")
            AddFont("Freestyle Script")
            AddFont("French Script MT")
            AddFont("Gabriola")
            AddFont("Garamond")
            AddFont("Gautami")
            AddFont("Georgia")
            AddFont("Gigi")
            AddFont("Gill Sans MT")
            AddFont("Gill Sans MT Condensed")
            AddFont("Gill Sans MT Ext Condensed Bold")
            AddFont("Gill Sans Ultra Bold")
            AddFont("Gill Sans Ultra Bold Condensed")
            AddFont("Gisha")
            AddFont("Gloucester MT Extra Condensed")
            AddFont("Goudy Old Style")
            AddFont("Goudy Stout")
            AddFont("Gulim")
            AddFont("GulimChe")
            AddFont("Gungsuh")
            AddFont("GungsuhChe")
            AddFont("Haettenschweiler")
            AddFont("Harrington")
            AddFont("High Tower Text")
            AddFont("Impact")
            AddFont("Imprint MT Shadow")
            AddFont("Informal Roman")
            AddFont("IrisUPC")
            AddFont("Iskoola Pota")
            AddFont("JasmineUPC")
            AddFont("Jokerman")
            AddFont("Juice ITC")
            AddFont("KaiTi")
            AddFont("Kalinga")
            AddFont("Kartika")
            AddFont("Khmer UI")
			AddFont("KodchiangUPC")
            AddFont("Kokila")
            AddFont("Kristen ITC")
            AddFont("Kunstler Script")
            AddFont("Lao UI")
            AddFont("Latha")
            AddFont("Leelawadee")
            AddFont("Levenim MT")
            AddFont("LilyUPC")
            AddFont("Lucida Bright")
            AddFont("Lucida Calligraphy")
            AddFont("Lucida Console")
            AddFont("Lucida Fax")
            AddFont("Lucida Handwriting")
            AddFont("Lucida Sans")
            AddFont("Lucida Sans Typewriter")
            AddFont("Lucida Sans Unicode")
            AddFont("Maiandra GD")
            AddFont("Malgun Gothic")
            AddFont("Mangal")
            AddFont("Marlett")
            AddFont("Matura MT Script Capitals")
            AddFont("Meiryo")
            AddFont("Meiryo UI")
            AddFont("Microsoft Himalaya")
            AddFont("Microsoft JhengHei")
            AddFont("Microsoft New Tai Lue")
            AddFont("Microsoft PhagsPa")
            AddFont("Microsoft Sans Serif")
            AddFont("Microsoft Tai Le")
            AddFont("Microsoft Uighur")
            AddFont("Microsoft YaHei")
            AddFont("Microsoft Yi Baiti")
            AddFont("MingLiU")
            AddFont("MingLiU-ExtB")
            AddFont("MingLiU_HKSCS")
            AddFont("MingLiU_HKSCS-ExtB")
            AddFont("Miriam")
            AddFont("Miriam Fixed")
            AddFont("Mistral")
            AddFont("Modern No. 20")
            AddFont("Mongolian Baiti")
            AddFont("MoolBoran")
            AddFont("MS Gothic")
            AddFont("MS Mincho")
            AddFont("MS Outlook")
            AddFont("MS PGothic")
            AddFont("MS PMincho")
            AddFont("MS Reference Sans Serif")
            AddFont("MS Reference Specialty")
            AddFont("MS UI Gothic")
            AddFont("MT Extra")
            AddFont("MV Boli")
            AddFont("Narkisim")
            AddFont("Niagara Engraved")
            AddFont("Niagara Solid")
            AddFont("Nina")
            AddFont("NSimSun")
            AddFont("Nyala")
            AddFont("OCR A Extended")
            AddFont("Old English Text MT")
            AddFont("Onyx")
            AddFont("Palatino Linotype")
            AddFont("Papyrus")
            AddFont("Parchment")
            AddFont("Perpetua")
            AddFont("Perpetua Titling MT")
            AddFont("Plantagenet Cherokee")
            AddFont("Playbill")
            AddFont("PMingLiU")
            AddFont("PMingLiU-ExtB")
            AddFont("Poor Richard")
            AddFont("Pristina")
            AddFont("Raavi")
            AddFont("Rage Italic")
            AddFont("Ravie")
            AddFont("Rockwell")
            AddFont("Rockwell Condensed")
            AddFont("Rockwell Extra Bold")
            AddFont("Rod")
            AddFont("Sakkal Majalla")
            AddFont("Script MT Bold")
            AddFont("Segoe Marker")
            AddFont("Segoe Print")
            AddFont("Segoe Script")
            AddFont("Segoe UI")
            AddFont("Segoe UI Light")
            AddFont("Segoe UI Semibold")
            AddFont("Segoe UI Symbol")
            AddFont("Shonar Bangla")
            AddFont("Showcard Gothic")
            AddFont("Shruti")
            AddFont("SimHei")
            AddFont("Simplified Arabic")
            AddFont("Simplified Arabic Fixed")
            AddFont("SimSun")
            AddFont("SimSun-ExtB")
            AddFont("SketchFlow Print")
            AddFont("Snap ITC")
            AddFont("Stencil")
            AddFont("Sylfaen")
            AddFont("Symbol")
            AddFont("Tahoma")
            AddFont("Tempus Sans ITC")
            AddFont("Times New Roman")
            AddFont("Traditional Arabic")
            AddFont("Trebuchet MS")
            AddFont("Tunga")
            AddFont("Tw Cen MT")
            AddFont("Tw Cen MT Condensed")
            AddFont("Tw Cen MT Condensed Extra Bold")
            AddFont("Utsaah")
            AddFont("Vani")
            AddFont("Verdana")
            AddFont("Vijaya")
            AddFont("Viner Hand ITC")
            AddFont("Vladimir Script")
            AddFont("Vrinda")
            AddFont("Webdings")
            AddFont("Wide Latin")
            AddFont("Wingdings")
            AddFont("Wingdings 2")
            AddFont("Wingdings 3")

            ' Runs after the fixed names, so file or system names that repeat them are dropped by
            ' AddFont.
            CreateFontFile(szAppPath)
        End If
	End Sub

    ''' <summary>
    ''' Appends every name in sorted order and selects the first, which is the earliest-sorting
    ''' name; with an empty list nothing is selected. Items already in the combo are not cleared, so
    ''' a second call on the same combo lists each name twice. A constructor must have run first,
    ''' because m_arrFonts is otherwise Nothing.
    ''' </summary>
    Public Sub InitCombo(ByVal objCombo As FontComboBox)
        ' Bracketing the additions with BeginUpdate and EndUpdate keeps the combo from repainting
        ' once per added name.
        objCombo.BeginUpdate()

        Dim iter As IDictionaryEnumerator = m_arrFonts.GetEnumerator()
        While (iter.MoveNext())
            ' Value and Key hold the same string, so either would give the same item.
            Dim font As DictionaryEntry = iter.Current
            objCombo.Items.Add(font.Value)
        End While

        If objCombo.Items.Count > 0 Then
            objCombo.SelectedIndex = 0
        End If

        objCombo.EndUpdate()
    End Sub

	''' <summary>
	''' Does the same filling as the single-combo overload for five combos in one pass over the
	''' list, so every combo gets identical items in identical order.
	''' </summary>
	Public Sub InitCombo(ByVal objCombo1 As FontComboBox, ByVal objCombo2 As FontComboBox, ByVal objCombo3 As FontComboBox, ByVal objCombo4 As FontComboBox, ByVal objCombo5 As FontComboBox)
		objCombo1.BeginUpdate()
		objCombo2.BeginUpdate()
		objCombo3.BeginUpdate()
		objCombo4.BeginUpdate()
		objCombo5.BeginUpdate()

        Dim iter As IDictionaryEnumerator = m_arrFonts.GetEnumerator()
        While (iter.MoveNext())
            Dim font As DictionaryEntry = iter.Current

            objCombo1.Items.Add(font.Value)
            objCombo2.Items.Add(font.Value)
            objCombo3.Items.Add(font.Value)
            objCombo4.Items.Add(font.Value)
            objCombo5.Items.Add(font.Value)
        End While

		' Each combo is checked on its own, since any of them may already have held items before
		' the call.
		If objCombo1.Items.Count > 0 Then
			objCombo1.SelectedIndex = 0
		End If
		If objCombo2.Items.Count > 0 Then
			objCombo2.SelectedIndex = 0
		End If
		If objCombo3.Items.Count > 0 Then
			objCombo3.SelectedIndex = 0
		End If
		If objCombo4.Items.Count > 0 Then
			objCombo4.SelectedIndex = 0
		End If
		If objCombo5.Items.Count > 0 Then
			objCombo5.SelectedIndex = 0
		End If

		objCombo1.EndUpdate()
		objCombo2.EndUpdate()
		objCombo3.EndUpdate()
		objCombo4.EndUpdate()
		objCombo5.EndUpdate()
	End Sub

	''' <summary>
	''' Fonts.txt acts as a cache. Once it exists, its lines are the only source of names beyond the
	''' fixed set and the installed families are not enumerated, so fonts installed later appear
	''' only after the file is gone. When it is absent, the file is built from the installed
	''' families while they are added to the list.
	''' </summary>
	Private Sub CreateFontFile(ByVal szAppPath As String)
		If Not cUtilities.FileExists(szAppPath + "Fonts.txt") Then
            Dim fs As StreamWriter = cUtilities.OpenStreamWriter(szAppPath + "Fonts.txt", False, False)
			' If no writer is returned, no installed names are added at all and the list holds
			' only the fixed names.
			If Not fs Is Nothing Then
                Dim ff As FontFamily
                Dim bWriteFailed As Boolean = False

                For Each ff In System.Drawing.FontFamily.Families
                    ' Same regular-style filter as GetInstalledFonts, so the cache holds the
                    ' families that method would return.
                    If ff.IsStyleAvailable(FontStyle.Regular) Then
                        ' A failed write does not stop the loop, so the remaining fonts are still
                        ' added. The incomplete file is removed once the writer is closed.
                        Try
							fs.WriteLine(ff.Name)
						Catch ex As Exception
							bWriteFailed = True
						End Try

						' Each name is added to the list even when its write failed, so the
						' current run still sees every installed family with a regular style.
						AddFont(ff.Name)
                    End If
                Next

                ' Closing comes before the delete below, so this writer no longer holds the file
                ' open when the delete runs.
                cUtilities.CloseStreamWriter(fs)

                ' An incomplete file is not kept, so a later run builds it again.
                If bWriteFailed Then
                    Try
                        ' If the delete itself throws, the exception is ignored and the file
                        ' stays, to be read as the cache by a later first construction.
                        File.Delete(szAppPath + "Fonts.txt")
                    Catch ex As Exception
                    End Try
                End If
			End If
		Else
            Dim fs As StreamReader = cUtilities.OpenFileStreamReader(szAppPath + "Fonts.txt")
			If Not fs Is Nothing Then
				' Starting from String.Empty rather than Nothing lets the loop make its first
				' ReadLine. ReadLine returns Nothing at end of file, which ends the loop.
				Dim szFont As String = String.Empty
				While Not szFont Is Nothing
					szFont = fs.ReadLine()
					If Not szFont Is Nothing Then
						' Blank lines arrive as empty strings and are dropped by AddFont.
						AddFont(szFont)
					End If
				End While
				cUtilities.CloseStreamReader(fs)
			End If
        End If
	End Sub
End Class
