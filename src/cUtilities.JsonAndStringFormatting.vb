' Shared helper routines: check-digit and XOR block-check calculations, culture-aware date, time,
' name and number formatting, hand-built JSON and form-request strings, text/byte conversion,
' bitmap packing and small file helpers. No fields are kept, so every routine works only on its
' arguments plus the clock, the current culture and the currency settings. Every string/byte
' conversion goes through EncodingFor, so CalcBCC and ConvertStringToByteArray see the same bytes
' for a given format. The JSON builders return fragments that the caller concatenates in order:
' start marker, fields, end marker. Commas are chosen by the caller, except in AppendJSONField.
' The file helpers catch I/O errors and report them through a Boolean result or an unchanged ByRef
' argument.
Imports System.Threading
Imports System.Xml
Imports System.Text
Imports System.IO

Partial Public Class cUtilities

#Region "public functions"

    ''' <summary>
    ''' Builds one check digit for allStr. For "Mod 10" (also Nothing or empty) the weights run
    ''' 2,1,2,1 from the rightmost digit, and a product above 9 has 9 taken off it. The sum is
    ''' rounded up to the next multiple of 10, and the gap is the digit: "7992739871" sums to 67,
    ''' 70-67 gives "3". For "UPC", the digits in odd positions from the left are tripled and added
    ''' to the even ones: "03600029145" gives 42+16=58, so 10-8 gives 2. Any other Checktype returns
    ''' an empty string.
    ''' </summary>
    Public Shared Function Mod10Checkdigit2(ByVal allStr As String, ByVal Checktype As String) As String
        Dim strMod10Checkdigit As String = String.Empty
        Dim i As Integer
        Dim otot As Integer
        Dim etot As Integer
        Dim tst As Double
        Dim seq As Double
        Dim ar(50) As Double

        otot = 0
        etot = 0

        If Checktype Is Nothing Or Checktype = "" Or Checktype = "Mod 10" Then

            'to create the check digit

            allStr = Trim(allStr)
            ' Weight table indexed by position from the right, 1-based; odd positions weigh 2.
            For seq = 1 To 40
                If seq Mod 2 <> 0 Then
                    ar(seq) = 2
                Else
                    ar(seq) = 1
                End If
            Next seq

            tst = 0
            For i = Len(allStr) To 1 Step -1
                ' Len(allStr)-i+1 turns the left-based index i into the position counted from the
                ' right, so the weights start at the check-digit end.
                If Val(Mid(allStr, i, 1)) * ar(Val((Len(allStr)) - i + 1)) > 9 Then
                    ' A doubled digit of 10-18 contributes the sum of its two digits, e.g. 8*2=16
                    ' adds 7.
                    tst = tst + Val(Mid(allStr, i, 1)) * ar(Val((Len(allStr)) - i + 1)) - 10 + 1
                Else
                    tst = tst + Val(Mid(allStr, i, 1)) * ar(Val((Len(allStr)) - i + 1))
                End If
            Next
            ' Finds the smallest multiple of 10 not below the total; a total of exactly 60 gives a
            ' gap of 0.
            For seq = 10 To 1000 Step 10
                If seq = tst Or seq > tst Then Exit For
            Next
            ' Str puts a leading space before non-negative numbers, so Right(...,1) keeps only the
            ' digit.
            strMod10Checkdigit = Right(Str(seq - tst), 1)


        ElseIf Checktype = "UPC" Then
            'to create the check digit

            allStr = Trim(allStr)

            For i = 1 To Len(allStr) Step 2

                etot = etot + CInt(Mid(allStr, i, 1))

            Next i

            etot = etot * 3

            For i = 2 To Len(allStr) Step 2
                otot = otot + CInt(Mid(allStr, i, 1))
            Next i

            tst = etot + otot

            ' Right(tst,1) is the last digit of the total; a total ending in 0 maps to 10 so the
            ' check digit is 0 rather than 10.
            strMod10Checkdigit = 10 - IIf(Right(tst, 1) = 0, 10, Right(tst, 1))

        End If

        Mod10Checkdigit2 = strMod10Checkdigit

        Exit Function

    End Function

    ''' <summary>
    ''' True when the XOR of all bytes is zero, which holds when the data ends with its own
    ''' block-check byte: 02 31 33 gives 02 xor 31 xor 33 = 0. An empty array also gives True.
    ''' </summary>
    Public Shared Function CheckSumOK(arrData As Byte()) As Boolean
        Dim bccValue As Integer

        For i As Integer = 0 To arrData.Length - 1
            bccValue = bccValue Xor arrData(i)
        Next
        If bccValue = 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' XOR of every byte of szData once encoded in eFormat, so the result lies in 0-255; "AB" gives
    ''' 41h xor 42h = 03h.
    ''' </summary>
    Public Shared Function CalcBCC(ByVal szData As String, ByVal eFormat As EncodingFormat) As Integer
        Dim arrBytes As Byte() = ConvertStringToByteArray(szData, eFormat)
        Dim bccValue As Integer
        For i As Integer = 0 To arrBytes.Length - 1
            bccValue = bccValue Xor arrBytes(i)
        Next
        Return bccValue
    End Function

    ''' <summary>
    ''' Same XOR as CalcBCC, with the encoding fixed to ISO-8859-1, where each character up to 255
    ''' is one byte.
    ''' </summary>
    Public Shared Function CalcBCCISO(ByVal szData As String) As Integer
        Dim arrBytes As Byte() = ConvertStringToByteArray(szData, EncodingFormat.eISO_8859_1)
        Dim bccValue As Integer
        For i As Integer = 0 To arrBytes.Length - 1
            bccValue = bccValue Xor arrBytes(i)
        Next
        Return bccValue
    End Function

    Public Shared Function CalcBCCFromBytes(ByVal arrBytes As Byte()) As Integer
        Dim bccValue As Integer
        For i As Integer = 0 To arrBytes.Length - 1
            bccValue = bccValue Xor arrBytes(i)
        Next
        Return bccValue
    End Function

    Public Shared Function CalcBCC(arrBytes As Byte()) As Integer
        Dim bccValue As Integer
        For i As Integer = 0 To arrBytes.Length - 1
            bccValue = bccValue Xor arrBytes(i)
        Next
        Return bccValue
    End Function

    ''' <summary>
    ''' Parses "a/b/c" into a midnight date. The order is day/month/year unless szCulture begins
    ''' with "m/d" in any case. So "03/04/2021" is 3 April under "dd/MM/yyyy" and 4 March under
    ''' "M/d/yyyy". A string without exactly three parts, or parts that make an impossible date such
    ''' as 31/02, gives 1 January 1900.
    ''' </summary>
    Public Shared Function MakeDateWithCulture(ByVal szDate As String, ByVal szCulture As String) As Date
        If szDate Is Nothing Then szDate = String.Empty
        Dim arrParts As String() = szDate.Split("/"c)
        Dim iDay As Integer
        Dim iMonth As Integer
        Dim iYear As Integer

        If arrParts.Length = 3 Then
            iDay = CInt(arrParts(0))
            iMonth = CInt(arrParts(1))
            iYear = CInt(arrParts(2))
            If szCulture.ToLower.StartsWith("m/d") Then
                iMonth = CInt(arrParts(0))
                iDay = CInt(arrParts(1))
            End If
        Else
            iDay = 1
            iMonth = 1
            iYear = 1900
        End If

        Dim dtNew As Date
        Try
            dtNew = New Date(iYear, iMonth, iDay, 0, 0, 0, 0)
        Catch ex As Exception
            dtNew = New Date(1900, 1, 1, 0, 0, 0, 0)
        End Try
        Return dtNew
    End Function

    ''' <summary>
    ''' Reads the current culture's short date pattern only to choose month-first or day-first
    ''' order; the separator is always szSep. Day and month are padded to two digits. With
    ''' bShortYear a four-digit year keeps its last two digits, so 5 March 2024 in a day-first
    ''' culture gives "05/03/24".
    ''' </summary>
    Public Shared Function FormatDateString(ByVal dtDate As Date, Optional bShortYear As Boolean = False, Optional szSep As String = "/") As String
        Dim szDate As String = System.Globalization.DateTimeFormatInfo.CurrentInfo.ShortDatePattern
        Dim szVal As String
        Dim bMonthFirst As Boolean = False

        szDate = szDate.ToUpper
        If szDate.StartsWith("MM/") Then bMonthFirst = True
        If szDate.StartsWith("M/") Then bMonthFirst = True

        If bShortYear Then
            Dim szYear As String = dtDate.Year.ToString
            If szYear.Length = 4 Then szYear = Mid(szYear, 3, 2)
            If bMonthFirst Then
                szVal = dtDate.Month.ToString.PadLeft(2, "0"c) & szSep & dtDate.Day.ToString.PadLeft(2, "0"c) & szSep & szYear
            Else
                szVal = dtDate.Day.ToString.PadLeft(2, "0"c) & szSep & dtDate.Month.ToString.PadLeft(2, "0"c) & szSep & szYear
            End If
        Else
            If bMonthFirst Then
                szVal = dtDate.Month.ToString.PadLeft(2, "0"c) & szSep & dtDate.Day.ToString.PadLeft(2, "0"c) & szSep & dtDate.Year.ToString
            Else
                szVal = dtDate.Day.ToString.PadLeft(2, "0"c) & szSep & dtDate.Month.ToString.PadLeft(2, "0"c) & szSep & dtDate.Year.ToString
            End If
        End If

        Return szVal
    End Function

    ''' <summary>
    ''' 24-hour clock with zero-padded fields, e.g. 9:05:03 gives "09:05" or "09:05:03".
    ''' </summary>
    Public Shared Function FormatTimeString(ByVal dtDate As Date, ByVal bWantSecond As Boolean) As String
        If bWantSecond Then
            FormatTimeString = dtDate.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDate.Minute.ToString.PadLeft(2, "0"c) & ":" & dtDate.Second.ToString.PadLeft(2, "0"c)
        Else
            FormatTimeString = dtDate.Hour.ToString.PadLeft(2, "0"c) & ":" & dtDate.Minute.ToString.PadLeft(2, "0"c)
        End If
    End Function

    ''' <summary>
    ''' Decodes the bytes into a bitmap and shows it, resizing the picture box itself to the image
    ''' size. An image larger than the box in either direction is first shrunk by the smaller of the
    ''' two ratios, which keeps the aspect ratio and fits both sides. Bytes that do not decode hide
    ''' the box; a Nothing argument does nothing.
    ''' </summary>
    Public Shared Sub LoadImage(ByVal arrBytes As Byte(), ByVal objPictureBox As PictureBox)
        If arrBytes IsNot Nothing AndAlso objPictureBox IsNot Nothing Then

            Dim objStream As System.IO.MemoryStream = Nothing
            Try
                objStream = New System.IO.MemoryStream
                objStream.Write(arrBytes, 0, arrBytes.Length)
                objStream.Position = 0
            Catch ex As Exception
                objStream = Nothing
            End Try
            Dim bmp As Bitmap = Nothing

            If objStream IsNot Nothing Then
                Try
                    ' The bitmap is copied so the memory stream can be closed afterwards; a Bitmap
                    ' built straight from a stream needs that stream kept open for its lifetime.
                    Using bmpTmp As New Bitmap(objStream)
                        bmp = New Bitmap(bmpTmp)
                    End Using
                Catch ex As Exception
                    bmp = Nothing
                End Try
                objStream.Close()
                objStream.Dispose()
            End If

            If bmp IsNot Nothing Then
                Dim imagewidth As Integer
                Dim imageheight As Integer
                Dim pictureboxwidth As Integer
                Dim pictureboxheight As Integer

                imagewidth = bmp.Width
                imageheight = bmp.Height
                pictureboxwidth = objPictureBox.Width
                pictureboxheight = objPictureBox.Height

                If imageheight > pictureboxheight Or imagewidth > pictureboxwidth Then

                    ' --- Compute resize ratio. --
                    Dim ratiowidth As Double
                    Dim ratioheight As Double

                    ratiowidth = pictureboxwidth / imagewidth
                    ratioheight = pictureboxheight / imageheight

                    ' Example: a 400x200 image in a 100x100 box gives ratios 0.25 and 0.5; the
                    ' smaller one makes it 100x50.
                    If ratiowidth < ratioheight Then
                        imagewidth = CInt(imagewidth * ratiowidth)
                        imageheight = CInt(imageheight * ratiowidth)
                    Else
                        imagewidth = CInt(imagewidth * ratioheight)
                        imageheight = CInt(imageheight * ratioheight)
                    End If
                End If

                objPictureBox.Width = imagewidth
                objPictureBox.Height = imageheight
                ' StretchImage draws the image at the new box size; a smaller image leaves the box
                ' set to the image's own size.
                objPictureBox.SizeMode = PictureBoxSizeMode.StretchImage
                objPictureBox.Image = bmp
            Else
                objPictureBox.Visible = False
            End If
        End If ' If arrBytes IsNot Nothing AndAlso objPictureBox IsNot Nothing Then
    End Sub

    ''' <summary>
    ''' Always day/month/year with "/" whatever the culture, e.g. 5, 3, 2024 gives "05/03/2024".
    ''' </summary>
    Public Shared Function FormatDate(ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer) As String
        FormatDate = iDay.ToString.PadLeft(2, "0"c) & "/" & iMonth.ToString.PadLeft(2, "0"c) & "/" & iYear.ToString
    End Function

    Public Shared Function FormatDate(ByVal dtDate As Date) As String
        FormatDate = dtDate.Day.ToString.PadLeft(2, "0"c) & "/" & dtDate.Month.ToString.PadLeft(2, "0"c) & "/" & dtDate.Year.ToString
    End Function

    ''' <summary>
    ''' The date is an expiry day that stays valid through its whole day: one day is added, so 10
    ''' May 2024 counts as expired from 11 May at midnight. Days or months of zero or less, years up
    ''' to 1900, and impossible dates (the constructor's exception is swallowed) all return False.
    ''' </summary>
    Public Shared Function Expired(ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer) As Boolean
        If iDay > 0 AndAlso iMonth > 0 AndAlso iYear > 1900 Then
            Try
                Dim dtDate As New Date(iYear, iMonth, iDay)
                dtDate = dtDate.AddDays(1)
                If dtDate < Date.Now Then
                    Return True
                End If
            Catch ex As Exception

            End Try
        End If
        Return False
    End Function

    ''' <summary>
    ''' Joins the non-empty parts with single spaces, so a missing title or first name leaves no
    ''' double space; Trim removes spaces at the outer ends.
    ''' </summary>
    Public Shared Function FormatName(ByVal szTitle As String, ByVal szFirstName As String, ByVal szSurName As String) As String
        Dim szName As String = String.Empty
        If szTitle IsNot Nothing AndAlso szTitle.Length > 0 Then
            If szName.Length > 0 Then szName &= " "
            szName &= szTitle
        End If
        If szFirstName IsNot Nothing AndAlso szFirstName.Length > 0 Then
            If szName.Length > 0 Then szName &= " "
            szName &= szFirstName
        End If
        If szSurName IsNot Nothing AndAlso szSurName.Length > 0 Then
            If szName.Length > 0 Then szName &= " "
            szName &= szSurName
        End If
        Return Trim(szName)
    End Function

    Public Shared Function BoolToYesNO(ByVal bVal As Boolean) As String
        If bVal Then
            Return "Yes"
        Else
            Return "No"
        End If
    End Function

#End Region

#Region "JSON Specific"

    ''' <summary>
    ''' Pulls the text of a "message" string property out of raw JSON text; without that key the
    ''' input comes back unchanged. For {"message":"Bad token","code":5} the value is cut at the
    ''' next ," and its closing quote is dropped, giving Bad token. When message is the last
    ''' property, removing "} gives the same plain text.
    ''' </summary>
    Public Shared Function GetJsonError(ByVal szData As String) As String
        Dim szRet As String = szData
        If szData IsNot Nothing AndAlso szData.Length > 0 Then
            Dim szDecode As String
            Dim szStart As String = """message"":"""
            Dim iPos As Integer = szData.IndexOf(szStart)
            If iPos > -1 Then
                ' IndexOf is zero-based and Mid one-based, so iPos+1 is the key's first character
                ' and adding its length lands on the value's first character.
                szDecode = Mid(szData, iPos + 1 + szStart.Length)
                szDecode = szDecode.Replace("""}", "")
                iPos = szDecode.IndexOf(",""")
                If iPos > -1 Then
                    szDecode = Mid(szDecode, 1, iPos)
                    If szDecode.EndsWith("""") Then szDecode = Mid(szDecode, 1, szDecode.Length - 1)
                    szDecode = szDecode.Replace("""}", "")
                End If
                szRet = szDecode
            Else
                szRet = szData
            End If
        End If
        Return szRet
    End Function

    ''' <summary>
    ''' Near maps to Left and Far to Right; any other value leaves "None".
    ''' </summary>
    Public Shared Function JustificationString(ByVal eJustIfication As System.Drawing.StringAlignment) As String
        Dim szJustification As String = "None"
        Select Case eJustIfication
            Case StringAlignment.Center
                szJustification = "Center"

            Case StringAlignment.Far
                szJustification = "Right"

            Case StringAlignment.Near
                szJustification = "Left"

        End Select
        Return szJustification
    End Function

    ''' <summary>
    ''' UTF-8 bytes to Base64; ConvertFromBase64String reverses it, so non-ASCII text survives the
    ''' round trip.
    ''' </summary>
    Public Shared Function ConvertToBase64String(ByVal szVal As String) As String
        Dim arrbytes As Byte() = System.Text.Encoding.UTF8.GetBytes(szVal)
        Return System.Convert.ToBase64String(arrbytes)
    End Function

    Public Shared Function ConvertFromBase64String(ByVal szVal As String) As String
        Dim arrbytes As Byte() = Convert.FromBase64String(szVal)
        Return System.Text.Encoding.UTF8.GetString(arrbytes)
    End Function

    ''' <summary>
    ''' The text encoding for eFormat. An encoding the machine does not have gives the system
    ''' default ANSI encoding.
    ''' </summary>
    Private Shared Function EncodingFor(ByVal eFormat As EncodingFormat) As Encoding
        Dim enc As Encoding = Nothing
        Select Case eFormat
            Case EncodingFormat.e858
                Try
                    enc = Encoding.GetEncoding(858)
                Catch ex As Exception
                    enc = Nothing
                End Try

            Case EncodingFormat.eAscII
                Try
                    ' Encoding.ASCII writes "?" for characters above 127, so those bytes do not
                    ' round-trip.
                    enc = Encoding.ASCII
                Catch ex As Exception
                    enc = Nothing
                End Try

            Case EncodingFormat.eUTF8
                Try
                    enc = Encoding.UTF8
                Catch ex As Exception
                    enc = Nothing
                End Try

            Case EncodingFormat.eISO_8859_1
                Try
                    enc = Encoding.GetEncoding("ISO-8859-1")
                Catch ex As Exception
                    enc = Nothing
                End Try
        End Select
        If enc Is Nothing Then
            enc = Encoding.Default
        End If

        Return enc
    End Function

    ''' <summary>
    ''' Decodes with the same encoding choice as ConvertStringToByteArray; Nothing gives an empty
    ''' string rather than an error.
    ''' </summary>
    Public Shared Function ConvertByteArrayToString(ByVal b As Byte(), eFormat As EncodingFormat) As String
        If b IsNot Nothing Then
            Dim enc As Encoding = EncodingFor(eFormat)
            Return enc.GetString(b, 0, b.Length)
        End If
        Return String.Empty
    End Function

    ''' <summary>
    ''' The bytes of szData in eFormat, the reverse of ConvertByteArrayToString. Nothing gives an
    ''' empty array.
    ''' </summary>
    Public Shared Function ConvertStringToByteArray(ByVal szData As String, ByVal eFormat As EncodingFormat) As Byte()
        If szData Is Nothing Then szData = String.Empty
        Return EncodingFor(eFormat).GetBytes(szData)
    End Function

    ''' <summary>
    ''' Two decimals with at least one integer digit. When a symbol is given, a minus sign is moved
    ''' in front of it, so "$" and -5.5 give "-$5.50" rather than "$-5.50". Without a symbol Format
    ''' places the sign itself.
    ''' </summary>
    Public Shared Function FormatVal(ByVal szCurrencySymbol As String, ByVal dValue As Double) As String
        If szCurrencySymbol Is Nothing Then szCurrencySymbol = String.Empty
        Dim szVal As String = szCurrencySymbol & Format(dValue, "#0.00")
        If szCurrencySymbol.Length > 0 Then
            If dValue < 0 Then
                dValue *= -1
                szVal = "-" & szCurrencySymbol & Format(dValue, "#0.00")
            End If
        End If

        Return szVal
    End Function

    ''' <summary>
    ''' Same layout as the overload above, with the symbol read from the global currency settings on
    ''' each call.
    ''' </summary>
    Public Shared Function FormatVal(ByVal dValue As Double) As String
        Dim Settings As New cGlobalSettings
        Dim szCurrencySymbol As String

        With CType(Settings.GetInterFace(cGlobalSettings.eGlobalSettingsType.eCurrency), cGlobalSettings.cCurrencySettings)
            szCurrencySymbol = .CurrencySymbolFormatted
        End With
        Dim szVal As String = szCurrencySymbol & Format(dValue, "#0.00")
        If szCurrencySymbol.Length > 0 Then
            If dValue < 0 Then
                dValue *= -1
                szVal = "-" & szCurrencySymbol & Format(dValue, "#0.00")
            End If
        End If

        Return szVal
    End Function

    ''' <summary>
    ''' Word-wraps text on single spaces into lines no longer than the column width, counting one
    ''' joining space per word after the first. Width 10 turns "the quick brown fox" into "the
    ''' quick" and "brown fox". A word longer than the width is kept whole on its own line.
    ''' </summary>
    Public Shared Function SplitLine(ByVal szText As String, ByVal bDoubleWidth As Boolean, iColWidth As Integer) As System.Collections.ArrayList
        Dim alstRet As New System.Collections.ArrayList

        Dim szLine As String = String.Empty
        Dim iWidth As Integer = iColWidth
        Dim szWord As String
        Dim iLength As Integer

        Dim szTmp As String = szText

        If bDoubleWidth Then
            ' Double-width characters halve the column count; dividing into an Integer rounds half
            ' to even, so 15 gives 8 and 13 gives 6.
            iWidth = iWidth / 2
        End If

        Dim arrParts As String() = szTmp.Split(" "c)

        For Each szWord In arrParts
            iLength = szWord.Length

            If szLine.Length > 0 Then
                iLength += 1
            End If

            If szLine.Length + iLength <= iWidth Then
                If szLine.Length > 0 Then
                    szLine &= " "
                End If
                szLine &= szWord
            Else
                ' The overflowing word starts the next line; an empty current line is not added.
                If szLine.Length > 0 Then alstRet.Add(szLine)
                szLine = szWord
            End If
        Next szWord

        If szLine.Length > 0 Then
            alstRet.Add(szLine)
            szLine = String.Empty
        End If

        Return alstRet
    End Function

    ''' <summary>
    ''' Splits on a multi-character terminator and drops empty pieces. The check runs before each
    ''' character is appended, so the terminator is complete before the piece is cut. "ab||cd" with
    ''' "||" gives "ab" and "cd", and "a||||b" gives "a" and "b".
    ''' </summary>
    Public Shared Function SplitString(ByVal szString As String, szTerm As String) As System.Collections.ArrayList
        Dim arrList As New System.Collections.ArrayList

        If szString IsNot Nothing AndAlso szString.Length > 0 Then
            Dim szCurr As String = String.Empty
            For Each char1 As Char In szString
                If szCurr.EndsWith(szTerm) Then
                    Dim iLength As Integer = szTerm.Length
                    Dim szVal As String = Mid(szCurr, 1, szCurr.Length - iLength)

                    If szVal.Length > 0 Then
                        arrList.Add(szVal)
                    End If
                    szCurr = char1
                Else
                    szCurr &= char1
                End If
            Next char1

            ' The last piece may still end with the terminator when the text ends in one, so it is
            ' trimmed here before being kept.
            If szCurr.EndsWith(szTerm) Then
                szCurr = Mid(szCurr, 1, szCurr.Length - szTerm.Length)
            End If
            If szCurr.Length > 0 Then
                arrList.Add(szCurr)
                szCurr = String.Empty
            End If
        End If
        Return arrList
    End Function

    ''' <summary>
    ''' Builds the format "#0." followed by iDP zeros ("0" padded to iDP characters), so 1.5 with
    ''' iDP 3 gives "1.500". iDP of 0 or less rounds to a whole number.
    ''' </summary>
    Public Shared Function FormatNumber(ByVal dValue As Double, ByVal iDP As Integer) As String
        If iDP > 0 Then
            Dim szFormat As String = "0"
            szFormat = szFormat.PadRight(iDP, "0"c)
            Return Format(dValue, "#0." & szFormat)
        End If
        Return Format(dValue, "#0")
    End Function

    Public Shared Function FormatNumber(ByVal dValue As Double, ByVal iDP As Integer, ByVal szSep As String) As String
        Dim szVal As String
        If iDP > 0 Then
            Dim szFormat As String = "0"
            szFormat = szFormat.PadRight(iDP, "0"c)
            szVal = Format(dValue, "#0." & szFormat)
        Else
            szVal = Format(dValue, "#0")
        End If
        ' Only a period is replaced, so szSep takes effect where the current culture formats
        ' decimals with a period.
        If szSep.Length > 0 Then
            szVal = szVal.Replace(".", szSep)
        End If
        Return szVal
    End Function

    ''' <summary>
    ''' Parses a single fragment and returns its first node as an element, so the text must begin
    ''' with the element itself. A leading XML declaration or comment would make the first node
    ''' something else and the cast fail. No XmlResolver means external DTDs and entities are not
    ''' fetched.
    ''' </summary>
    Public Shared Function CreateXMLElement(ByVal szTxt As String) As XmlElement
        Dim objXMLDoc As New XmlDocument
        objXMLDoc.XmlResolver = Nothing
        objXMLDoc.LoadXml(szTxt)
        Return CType(objXMLDoc.FirstChild, XmlElement)
    End Function

    ''' <summary>
    ''' Tries the delete up to five times with a 300 ms pause after each failure, which covers files
    ''' still briefly held open. A Nothing path or a folder that is already gone counts as deleted.
    ''' </summary>
    Public Shared Function DeleteFolder(ByVal szFolder As String, bRecursive As Boolean) As Boolean
        Dim bDeleted As Boolean = False
        If szFolder IsNot Nothing Then
            If DirectoryExists(szFolder) Then
                For iCount As Integer = 1 To 5
                    Try
                        System.IO.Directory.Delete(szFolder, bRecursive)
                        bDeleted = True
                    Catch ex As Exception
                        bDeleted = False
                    End Try
                    If bDeleted Then
                        Exit For
                    Else
                        Thread.Sleep(300)
                    End If
                Next iCount
            Else
                bDeleted = True
            End If
        Else
            bDeleted = True
        End If
        Return bDeleted
    End Function

    ''' <summary>
    ''' Compact timestamp: year, then month, day, hour, minute and second at two digits each, and
    ''' milliseconds at four. 5 March 2024 14:07:09.045 gives "2024030514070900" + "45" padded to
    ''' "0045"; bShortYear subtracts 2000, giving "24..." without padding.
    ''' </summary>
    Public Shared Function CreateDateTimeString(dtDate As DateTime, bShortYear As Boolean) As String
        Dim iYear As Integer = dtDate.Year
        If bShortYear Then
            iYear = iYear - 2000
        End If
        Return iYear & dtDate.Month.ToString.PadLeft(2, "0"c) & dtDate.Day.ToString.PadLeft(2, "0"c) & dtDate.Hour.ToString.PadLeft(2, "0"c) & dtDate.Minute.ToString.PadLeft(2, "0"c) & dtDate.Second.ToString.PadLeft(2, "0"c) & dtDate.Millisecond.ToString.PadLeft(4, "0"c)
    End Function

    ''' <summary>
    ''' yyyyMMdd with no separators, e.g. "20240305".
    ''' </summary>
    Public Shared Function CreateDateString(dtDate As DateTime) As String
        Return dtDate.Year & dtDate.Month.ToString.PadLeft(2, "0"c) & dtDate.Day.ToString.PadLeft(2, "0"c)
    End Function

    ''' <summary>
    ''' Compares only the time of day of dtDate with the current time today. A dtDate of 09:30 on
    ''' any date is reached once the clock passes 09:30. Dates in or before 1900 mean no time was
    ''' set and always count as reached.
    ''' </summary>
    Public Shared Function GreaterThanTime(ByVal dtDate As DateTime) As Boolean
        If dtDate.Year > 1900 Then
            Dim dtNow As Date = Date.Now
            Dim dtRemote As Date = New Date(dtNow.Year, dtNow.Month, dtNow.Day, dtDate.Hour, dtDate.Minute, dtDate.Second)
            If dtNow >= dtRemote Then
                Return True
            End If
        Else
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' One part of a multipart/form-data body, with LF line endings and a blank line before the
    ''' data. An empty field name instead writes the closing "--boundary--" line, so callers append
    ''' their fields first and finish with an empty name.
    ''' </summary>
    Public Shared Function AddFormField(ByVal szboundaryID As String, ByVal szField As String, ByVal szData As String) As String
        Dim sz As String = String.Empty
        If szField.Length > 0 Then
            sz &= "--" & szboundaryID & vbLf
            sz &= "Content-Disposition: form-data; name=""" & szField & """" & vbLf
            sz &= vbLf
            sz &= szData & vbLf
        Else
            sz &= "--" & szboundaryID & "--" & vbLf
        End If
        Return sz
    End Function

    ''' <summary>
    ''' Appends field=value to an URL-encoded request, putting "&amp;" only between pairs; an empty
    ''' field name adds nothing.
    ''' </summary>
    Public Shared Sub AddRequestField(ByRef szRequest As String, ByVal szField As String, ByVal szData As String)
        If szField.Length > 0 Then
            If szRequest.Length > 0 Then szRequest &= "&"
            szRequest &= szField & "=" & UrlEncode2(szData)
        End If
    End Sub

    Public Shared Sub FixJsonChars(ByRef szJSON As String)
        If szJSON IsNot Nothing AndAlso szJSON.Length > 0 Then
            ' Backslashes must be escaped first; otherwise the backslashes added by the later
            ' replacements would be doubled. For example, a"b becomes a\"b.
            szJSON = szJSON.Replace("\", "\\")
            szJSON = szJSON.Replace("""", "\""")
            szJSON = szJSON.Replace(vbCr, "\r")
            szJSON = szJSON.Replace(vbLf, "\n")
            szJSON = szJSON.Replace(vbTab, "\t")
        End If
    End Sub

    ''' <summary>
    ''' With bString the value is escaped and quoted. Otherwise it is written raw as a number or
    ''' literal, with VB's "True"/"False" lowered to JSON true/false. An empty field name writes a
    ''' bare value for use inside arrays. The trailing comma is on by default, so the caller passes
    ''' False for the last member: ("n","5") gives "n": 5,
    ''' </summary>
    Public Shared Function AddJSONField(ByVal szField As String, ByVal szVal As String, Optional ByVal bString As Boolean = False, Optional bAddComma As Boolean = True) As String
        Dim sz As String = String.Empty
        If bString Then
            If szVal Is Nothing Then szVal = String.Empty
            FixJsonChars(szVal)

            If szField.Length > 0 Then
                sz &= """" & szField & """"
                sz &= ": "
            End If
            sz &= """" & szVal & """"
        Else
            If szField.Length > 0 Then
                sz &= """" & szField & """"
                sz &= ": "
            End If
            If szVal = "True" Then szVal = "true"
            If szVal = "False" Then szVal = "false"
            sz &= szVal
        End If
        If bAddComma Then
            sz &= ","
        End If
        Return sz
    End Function

    ''' <summary>
    ''' Formats the date through MakeJSONDateTime and quotes it; unlike the string overload, its
    ''' comma is followed by a space.
    ''' </summary>
    Public Shared Function AddJSONField(ByVal szField As String, ByVal dtVal As Date, bAddComma As Boolean) As String
        Dim sz As String = String.Empty

        Dim szDate As String = MakeJSONDateTime(dtVal, True)

        If szField.Length > 0 Then
            sz &= """" & szField & """"
            sz &= ": "
        End If
        sz &= """" & szDate & """"
        If bAddComma Then
            sz &= ", "
        End If
        Return sz
    End Function

    ''' <summary>
    ''' Appends a member to JSON built so far and decides the comma itself. None is added after a
    ''' lone "{" or to an empty string; one comes before anything else. "{" then ("a","1",False) and
    ''' ("b","x",True) give {"a": 1,"b": "x". String values have double quotes removed rather than
    ''' escaped.
    ''' </summary>
    Public Shared Sub AppendJSONField(ByRef szCurrentJson As String, ByVal szField As String, ByVal szVal As String, ByVal bString As Boolean)
        Dim sz As String = String.Empty
        If bString Then
            If szVal Is Nothing Then szVal = String.Empty
            szVal = szVal.Replace("""", "")
            If szField.Length > 0 Then
                sz &= """" & szField & """"
                sz &= ": "
            End If
            sz &= """" & szVal & """"
        Else
            If szField.Length > 0 Then
                sz &= """" & szField & """"
                sz &= ": "
            End If
            If szVal = "True" Then szVal = "true"
            If szVal = "False" Then szVal = "false"
            sz &= szVal
        End If

        Dim bAddComma As Boolean = False
        If Trim(szCurrentJson) = "{" Then
            bAddComma = False
        ElseIf szCurrentJson.Length > 0 Then
            bAddComma = True
        End If
        If bAddComma Then
            sz = "," & sz
        End If

        szCurrentJson &= sz
    End Sub

    ''' <summary>
    ''' Wraps already-built element text in a named array; an empty name returns an empty string,
    ''' brackets included. No comma is added.
    ''' </summary>
    Public Shared Function AddJSONArray(ByVal szField As String, szArrayJson As String) As String
        Dim sz As String = String.Empty

        If szField.Length > 0 Then
            sz &= """" & szField & """"
            sz &= ": "
            sz &= "["
            If szArrayJson.Length > 0 Then
                sz &= szArrayJson
            End If
            sz &= "]"
        End If

        Return sz
    End Function

    ''' <summary>
    ''' Same as AddJSONArray but with braces, for a named nested object whose members are already
    ''' built.
    ''' </summary>
    Public Shared Function AddJSONElement(ByVal szElement As String, szJson As String) As String
        Dim sz As String = String.Empty

        If szElement.Length > 0 Then
            sz &= """" & szElement & """"
            sz &= ": "
            sz &= "{"
            If szJson.Length > 0 Then
                sz &= szJson
            End If
            sz &= "}"
        End If

        Return sz
    End Function

    ''' <summary>
    ''' Opens a named object, or a bare "{" for the root or an array element when the name is empty;
    ''' pair it with AddJSONEndObject.
    ''' </summary>
    Public Shared Function AddJSONStartObject(ByVal szElement As String) As String
        Dim sz As String = String.Empty

        If szElement.Length > 0 Then
            sz &= """" & szElement & """"
            sz &= ": "
            sz &= "{"
        Else
            sz &= "{"
        End If

        Return sz
    End Function

    ''' <summary>
    ''' Array counterpart of AddJSONStartObject; close it with AddJSONEndArray.
    ''' </summary>
    Public Shared Function AddJSONStartArray(ByVal szElement As String) As String
        Dim sz As String = String.Empty

        If szElement.Length > 0 Then
            sz &= """" & szElement & """"
            sz &= ": "
            sz &= "["
        Else
            sz &= "["
        End If

        Return sz
    End Function

    ''' <summary>
    ''' bAddComma is True when another member follows this object at the same level.
    ''' </summary>
    Public Shared Function AddJSONEndObject(ByVal bAddComma As Boolean) As String
        Dim sz As String = "}"

        If bAddComma Then
            sz &= ","
        End If

        Return sz
    End Function

    Public Shared Function AddJSONEndArray(ByVal bAddComma As Boolean) As String
        Dim sz As String = "]"

        If bAddComma Then
            sz &= ","
        End If

        Return sz
    End Function

#End Region

#Region "Marker File Specific"

    ''' <summary>
    ''' Writes the data as one UTF-8 line. A write error is swallowed, and the writer is passed to
    ''' CloseStreamWriter whether or not anything was written or opened.
    ''' </summary>
    Public Shared Sub AddMarkerFile(ByVal szFileName As String, szData As String)
        Dim objStreamWriter As StreamWriter = OpenStreamWriter(szFileName, False, False, Encoding.UTF8)
        If (objStreamWriter IsNot Nothing) Then
            If szData IsNot Nothing AndAlso szData.Length > 0 Then
                Try
                    objStreamWriter.WriteLine(szData)
                Catch ex As Exception

                End Try
            End If
        End If
        CloseStreamWriter(objStreamWriter)
    End Sub

#End Region

#Region "File system routines"

    ''' <summary>
    ''' Unless appending, the old file is deleted first. The result is True only when the line, with
    ''' its line terminator, was written.
    ''' </summary>
    Public Shared Function WriteToFile(ByVal szFileName As String, szData As String, bAppend As Boolean) As Boolean
        Dim bWasOk As Boolean = False

        If Not bAppend Then
            DeleteFile(szFileName)
        End If

        Dim objStreamWriter As StreamWriter = OpenStreamWriter(szFileName, bAppend, False)
        If (objStreamWriter IsNot Nothing) Then
            Try
                objStreamWriter.WriteLine(szData)
                bWasOk = True
            Catch ex As Exception

            End Try
            CloseStreamWriter(objStreamWriter)
        End If
        Return bWasOk
    End Function

    ''' <summary>
    ''' Packs the image into one bit per pixel, row by row, most significant bit first (weights 128
    ''' down to 1). A pixel is set unless all of R, G and B exceed 230, so near-white counts as
    ''' blank. Eight pixels dark, six light, then one dark give 128+1 = 129. An image with no pixels
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetBlackWhiteBytes(ByVal objLogoBMP As Bitmap) As Byte()
        Dim iTotHeight As Integer
        Dim iTotWidth As Integer
        Dim clrData As System.Drawing.Color
        Dim iCount As Integer
        Dim iValue As Integer
        Dim iRef As Integer = 128

        Dim arrByteArray As Byte() = Nothing

        iTotHeight = objLogoBMP.Height
        iTotWidth = objLogoBMP.Width

        Dim y As Integer
        Dim x As Integer

        For y = 0 To iTotHeight - 1
            For x = 0 To iTotWidth - 1
                If y >= objLogoBMP.Height Or x >= objLogoBMP.Width Then
                    System.Threading.Thread.Sleep(0)
                Else

                    clrData = objLogoBMP.GetPixel(x, y)


                    If Not (clrData.R > 230 And clrData.G > 230 And clrData.B > 230) Then
                        iValue = iValue + iRef
                    End If
                End If

                ' A byte is emitted only after eight bits; the bit count carries across row ends,
                ' so rows start on byte boundaries only when the width is a multiple of eight.
                If iCount = 7 Then
                    Dim iUBound As Integer
                    If arrByteArray Is Nothing Then
                        iUBound = 0
                    Else
                        iUBound = arrByteArray.Length
                    End If

                    ' The array grows by one element for each finished byte.
                    ReDim Preserve arrByteArray(iUBound)
                    arrByteArray(iUBound) = CByte(iValue)

                    iCount = 0
                    iRef = 128
                    iValue = 0
                Else
                    iCount += 1
                    iRef = CInt(iRef / 2)
                End If
            Next
        Next

        Return arrByteArray
    End Function

    ''' <summary>
    ''' Replaces arrByteArray with the whole file's contents. A missing or empty file, or a stream
    ''' that fails to open, leaves the caller's array as it was.
    ''' </summary>
    Public Shared Sub ReadBytes(ByRef arrByteArray As Byte(), ByVal szFile As String)
        If FileExists(szFile) Then
            Dim objFileStream As FileStream = OpenFileStream(szFile)

            If objFileStream IsNot Nothing Then
                Try
                    If objFileStream.Length > 0 Then
                        ReDim arrByteArray(CInt(objFileStream.Length - 1))
                        objFileStream.Read(arrByteArray, 0, arrByteArray.Length)
                    End If
                Catch ex As Exception

                End Try
                CloseFileStream(objFileStream)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The old file is always deleted first. So an empty or Nothing array leaves no file and
    ''' returns False; True means every byte was written.
    ''' </summary>
    Public Shared Function WriteBytes(ByRef arrByteArray As Byte(), ByVal szFile As String) As Boolean

        DeleteFile(szFile)
        Dim bWasOk As Boolean = False

        If arrByteArray IsNot Nothing AndAlso arrByteArray.Length > 0 Then
            Dim objFileStream As FileStream = CreateFileStream(szFile)

            If objFileStream IsNot Nothing Then
                Try
                    objFileStream.Write(arrByteArray, 0, arrByteArray.Length)
                    bWasOk = True
                Catch ex As Exception

                End Try
                CloseFileStream(objFileStream)
            End If
        End If

        Return bWasOk
    End Function

    ''' <summary>
    ''' Draws r rotated by angle degrees about its own centre; ResetTransform afterwards also clears
    ''' any transform the caller had set on g.
    ''' </summary>
    Public Shared Sub RotateRectangle(g As Graphics, ByRef objPen As Pen, r As Rectangle, angle As Single)
        Using m As New Drawing2D.Matrix()
            m.RotateAt(angle, New PointF(CSng(r.Left + r.Width / 2), CSng(r.Top + r.Height / 2)))
            g.Transform = m
            g.DrawRectangle(objPen, r)
            g.ResetTransform()
        End Using
    End Sub

    ''' <summary>
    ''' Splits on the first character of szSep only and drops empty pieces, so "a,,b" with "," gives
    ''' "a" and "b"; Nothing or empty data gives an empty list.
    ''' </summary>
    Public Shared Function SplitData(ByVal szData As String, szSep As String) As ArrayList
        Dim objLines As New ArrayList
        If szData IsNot Nothing AndAlso szData.Length > 0 Then
            Dim arrParts As String() = szData.Split(CChar(szSep))
            If arrParts IsNot Nothing AndAlso arrParts.Length > 0 Then
                For Each szVal As String In arrParts
                    If szVal IsNot Nothing AndAlso szVal.Length > 0 Then
                        objLines.Add(szVal)
                    End If
                Next
            End If
        End If
        Return objLines
    End Function
#End Region

End Class
