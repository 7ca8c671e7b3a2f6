' Archives a day's report totals into per-terminal text files under the SalesHistory folder, then
' reads or deletes those archives. RecordSales reads every ReportTotals row, routes each row to a
' cTillRecord keyed by terminal number, writes the rows that carry totals, and closes all files.
' Only after that does it call ResetSales. GetSales scans every file for a date and sums the lines
' that match one report type and offset triple into a GetSalesResult. ClearSales removes a date's
' files. File names share the prefix year, two-digit month and two-digit day, which both readers
' use as their mask.
Option Strict On
Option Explicit On

Imports System.IO
Imports CustomControl


Public Class cSalesHistory
#Region "Inner Classes"
    ''' <summary>
    ''' Plain data record for a PLU sale; its two computed properties reshape the PLU number and the
    ''' description on every read.
    ''' </summary>
    Private Class cFourthRec
        Enum eSalesType As Short
            eUnknown = 0
            ePluSale = 1
        End Enum

        Private m_lPluNo As Long
        ''' <summary>
        ''' Keeps at most the last 16 digits of the PLU. For example, a 17-digit PLU gives Mid(s,
        ''' 2), which drops only the first digit and leaves 16 characters.
        ''' </summary>
        Public ReadOnly Property FourthPlu() As String
            Get
                Dim szPlu As String

                szPlu = Me.PluNo.ToString
                If szPlu.Length > 16 Then
                    szPlu = Mid(szPlu, szPlu.Length - 15)
                End If

                Return szPlu
            End Get
        End Property
        Public Property PluNo() As Long
            Get
                Return m_lPluNo
            End Get
            Set(ByVal Value As Long)
                m_lPluNo = Value
            End Set
        End Property
        Public m_iSalesGroup As Integer
        Private m_szDescription As String = String.Empty
        Public Property Description() As String
            Get
                Dim i As Integer

                ' Each read turns "&" into " And " first, because "&" (code 38) would otherwise be
                ' deleted by the first range. It then strips the ASCII punctuation ranges 33-47,
                ' 58-64, 91-96 and 123-127, leaving letters, digits and spaces. The result is
                ' written back to the field, so the stored text changes too. For example, "Fish &
                ' Chips!" becomes "Fish  And  Chips".
                If m_szDescription.Length > 0 Then
                    'Replacing & with And
                    m_szDescription = m_szDescription.Replace("&", " And ")

                    '!"#$%&'()*+,-./
                    For i = 33 To 47
                        m_szDescription = m_szDescription.Replace(Chr(i), "")
                    Next i
                    ':;<=>?@
                    For i = 58 To 64
                        m_szDescription = m_szDescription.Replace(Chr(i), "")
                    Next i
                    '[\]^_`
                    For i = 91 To 96
                        m_szDescription = m_szDescription.Replace(Chr(i), "")
                    Next i
                    '{|}~
                    For i = 123 To 127
                        m_szDescription = m_szDescription.Replace(Chr(i), "")
                    Next i
                End If

                Return m_szDescription
            End Get
            Set(ByVal Value As String)
                m_szDescription = Value
            End Set
        End Property
        Public m_dGrossSalesPrice As Double
        Public m_dQty As Double
        Public m_dGrossSales As Double
        Public m_dVat As Double
        Public m_eSalesType As eSalesType
    End Class

    ''' <summary>
    ''' One output file per terminal. A Nothing m_fs means no file is open, and FileOpen reports
    ''' exactly that.
    ''' </summary>
    Private Class cTillRecord
        Public m_fs As StreamWriter = Nothing
        Public m_iTerminalNo As Integer
        Private m_szFileName As String = String.Empty

        Public Sub CloseFile()
            cUtilities.CloseStreamWriter(m_fs)
        End Sub
        Public ReadOnly Property FileOpen() As Boolean
            Get
                If m_fs Is Nothing Then
                    Return False
                Else
                    Return True
                End If
            End Get
        End Property
        Public ReadOnly Property FileName() As String
            Get
                Return m_szFileName
            End Get
        End Property
        ''' <summary>
        ''' Does nothing when a file is already open and returns True, so RecordSales can call it
        ''' for every row. Otherwise it builds the name yyyyMMdd-terminal-n.txt, starting n at 0 and
        ''' raising it until no such file exists, so a second run on the same day never overwrites
        ''' an earlier archive.
        ''' </summary>
        Public Function OpenFile(ByVal szAppPath As String, ByVal dtSaveDate As Date, ByVal eLogid As cLog.eLogType) As Boolean
            Dim ex As Exception
            Dim i As Integer
            Dim iNum As Integer

            If (m_fs Is Nothing) Then
                iNum = 0

                m_szFileName = szAppPath & "SalesHistory\" & dtSaveDate.Year & dtSaveDate.Month.ToString.PadLeft(2, "0"c) & dtSaveDate.Day.ToString.PadLeft(2, "0"c) & "-" & m_iTerminalNo & "-" & iNum & ".txt"
                ' Each collision is logged before the next suffix is tried.
                Do While (cUtilities.FileExists(m_szFileName))
                    If cUtilities.FileExists(m_szFileName) Then
                        iNum = iNum + 1
                        cLog.Log(szAppPath, eLogid, "RecordSales OpenFile File Exists: " & m_szFileName & " Incremeting")
                        m_szFileName = szAppPath & "SalesHistory\" & dtSaveDate.Year & dtSaveDate.Month.ToString.PadLeft(2, "0"c) & dtSaveDate.Day.ToString.PadLeft(2, "0"c) & "-" & m_iTerminalNo & "-" & iNum & ".txt"
                    End If
                Loop

                ' Up to five attempts to create the writer, 100 ms apart; if every attempt throws,
                ' m_fs stays Nothing and the function returns False.
                For i = 1 To 5
                    Try
                        m_fs = New StreamWriter(m_szFileName)
                    Catch ex
                        m_fs = Nothing
                    End Try

                    If Not (m_fs Is Nothing) Then
                        Exit For
                    End If

                    System.Threading.Thread.Sleep(100)
                Next i
            End If

            If Not (m_fs Is Nothing) Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns False when no file is open or the write throws; the exception is swallowed, so
        ''' the caller only sees the flag.
        ''' </summary>
        Public Function WriteLine(ByVal szData As String) As Boolean
            Dim bWritten As Boolean

            bWritten = False
            If Not (m_fs Is Nothing) Then
                Try
                    m_fs.WriteLine(szData)
                    bWritten = True
                Catch ex As Exception
                End Try
            End If

            Return bWritten
        End Function
    End Class

    ''' <summary>
    ''' Totals plus the matching lines for one GetSales query; GetSales itself never sets m_bError
    ''' or m_szError.
    ''' </summary>
    Public Class GetSalesResult
        Public m_bError As Boolean
        Public m_szError As String = ""
        Public m_dTotalQty As Double
        Public m_dTotalStockQty As Double
        Public m_dTotalValue As Double
        Public m_dTotalWeight As Double
        Public m_arrReportLines As New List(Of cReportTotals.cReportTotalsDatabaseRec)

        ''' <summary>
        ''' Emits the four totals in fixed order, each followed by the separator, so the string ends
        ''' with one. For example, with ";" it gives "3;0;12.5;0;". The report lines and error
        ''' fields are not included.
        ''' </summary>
        Public Function TcpSendString(ByVal szSep As String) As String
            Dim szData As String = ""

            szData &= m_dTotalQty & szSep
            szData &= m_dTotalStockQty & szSep
            szData &= m_dTotalValue & szSep
            szData &= m_dTotalWeight & szSep

            Return szData
        End Function
        ''' <summary>
        ''' CChar keeps only the first character of szSep. Each field's position selects its total,
        ''' so the trailing empty element from the final separator falls outside the Select. Fields
        ''' missing from a short string leave those totals unchanged.
        ''' </summary>
        Public Sub DecodeTcpSendString(ByVal szSep As String, ByVal szData As String)
            Dim i As Integer
            Dim arrData() As String = szData.Split(CChar(szSep))

            For i = 0 To arrData.Length - 1
                Select Case i
                    Case 0 : m_dTotalQty = cUtilities.StringToDouble(arrData(i))
                    Case 1 : m_dTotalStockQty = cUtilities.StringToDouble(arrData(i))
                    Case 2 : m_dTotalValue = cUtilities.StringToDouble(arrData(i))
                    Case 3 : m_dTotalWeight = cUtilities.StringToDouble(arrData(i))
                End Select
            Next i
        End Sub
    End Class
#End Region

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Deletes every .txt in SalesHistory whose name starts with the date's yyyyMMdd, across all
    ''' terminals and suffixes, logging each path first.
    ''' </summary>
    Public Shared Sub ClearSales(ByVal dtDate As Date, ByVal szAppPath As String, ByVal eLogID As cLog.eLogType)
        Dim szFilenameMask As String

        szFilenameMask = dtDate.Year & dtDate.Month.ToString.PadLeft(2, "0"c) & _
                         dtDate.Day.ToString.PadLeft(2, "0"c) & "*.txt"

        Dim arrNames As ArrayList = cUtilities.GetFiles(szAppPath & "SalesHistory", szFilenameMask, clsCompareFileInfo.eSortOrder.eOldestFirst)

        If (arrNames.Count > 0) Then
            For Each szFilepath As String In arrNames
                cLog.Log(szAppPath, eLogID, "ClearSales Delete File: " & szFilepath)
                cUtilities.DeleteFile(szFilepath)
            Next
        End If
    End Sub
    ''' <summary>
    ''' Outcome of RecordSales; m_bError reflects only the ResetSales step.
    ''' </summary>
    Public Class cRecordSalesResult
        Public m_bError As Boolean
        Public m_szError As String
    End Class
    ''' <summary>
    ''' Reads the whole ReportTotals table, writes each terminal's nonzero rows to its own file for
    ''' dtDate, closes the files, then resets sales. Open and write failures on the files are only
    ''' logged; they do not set the returned error.
    ''' </summary>
    Public Function RecordSales(ByVal dtDate As Date, ByVal szAppPath As String, _
                                ByVal eLogid As cLog.eLogType, ByVal lLicenceNo As Long, _
                                ByVal szCompanyCode As String, ByVal szLocation As String, _
                                ByVal iTerminalNo As Integer, ByVal szVersionNo As String) As cRecordSalesResult
        Dim dbReportTotals As New cReportTotals
        Dim dbReportTotalsRec As cReportTotals.cReportTotalsDatabaseRec
        Dim dtSaveDate As Date
        Dim dctTerminals As New SortedList
        Dim iKey As Integer
        Dim tillRec As cTillRecord
        Dim bRes As Boolean
        Dim szDesc As String
        Dim result As New cRecordSalesResult

        'Open the sales database
        'Loop through recording details in a file
        'Reset the sales

        dtSaveDate = cUtilities.MakeDate(dtDate.Day, dtDate.Month, dtDate.Year)

        ' Starts as success; only a failed ResetSales changes it.
        result.m_bError = False
        result.m_szError = String.Empty

        'YYYYMMDD-terminalNumber.txt
        cLog.Log(szAppPath, eLogid, "RecordSales Begin " & cUtilities.FormatDateString(dtDate, False, "/"))

        'Delete all files over 100 days old
        cUtilities.DeleteFilesFromFolder(szAppPath & "SalesHistory", "*.txt", 100)
        ' Makes sure the folder exists before any cTillRecord tries to create a file in it.
        cUtilities.CreateFolder(szAppPath & "SalesHistory")

        bRes = False
        szDesc = String.Empty
        ' Up to seven open attempts with 100 ms pauses, each failure logged with the recordset's
        ' last error.
        For i = 1 To 7
            ' The ordering makes each terminal's file list rows in report and offset order.
            bRes = dbReportTotals.Open("SELECT * From ReportTotals ORDER BY ReportOffset, SubReportOffset, SubReportOffset2", True)
            If (bRes = True) Then
                cLog.Log(szAppPath, eLogid, "ReportTotals Open OK")
                Exit For
            Else
                cLog.Log(szAppPath, eLogid, "Failed To Open ReportTotals Try: " & i & " Error: " & dbReportTotals.GetLastError.Description)
                System.Threading.Thread.Sleep(100)
            End If
        Next i

        If (bRes = True) Then
            If Not (dbReportTotals.EOF) Then
                Do While Not (dbReportTotals.EOF)
                    iKey = dbReportTotals.IntValue("TerminalNo")
                    ' Rows with no real terminal number (below 1) are filed under the calling
                    ' terminal.
                    If (iKey < 1) Then
                        iKey = iTerminalNo
                    End If

                    'Get there file information from the array list or create a new one
                    If (dctTerminals.ContainsKey(iKey) = True) Then
                        tillRec = CType(dctTerminals(iKey), cTillRecord)
                    Else
                        tillRec = New cTillRecord
                        tillRec.m_iTerminalNo = iKey
                        dctTerminals.Add(tillRec.m_iTerminalNo, tillRec)
                    End If

                    'Open the file if it has not already been opened
                    If (tillRec.OpenFile(szAppPath, dtSaveDate, eLogid) = True) Then
                        ' Copies the row's type, offsets, terminal and its L4 quantity, value,
                        ' stock quantity and weight into a record that serialises itself to one
                        ' file line.
                        dbReportTotalsRec = New cReportTotals.cReportTotalsDatabaseRec(CType(dbReportTotals.IntValue("ReportType"), cReportTotals.eNumReports), dbReportTotals.LongValue("ReportOffset"), dbReportTotals.LongValue("SubReportOffset"), dbReportTotals.LongValue("SubReportOffset2"), CLng(iKey))
                        dbReportTotalsRec.AddQtyValue(dbReportTotals.DoubleValue("RepQuantityL4"), dbReportTotals.DoubleValue("RepValueL4"), dbReportTotals.DoubleValue("RepStockQuantityL4"), dbReportTotals.DoubleValue("RepWeightL4"))

                        ' Rows whose totals are all empty are skipped, so a terminal may end up
                        ' with an empty file.
                        If (dbReportTotalsRec.AnyTotals() = True) Then
                            If (tillRec.WriteLine(dbReportTotalsRec.RenvaDexFileString) = False) Then
                                'Error
                                cLog.Log(szAppPath, eLogid, "RecordSales Error Failed To Write To File: " & tillRec.FileName)
                            End If
                        End If
                    Else
                        'Error
                        cLog.Log(szAppPath, eLogid, "RecordSales Error Failed To Open File: " & tillRec.FileName)
                    End If

                    dbReportTotals.MoveNext()
                Loop
            Else
                ' An empty table is treated as success: the recordset is closed and FixTable is
                ' run on it.
                bRes = True
                szDesc = "No Sales To Record"
                cLog.Log(szAppPath, eLogid, "No Sales To Record")

                dbReportTotals.Close()
                dbReportTotals.FixTable(szAppPath, eLogid)
            End If
        Else
            ' When the table cannot be opened, the error is logged and sent on, the table is
            ' closed and fixed. Execution still continues to close files and run ResetSales below.
            szDesc = dbReportTotals.GetLastError.Description
            cLog.Log(szAppPath, eLogid, "Failed To Open ReportTotals: " & dbReportTotals.GetLastError.Description)

            cErrorSending.SendError(szCompanyCode, szLocation, iTerminalNo, lLicenceNo, "Record Sales Error #1", "Failed To Open ReportTotals To Record Sales LIC: " & lLicenceNo & " Err: " & szDesc & " Ver:" & szVersionNo, String.Empty, szVersionNo, "", False)

            dbReportTotals.Close()
            dbReportTotals.FixTable(szAppPath, eLogid)
        End If

        ' Closes the recordset on every path before the reset, including paths that already closed
        ' it.
        dbReportTotals.Close()

        'Now close the files
        Dim enTill As IDictionaryEnumerator = dctTerminals.GetEnumerator
        ' Closing every writer here flushes each terminal's file before sales are reset.
        Do While (enTill.MoveNext() = True)
            Dim entry As DictionaryEntry = CType(enTill.Current, DictionaryEntry)
            tillRec = CType(entry.Value, cTillRecord)
            tillRec.CloseFile()
        Loop

        'Reset the sales
        cLog.Log(szAppPath, eLogid, "Reset Sales Begin")
        ' ResetSales returns True on success, so a False result becomes the error flag and is
        ' reported with the recordset's last error text.
        result.m_bError = (dbReportTotals.ResetSales(szAppPath, 4, False, eLogid) = False)
        If (result.m_bError = True) Then
            result.m_szError = "Failed To Reset Sales: " & dbReportTotals.GetLastError.Description
            cErrorSending.SendError(szCompanyCode, szLocation, iTerminalNo, lLicenceNo, "Record Sales Error #2", result.m_szError & " LIC: " & lLicenceNo, String.Empty, szVersionNo, "", False)
        End If
        cLog.Log(szAppPath, eLogid, "Reset Sales End: " & result.m_bError & " Err: " & result.m_szError)
        cLog.Log(szAppPath, eLogid, "RecordSales End " & cUtilities.FormatDateString(dtDate, False, "/"))

        Return result
    End Function

    ''' <summary>
    ''' Sums every line, in every file for dtDate and across all terminals, whose report type and
    ''' three offsets equal the requested ones. Matching lines are kept in m_arrReportLines.
    ''' </summary>
    Public Function GetSales(ByVal szAppPath As String, ByVal dtDate As Date, ByVal eReport As cReportTotals.eNumReports, _
                             ByVal lReportOffset As Long, ByVal lSubReportOffset As Long, _
                             ByVal lSubReportOffset2 As Long) As GetSalesResult
        Dim dbReportTotalsRec As cReportTotals.cReportTotalsDatabaseRec
        Dim szFilenameMask As String

        'Return the total for a selected pl from an archived day

        szFilenameMask = dtDate.Year & dtDate.Month.ToString.PadLeft(2, "0"c) & _
                         dtDate.Day.ToString.PadLeft(2, "0"c)
        ' The mask covers all terminals and all numeric suffixes for the date, newest file first.
        Dim arrNames As ArrayList = cUtilities.GetFiles(szAppPath & "SalesHistory", szFilenameMask & "*.txt", clsCompareFileInfo.eSortOrder.eLatestFirst)

        Dim result As New GetSalesResult
        If (arrNames.Count > 0) Then
            'Open the 1st file and look for the first match we get

            For Each szFilepath As String In arrNames
                ' Files that cannot be opened are skipped without error.
                Dim fs As StreamReader = cUtilities.OpenFileStreamReader(szFilepath)
                If (fs Is Nothing = False) Then
                    Dim szData As String = ""

                    ' szData starts as "" only so the loop is entered; ReadLine returns Nothing at
                    ' end of file, which ends the loop.
                    Do While (szData Is Nothing = False)
                        szData = fs.ReadLine()

                        If (szData Is Nothing = False) Then
                            ' The record is pre-set with the requested keys and terminal -1, then
                            ' filled from the line, so the comparisons below test what the line
                            ' decoded to.
                            dbReportTotalsRec = New cReportTotals.cReportTotalsDatabaseRec(eReport, _
                                                                                           lReportOffset, _
                                                                                           lSubReportOffset, _
                                                                                           lSubReportOffset2, _
                                                                                           -1)

                            dbReportTotalsRec.DecodeRenvaDexFileString(szData)
                            ' A line counts only if both its type and its full offset triple
                            ' match; matches from several files or terminals add together.
                            If (dbReportTotalsRec.ReportType = eReport) Then
                                If (dbReportTotalsRec.OffsetMatch(lReportOffset, _
                                                                  lSubReportOffset, _
                                                                  lSubReportOffset2) = True) Then

                                    'Record this record
                                    result.m_arrReportLines.Add(dbReportTotalsRec)
                                    result.m_dTotalValue += dbReportTotalsRec.Value
                                    result.m_dTotalWeight += dbReportTotalsRec.Weight
                                    result.m_dTotalQty += dbReportTotalsRec.Quantity
                                    result.m_dTotalStockQty += dbReportTotalsRec.StockQuantity
                                End If
                            End If
                        End If
                    Loop
                    cUtilities.CloseStreamReader(fs)
                End If
            Next
        End If

        ' With no files or no matches, every total is 0 and the list is empty.
        Return result
    End Function
End Class
