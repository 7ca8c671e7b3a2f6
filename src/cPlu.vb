' Wraps the "Plus" table as a cRecordset. It builds its field, index and program metadata once
' into shared collections, prints a price report, imports and exports rows in a
' separator-delimited text format, removes duplicate rows, and fills combos, lists and trees.
' Prices come from the companion cPluPrices table, which holds one row per PluNo and PriceLevel. A
' shared dictionary keyed by PluNo serves every instance. FindCache builds it on first use, or
' fills it lazily in on-demand mode, and UpdateCache and RemoveCacheRec keep single entries
' current. Export writes a heading row with command 0 and then rows tagged with the program
' number, which is the layout the import reads back.
Imports System.Data.SqlServerCe
Imports System.IO
Public Class cPlu
    Inherits cRecordset
#Region "Private Data"
    ''' <summary>
    ''' These three shared collections start as Nothing and are filled only by the first constructor
    ''' that finds them empty, so every later instance reuses the same metadata.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Program filter/descriptions info
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' A shared PluNo-to-record map used by all instances. Nothing means not built, which makes
    ''' FindCache or GetCache rebuild it. An empty dictionary in on-demand mode means entries are
    ''' added only as lookups miss.
    ''' </summary>
    Private Shared m_Cache As Dictionary(Of Long, cPluRec) = Nothing
#End Region
#Region "Inherited Properties"
    ''' <summary>
    ''' Exposes the shared index collection built in New to the base class's overridable members.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Each entry pairs a caption with a Plus column name and a filter kind. The column names must
    ''' match those registered with AddField in New, because InitProgramView passes the chosen one
    ''' to MakeFilter. A new Collection is returned on every call.
    ''' </summary>
    Public Overrides Function FilterFields() As Collection
        Return New Collection From {{New cFilterField("Sales Group", "SalesGroupNo", cFilterField.eFilterType.eSalesGroupNo)},
                                    {New cFilterField("Printer Group", "PrintGroupNo", cFilterField.eFilterType.ePrinterGroup)},
                                    {New cFilterField("Plu Disabled", "PluDisabled", cFilterField.eFilterType.eBool)},
                                    {New cFilterField("Keyboard Group", "KeybGroup", cFilterField.eFilterType.eKeyboardGroup)},
                                    {New cFilterField("Prompt Group", "PromptGroup", cFilterField.eFilterType.ePromptGroup)},
                                    {New cFilterField("Age Limit", "AgeLimit", cFilterField.eFilterType.eNumeric)},
                                    {New cFilterField("Tax Code", "TaxCode", cFilterField.eFilterType.eTaxCode)}}
    End Function
    ''' <summary>
    ''' Prints a title, a No./Description/Price 1 header, and one line per PLU in PluNo order with
    ''' its level-1 price. Each PLU line is followed by one line for every higher price level whose
    ''' first price is non-zero. It returns True whether or not a report view was given.
    ''' </summary>
    Public Overrides Function PrintProgram(ByVal objReportView As CustomControl.ReportView, ByVal objProg As cProgInfo, ByVal objThisEcr As cECRRec) As Boolean
        'See Generic function in cRecordset
        If objReportView IsNot Nothing Then
            Dim sValue() As String
            Dim objRec As New cPluRec
            Dim objPrices As New cPluPrices
            Dim objPricesRec As New cPluPricesRec
            Dim objPriceLevels As New cPricelevels
            Dim objPriceLevelRec As cPriceLevelsRec

            ' Underline flags for the three header columns. The aligns array is used only for the
            ' extra price-level lines, where both the description and the price are pushed to the
            ' far side.
            Dim bUnderLine(2) As Boolean
            Dim aligns(2) As System.Drawing.StringAlignment
            bUnderLine(0) = True
            bUnderLine(1) = True
            bUnderLine(2) = True

            aligns(0) = StringAlignment.Near
            aligns(1) = StringAlignment.Far
            aligns(2) = StringAlignment.Far

            objPrices.OrderBy = " PriceLevel"
            ReDim sValue(0)

            ' The title section uses a single column, so the heading text is not split across the
            ' later three-column layout.
            objReportView.ClearCols()
            objReportView.ColInfo(1) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, objReportView.Font.Size, cGlobalOptions.GetOption.m_ReportFontName)

            sValue(0) = Me.TableName & " Program"
            objReportView.AddLine(sValue, String.Empty, 12, FontStyle.Bold, Color.Black, CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
            objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Color.Black, CustomControl.ReportViewLine.enumPrinterLineTypes.eNoUnderLine Or CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)

            ' The columns are rebuilt for the body: number and description on the near side, and
            ' price on the far side so the decimal figures line up.
            objReportView.ClearCols()
            objReportView.ColInfo(1) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, objReportView.Font.Size, cGlobalOptions.GetOption.m_ReportFontName)
            objReportView.ColInfo(2) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Near, objReportView.Font.Size, cGlobalOptions.GetOption.m_ReportFontName)
            objReportView.ColInfo(3) = New CustomControl.ReportViewCol(-1, 0, StringAlignment.Far, objReportView.Font.Size, cGlobalOptions.GetOption.m_ReportFontName)

            ReDim sValue(2)
            sValue(0) = "No."
            sValue(1) = "Description"
            sValue(2) = "Price 1"
            objReportView.AddLine(sValue, String.Empty, -1, FontStyle.Bold, Color.Black, CustomControl.ReportViewLine.enumPrinterLineTypes.eNoUnderLine Or CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
            objReportView.AddUnderLine(bUnderLine, String.Empty, 0, FontStyle.Bold, True)

            ' The whole table is read in PluNo order. For each row a second recordset, objPrices,
            ' is opened and closed twice, once for level 1 and once for the higher levels.
            If Me.Open("Select * From " & Me.TableName & " Order By PluNo", True) = True Then
                Do While Me.EOF = False
                    objRec.InitFromDatabase(Me)

                    ReDim sValue(2)
                    sValue(0) = objRec.m_lPluNo
                    sValue(1) = objRec.Description
                    ' Default shown when the PLU has no level-1 price row, so every PLU still
                    ' prints a line.
                    sValue(2) = "0.00"

                    If objPrices.Open("Select * From " & objPrices.TableName & " Where PluNo=" & CStr(objRec.m_lPluNo) & " AND PriceLevel=1", True) = True Then
                        If objPrices.EOF = False Then
                            objPricesRec.InitFromDatabase(objPrices)
                            sValue(2) = Format(objPricesRec.Price(1), "#0.00")
                        End If
                    End If
                    ' Closing here is required before objPrices is reopened for the higher levels
                    ' just below.
                    objPrices.Close()
                    objReportView.AddLine(sValue, String.Empty, -1, FontStyle.Regular, Color.Black, CustomControl.ReportViewLine.enumPrinterLineTypes.eNoUnderLine Or CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
                    If objPrices.Open("Select * From " & objPrices.TableName & " Where PluNo=" & CStr(objRec.m_lPluNo) & " AND PriceLevel>1 ORDER BY PriceLevel", True) = True Then
                        Do While objPrices.EOF = False
                            objPricesRec.InitFromDatabase(objPrices)
                            ' Levels whose first price is zero are skipped. Example: PLU 12 with
                            ' level 1 at 2.50, level 2 at 0 and level 3 at 3.00 prints "12
                            ' …description… 2.50" and then one extra line for level 3 at 3.00
                            ' only.
                            If objPricesRec.Price(1) <> 0 Then
                                ' The number column is blanked so the level line sits visually
                                ' under its PLU, and sValue is reused from the PLU line.
                                sValue(0) = String.Empty
                                ' The level is labelled with its cPricelevels description when the
                                ' cache has one, otherwise with "Level: n".
                                objPriceLevelRec = objPriceLevels.FindCache(objPricesRec.m_iPriceLevel)
                                If objPriceLevelRec IsNot Nothing Then
                                    sValue(1) = objPriceLevelRec.Description
                                Else
                                    sValue(1) = "Level: " & CStr(objPricesRec.m_iPriceLevel)
                                End If

                                sValue(2) = Format(objPricesRec.Price(1), "#0.00")
                                objReportView.AddLine(sValue, aligns, String.Empty, -1, FontStyle.Regular, Color.Black, CustomControl.ReportViewLine.enumPrinterLineTypes.eNoUnderLine Or CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
                            End If
                            objPrices.MoveNext()
                        Loop
                    End If
                    objPrices.Close()

                    Me.MoveNext()
                Loop

                objReportView.AddLine(Nothing, String.Empty, 8, FontStyle.Regular, Color.Black, CustomControl.ReportViewLine.enumPrinterLineTypes.eNoUnderLine Or CustomControl.ReportViewLine.enumPrinterLineTypes.eNormal, False)
                ' Column widths are calculated once after every line has been added, so they fit
                ' the widest entry.
                objReportView.autoCalcWidths()
            End If
            ' Reached whether or not Open succeeded, so the recordset is always closed once a
            ' report view was supplied.
            Me.Close()
        End If
        Return True
    End Function
    ''' <summary>
    ''' Reads the file one byte at a time and treats each line feed as the end of a line. Only lines
    ''' whose column count matches the latest heading row are applied, and only to PLUs that already
    ''' exist. No new Plus rows are created.
    ''' </summary>
    Public Overrides Sub ImportRemoteCommsSetProgram(ByVal szFileName As String, ByVal objProg As cProgInfo, ByVal szParams As String)
        ' The first comma-separated parameter is the price level that price columns are written
        ' to. Val gives 0 for text, and anything below 1 becomes 1. Example: "3,x" gives 3, while
        ' an empty string gives 0 and then 1.
        If szParams Is Nothing Then szParams = String.Empty
        Dim sSplit() As String = szParams.Split(",")
        Dim param1 As Integer = 0
        If sSplit IsNot Nothing Then
            If sSplit.Length > 0 Then
                Try
                    param1 = Val(sSplit(0))
                Catch ex As Exception
                    param1 = 0
                End Try
            End If
        End If
        If param1 < 1 Then
            param1 = 1
        End If

        ' If the helper returns Nothing, nothing is imported.
        Dim fs As FileStream = cUtilities.OpenFileStream(szFileName)
        If fs IsNot Nothing Then
            Dim bbuffer As Byte
            Dim buffer As String = String.Empty
            Dim sFields() As String = Nothing


            Dim objEnum As cProgramItems.enumProgramOptions
            Dim lPluNo As Long

            Dim objPluPrices As New cPluPrices
            Dim iPriceLevel As Integer = 0
            Dim lPos As Long = 0

            objPluPrices.IgnoreUpdateCache = True
            Me.IgnoreUpdateCache = True
            ' A line is processed only when its line feed is read, so the final line of the file
            ' must end with a line feed to be applied. Every other byte is appended to the buffer
            ' as one character.
            Do While lPos < fs.Length
                bbuffer = fs.ReadByte
                lPos += 1
                If bbuffer = 10 Then
                    '( crlf)
                    buffer = buffer.Replace(vbLf, "")
                    ' Stray carriage returns are removed so CR LF files split the same way as
                    ' LF-only files.
                    buffer = buffer.Replace(vbCr, "")

                    Dim sBuf() As String = buffer.Split(cUtilities.COMMS_SEP)
                    Try
                        ' The first field is the command. Text that cannot convert to the enum
                        ' falls back to eNone.
                        objEnum = sBuf(0)
                    Catch ex As Exception
                        objEnum = cProgramItems.enumProgramOptions.eNone
                    End Try
                    ' A zero command marks a heading row. It replaces any earlier heading, so
                    ' later data rows are matched against the most recent one.
                    If objEnum = 0 Then
                        'Heading row for program 
                        sFields = sBuf
                    ElseIf objEnum = objProg.ProgramNo AndAlso sFields IsNot Nothing AndAlso sFields.Length = sBuf.Length Then
                        lPluNo = 0
                        ' The first pass only locates the PluNo value, matching the header
                        ' case-insensitively and stopping at the first match.
                        For i As Integer = 0 To sFields.Length - 1
                            Dim sHeader As String = sFields(i)
                            Dim sValue As String = sBuf(i)

                            If sHeader.ToLower = "pluno" Then
                                Try
                                    lPluNo = Val(sValue)
                                Catch ex As Exception
                                    lPluNo = 0
                                End Try
                                Exit For
                            End If
                        Next
                        ' Rows whose PluNo is missing, non-numeric or not positive are skipped.
                        If lPluNo > 0 Then
                            ' Only an existing PLU is edited. If the query returns no row, the
                            ' line has no effect.
                            If Me.Open("Select * From " & Me.TableName & " Where PluNo=" & CStr(lPluNo), False) = True Then
                                If Me.EOF = False Then
                                    Me.Edit()
                                    For i As Integer = 0 To sFields.Length - 1
                                        Dim sHeader As String = sFields(i)
                                        Dim sValue As String = sBuf(i)
                                        iPriceLevel = 0

                                        ' A header that starts with "price" (any case) and is
                                        ' longer than five characters takes its sixth character as
                                        ' a digit. Example: "Price3" gives 3. If that character is
                                        ' not a digit, CInt fails, the level stays 0 and the
                                        ' column is handled as a plain field.
                                        If sHeader.Length > 5 AndAlso sHeader.ToLower.Substring(0, 5) = "price" Then
                                            Try
                                                iPriceLevel = CInt(sHeader.Substring(5, 1))
                                            Catch ex As Exception
                                                iPriceLevel = 0

                                            End Try
                                        End If
                                        ' For a header such as "Price3", the value is written to
                                        ' column "Mod03" of the single cPluPrices row for this
                                        ' PluNo at level param1. Each price column opens, edits or
                                        ' adds, updates and closes that row separately.
                                        If iPriceLevel > 0 Then
                                            'Set a PLU price. Hack but it speeds up the transfer of mutilple millions of prices for each plu instead of a record per plu price
                                            If objPluPrices.Open("Select * From " & objPluPrices.TableName & " Where PluNo=" & Me.Fields("PluNo") & " And PriceLevel=" & param1, False) = True Then
                                                If objPluPrices.EOF = False Then
                                                    'Modify only field
                                                    objPluPrices.Edit()
                                                Else
                                                    'AddNEW
                                                    objPluPrices.AddNew()

                                                    ' A newly added price row needs both key columns set
                                                    ' before the value is stored.
                                                    objPluPrices.Fields("PluNo") = Me.Fields("PluNo")
                                                    objPluPrices.Fields("PriceLevel") = param1
                                                End If
                                                objPluPrices.Fields("Mod0" & CStr(iPriceLevel)) = sValue
                                                objPluPrices.Update()
                                            End If
                                            objPluPrices.Close()
                                        Else
                                            'PlUField
                                            If Me.HasField(sHeader) = True Then
                                                Me.Fields(sHeader) = sValue
                                            End If
                                        End If
                                    Next
                                    ' One Update per PLU line, after all of its plain columns have
                                    ' been assigned.
                                    Me.Update()

                                End If
                            End If
                            ' Closed for every line so the next line's Open starts on a fresh
                            ' query.
                            Me.Close()
                        End If
                    End If
                    ' The buffer is reset after every line, whether or not the line was applied.
                    buffer = String.Empty
                Else
                    buffer &= Chr(bbuffer)
                End If
            Loop
            cUtilities.CloseFileStream(fs)
        End If
    End Sub
    ''' <summary>
    ''' Writes the format that ImportRemoteCommsSetProgram reads. First comes a heading line
    ''' starting with command 0, then one line per Plus row starting with objProg.ProgramNo. Each
    ''' data line holds PluNo, Description and nine prices taken from one cPluPrices level.
    ''' </summary>
    Public Overrides Sub CreateRemoteCommsGetProgram(ByVal objFs As StreamWriter, ByVal objProg As cProgInfo, ByVal szParams As String, ByVal objThisEcr As cECRRec, ByVal szSep As String)
        If szParams Is Nothing Then szParams = String.Empty
        Dim chSEP As String = cUtilities.COMMS_SEP
        ' A non-empty caller separator overrides the default comms separator.
        If szSep.Length > 0 Then
            chSEP = szSep
        End If
        Dim sSplit() As String = szParams.Split(",")
        Dim param1 As Integer = 0
        If sSplit IsNot Nothing Then
            If sSplit.Length > 0 Then
                Try
                    param1 = Val(sSplit(0))
                Catch ex As Exception
                    param1 = 0
                End Try
            End If
        End If
        ' When no usable level is passed, the terminal's default price level is tried, then 1.
        ' Example: params "" with DefaultPriceLevel 2 gives level 2, and with DefaultPriceLevel 0
        ' gives 1.
        If param1 < 1 Then
            Dim objTerminal As New cTerminalConfig

            If objThisEcr IsNot Nothing Then param1 = objThisEcr.DefaultPriceLevel
            objTerminal.Close()
        End If
        If param1 < 1 Then param1 = 1


        Dim objPluPrices As New cPluPrices
        Dim objPluPriceLevelRec As cPluPricesRec
        Dim buffer As String = String.Empty
        If True Then
            buffer = String.Empty
            'Should always be zero. Zero is command for a program transfer (as no other transfer possible)
            buffer = buffer & CStr(0) & chSEP
            buffer = buffer & "PluNo" & chSEP
            buffer = buffer & "Description" & chSEP

            ' No separator follows the ninth price, so the heading has 12 fields: command, PluNo,
            ' Description and Price1 to Price9. Data rows have the same count, which the import
            ' requires.
            For i As Integer = 1 To 9
                buffer = buffer & "Price" & i
                If i <> 9 Then buffer = buffer & chSEP
            Next

            ' A failed heading write is swallowed. A failed row write closes the table and is
            ' passed on to the caller.
            Try
                objFs.WriteLine(buffer)
            Catch ex As Exception
            End Try
            ' Every Plus row is exported in PluNo order, with no filter on the PluNo value.
            If Me.Open("Select * From " & Me.TableName & " Order By PluNo", True) = True Then
                Do While Me.EOF = False
                    buffer = String.Empty
                    buffer = buffer & CStr(objProg.ProgramNo) & chSEP
                    buffer = buffer & Me.Fields("PluNo") & chSEP
                    buffer = buffer & Me.StringValue("Description") & chSEP

                    objPluPriceLevelRec = Nothing
                    ' Only the price row for level param1 is read, and all nine of its prices go
                    ' into this one line.
                    If objPluPrices.Open("Select * From " & objPluPrices.TableName & " Where PluNo=" & Me.Fields("PluNo") & " And PriceLevel=" & param1, True) = True Then
                        If objPluPrices.EOF = False Then
                            'found A price level. If No price level then send Back NULLS as if it makes no difference what price at this level it should be zero on the till
                            objPluPriceLevelRec = New cPluPricesRec
                            objPluPriceLevelRec.InitFromDatabase(objPluPrices)
                        End If
                    End If
                    objPluPrices.Close()

                    ' With no price row at this level, an empty record keyed to this PLU and level
                    ' is used, so the line still carries nine formatted price fields.
                    If objPluPriceLevelRec Is Nothing Then
                        objPluPriceLevelRec = New cPluPricesRec
                        objPluPriceLevelRec.m_lPluNo = Me.LongValue("PluNo")
                        objPluPriceLevelRec.m_iPriceLevel = param1
                    End If

                    For i As Integer = 1 To 9
                        buffer = buffer & Format(objPluPriceLevelRec.Price(i), "#0.00")
                        If i <> 9 Then buffer = buffer & chSEP
                    Next

                    Try
                        objFs.WriteLine(buffer)
                    Catch ex As Exception
                        Me.Close()
                        Throw
                    End Try
                    Me.MoveNext()
                Loop
            End If
            ' Also reached when Open failed, so the table is always closed.
            Me.Close()
        End If

    End Sub

    ''' <summary>
    ''' Scans the table in ID order and keeps the first row (lowest ID) for each positive PluNo. It
    ''' marks every row with PluNo below 1, and every later row repeating a kept PluNo, for deletion
    ''' by ID. Example: ID 1 with PLU 5, ID 2 with PLU 0, ID 3 with PLU 5 and ID 4 with PLU 7
    ''' deletes IDs 2 and 3.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim nullIDS As New ArrayList
        Dim lPluNo As Long
        ' Despite its name, this list holds PluNo values already seen, not row IDs.
        Dim filterIDS As New ArrayList
        Dim lID As Long

        If MyBase.Open("Select * from " & Me.TableName & " order by ID", True) Then
            While MyBase.EOF = False

                lPluNo = MyBase.LongValue("PluNo")
                lID = MyBase.LongValue("ID")


                If lPluNo < 1 Then
                    'Delete null
                    nullIDS.Add(lID)
                ElseIf filterIDS.Contains(lPluNo) = False Then
                    filterIDS.Add(lPluNo)
                Else
                    'already in list, delete
                    nullIDS.Add(lID)
                End If

                MyBase.MoveNext()
            End While
        End If
        ' Deletion happens only after the scanning recordset is closed, so rows are never removed
        ' while the scan is still reading them.
        MyBase.Close()
        filterIDS.Clear()
        If nullIDS.Count > 0 Then
            For Each lID In nullIDS
                Me.DeleteALL("ID=" & lID)
            Next
            nullIDS.Clear()
        End If
    End Sub

#End Region
#Region "Public interface"
    ''' <summary>
    ''' Sets the table names on every instance. The shared metadata is built only when still
    ''' Nothing, so the first instance pays for it and later ones reuse it.
    ''' </summary>
    Sub New()

        MyBase.TableName = "Plus"
        MyBase.RenvaDexTableName = "PLU"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            AddProg(cProgramItems.enumProgramOptions.ePlus, "Plus", "frmPlus", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' The column names registered here must match the names used in FilterFields, the
            ' import header matching and the SQL throughout this class.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "PLU")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("SalesGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SalesGroup")
            AddField("PrintGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PrintGroupNo")
            AddField("TriggerList01", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList01")
            AddField("TriggerList02", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList02")
            AddField("TriggerList03", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList03")
            AddField("TriggerList04", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList04")
            AddField("TriggerList05", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList05")
            AddField("TriggerList06", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList06")
            AddField("TriggerList07", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList07")
            AddField("TriggerList08", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList08")
            AddField("TriggerList09", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList09")
            AddField("TriggerList10", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TriggerList10")
            AddField("KPFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KPFlag")
            AddField("Flag1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flag1")
            AddField("PrinterFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PrinterFlags")
            AddField("PluDisabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "PluDisabled")
            AddField("AgeLimit", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "AgeLimit")
            AddField("MaxQtyPerSale", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "MaxQtyPerSale")
            AddField("KVFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KVFlag")
            AddField("KeybGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeybGroup")
            AddField("RoomChargeCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomChargeCode")
            AddField("PromptGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PromptGroup")
            AddField("SetMenuPlu", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "SetMenuPlu")
            AddField("SetMenuListsAllowed", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SetMenuListsAllowed")
            AddField("SetMenuPriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SetMenuPriceLevel")
            AddField("TicketsToPrint", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TicketsToPrint")
            AddField("CreditPluType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CreditPluType")
            AddField("UsePrinterControlFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "UsePrinterControlFlags")
            AddField("AltKPDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "AltKPDescription")
            AddField("MinMultiPly", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "MinMultiPly")
            AddField("MaxMultiPly", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "MaxMultiPly")
            AddField("NonLoopCondimentAfterXItems", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("PriorityPrinter", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("Flag2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Flag2")
            AddField("ReportQtyFactor", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ReportQtyFactor")
            AddField("MinOpenValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "MinOpenValue")
            AddField("MaxOpenValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "MaxOpenValue")
            AddField("BonusPoints", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "BonusPoints")
            AddField("TaxCode", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TaxNo")
            AddField("ChargeTime", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ChargeTime")
            AddField("PlayLinkGroup", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "PlayLinkGroup")
            AddField("CookingTimeMins", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "CookingTimeMins")
            AddField("AltReceiptDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "AltReceiptDescription")
            AddField("PluOptionsList", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PluOptionsList")
            AddField("QSRItemType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "QSRItemType")
            AddField("KVPriorityPrinter", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("SecondaryReceiptDesc", cFieldInfo.enumdbFieldType.nVarCharField, 0, 80, False, "SecondaryReceiptDesc")
            AddField("CoversFactor", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "CoversFactor")
            AddField("EmployeePoints", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "EmployeePoints")
            AddField("Modifier1Prefix", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "Modifier1Prefix")
            AddField("Modifier1Suffix", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "Modifier1Suffix")
            AddField("IsMealDeal", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsMealDeal")
            AddField("ShelfLife", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "ShelfLife")
            AddField("DRSValue", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "DRSValue")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 covers PluNo, the column every query and cache lookup in this class filters
            ' or orders on.
            Dim sFields() As String = {"PluNo"}
            AddIndex(1, sFields, False)
        End If

    End Sub

    ''' <summary>
    ''' Fills a one-column combo in which each caption carries a cTransItem.eCreditType value in
    ''' ItemData. The items are added in the order they appear here.
    ''' </summary>
    Public Sub InitCreditPluType(ByRef objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)

        Dim objItem As CustomControl.ComboBoxExItem
        'Combo text is also updated in UpdateCreditPluCombo() in Item Functions cItemFunctions.vb
        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "None"
        objItem.ItemData = cTransItem.eCreditType.eNONE
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "PelviVio Loyalty Topup"
        objItem.ItemData = cTransItem.eCreditType.ePelviVioLoyaltyTopUp
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "PelviVio GiftCard Topup"
        objItem.ItemData = cTransItem.eCreditType.ePelviVioGiftCard
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Deposit Received"
        objItem.ItemData = cTransItem.eCreditType.eDepositRecieved
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Ledger Settlement"
        objItem.ItemData = cTransItem.eCreditType.eLedgerSettleMent
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "New PelviVio Loyalty Card"
        objItem.ItemData = cTransItem.eCreditType.eNewPelviVioLoyaltyCard
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "PlayLink Deposit Received"
        objItem.ItemData = cTransItem.eCreditType.ePlayLinkDepositRecieved
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "New Givex Card"
        objItem.ItemData = cTransItem.eCreditType.eNewGivexCard
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Credit Givex Card"
        objItem.ItemData = cTransItem.eCreditType.eCreditGivexCard
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "CashLess"
        objItem.ItemData = cTransItem.eCreditType.ePosLinkCashless
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Toggle Gift Card"
        objItem.ItemData = cTransItem.eCreditType.eToggleGiftCard
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Didix Gift Card"
        objItem.ItemData = cTransItem.eCreditType.eDidixGiftCard
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Renew Loyalty Card"
        objItem.ItemData = cTransItem.eCreditType.eRenewLoyaltyCard
        objCombo.Items.Add(objItem)

    End Sub

    ''' <summary>
    ''' Adds an optional first item with number 0 and ItemData 0 when szNoneText is not empty, then
    ''' every Plus row in PluNo order. Column widths come from sample strings: six digits, and 40
    ''' characters to match the Description field size of 40.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx, ByVal szNoneText As String)
        'Inits combobox with Plu No./Description columns
        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddColFromChars(1, "999999")
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")
        If szNoneText.Length > 0 Then
            objItem = New CustomControl.ComboBoxExItem
            objItem(1) = 0
            objItem(2) = szNoneText
            objItem.ItemData = 0
            objCombo.Items.Add(objItem)
        End If

        If Me.Open("SELECT PluNo,Description FROM " & Me.TableName & " ORDER BY PluNo", True) = True Then
            Do While Me.EOF = False
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = Me.Fields("PluNo")
                objItem(2) = Me.StringValue("Description")
                objItem.ItemData = Me.Fields("PluNo")
                objCombo.Items.Add(objItem)
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Sizes the number column from the largest PluNo, with at least five digits, plus a trailing
    ''' dot. Example: a maximum of 42 gives "99999.", and a maximum of 1234567 gives "9999999.".
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        'Inits combobox with Plu No./Description columns

        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        Dim lPluNo As Long = Me.MaxNo("PluNo", "")
        Dim sNo As String = lPluNo.ToString
        Dim sFormat As String = "9"
        Dim lenStr As Integer = sNo.Length
        If lenStr < 5 Then lenStr = 5
        ' A one-character "9" padded on the left with "9"s up to lenStr.
        sFormat = sFormat.PadLeft(lenStr, "9")
        sFormat = sFormat & "."
        objCombo.AddColFromChars(1, sFormat)
        objCombo.AddColFromChars(2, "XXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXXX")
        If Me.Open("SELECT PluNo,Description FROM " & Me.TableName & " ORDER BY PluNo", True) = True Then
            Do While Me.EOF = False
                objItem = New CustomControl.ComboBoxExItem
                objItem(1) = Me.LongValue("PluNo")
                objItem(2) = Me.StringValue("Description")
                objItem.ItemData = Me.LongValue("PluNo")
                objCombo.Items.Add(objItem)
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub
    ''' <summary>
    ''' Fills a one-column combo mapping four captions to cPluRec.eUsePrinterControlFlags values in
    ''' ItemData.
    ''' </summary>
    Public Sub initUseFlagsFromCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        Dim objItem As CustomControl.ComboBoxExItem
        objCombo.Items.Clear()
        objCombo.AddCol(1, 600)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "This PLU"
        objItem.ItemData = cPluRec.eUsePrinterControlFlags.eUSEPLU
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Sales Group Link"
        objItem.ItemData = cPluRec.eUsePrinterControlFlags.eUSESALESGROUP
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Major Group Link"
        objItem.ItemData = cPluRec.eUsePrinterControlFlags.eUSEMAJORGROUP
        objCombo.Items.Add(objItem)

        objItem = New CustomControl.ComboBoxExItem
        objItem(1) = "Primary Group Link"
        objItem.ItemData = cPluRec.eUsePrinterControlFlags.eUSEPRIMARYGROUP
        objCombo.Items.Add(objItem)
    End Sub

    ''' <summary>
    ''' Labels the flag positions for the Flag1, Flag2 and PrinterFlags columns. Any other field
    ''' name leaves the control with no descriptions, because they are cleared first.
    ''' </summary>
    Public Sub InitFlagDescriptions(ByVal szField As String, ByVal objControl As CustomControl.FlagsControl)
        objControl.ClearFlagDescriptions()

        Select Case szField
            Case "Flag1"
                objControl.FlagText(1) = "Allow Zero Price Sale"
                objControl.FlagText(2) = "Allow Price Override"
                objControl.FlagText(3) = "Prompt For KP Message"
                objControl.FlagText(4) = "Use Last Plu Print Group And KP"
                objControl.FlagText(5) = "Is Weight Plu"
                objControl.FlagText(6) = "Allow PLU Edit From Function"
                objControl.FlagText(7) = "Plu Does Not Affect Qty"
                objControl.FlagText(8) = "Dont Send To Rear Disp If Zero Value"
                objControl.FlagText(9) = "Compulsory Covers"
                objControl.FlagText(10) = "Plu Is Negative Value"
                objControl.FlagText(11) = "Stock Countdown - Use Mod Qty"
                objControl.FlagText(12) = "Add To KV Stats"
                objControl.FlagText(13) = "Auto Show Plu Notes" '   repurposed as of 5.2.0 to Auto show plu notes instead of adding element
                objControl.FlagText(14) = "Item Inserted Under Selected On Journal" '//This is important
                objControl.FlagText(15) = "No Loyalty Points On Item" '//Overidable by Loyalty Card flag
                objControl.FlagText(16) = "No Modifiers Allowed"
            Case "Flag2"
                objControl.FlagText(1) = "If Condiment Use Main Plu Qty"
                objControl.FlagText(2) = "Dont Show In PLU Search"
                objControl.FlagText(3) = "Chain Sell Lookup Lists"
                objControl.FlagText(4) = "Treat As Condiment"
                objControl.FlagText(5) = "Compulsory Bills"
                objControl.FlagText(6) = "Compulsory Tables"
                objControl.FlagText(7) = "Plu Price Is Max Condiment Price"
                objControl.FlagText(8) = "Is Message PLU"
                objControl.FlagText(9) = "Hide On OrderGenie"
            Case "PrinterFlags"
                objControl.FlagText(1) = "Dont Print On Receipt/Bills If Zero Value"
                objControl.FlagText(2) = "Print In Red On KP"
                objControl.FlagText(3) = "Print In Dbl Height On KP"
                objControl.FlagText(4) = "Print In Dbl Width On KP"
                objControl.FlagText(5) = "Print In Red On KP - If Condiment" 	'and remainder are ignored if using condiment own kp settings
                objControl.FlagText(6) = "Print In Dbl Height On KP - If Condiment"
                objControl.FlagText(7) = "Print In Dbl Width On KP - If Condiment"
                objControl.FlagText(8) = "If Condiment Use Own KP Settings"
                objControl.FlagText(9) = "Print In Bold On KP"
                objControl.FlagText(10) = "Print In Bold On KP - If Condiment" 'ie single bold line on top of another line, useful with dbl height double width settings
                objControl.FlagText(11) = "Compulsory Receipt"
                objControl.FlagText(12) = "Print Extra Receipt With Signature"
                objControl.FlagText(13) = "Print Receipt Description Under Description" 'if setup then print receipt description on line under real description
                objControl.FlagText(14) = "Consolidate Condiment Items On Receipt"
        End Select
    End Sub

    ''' <summary>
    ''' Returns "No Plu" for numbers below 1, the cached description when FindCache finds the PLU,
    ''' and otherwise "Plu n". Example: an unknown 15 gives "Plu 15". Going through FindCache may
    ''' build the whole cache on first use.
    ''' </summary>
    Function GetDescription(ByVal lOffset As Long) As String
        If lOffset < 1 Then
            GetDescription = "No Plu"
        Else
            Dim objRec As cPluRec
            objRec = Me.FindCache(lOffset)
            If objRec IsNot Nothing Then
                GetDescription = objRec.Description
            Else
                GetDescription = "Plu " & lOffset
            End If
        End If
    End Function

    ''' <summary>
    ''' Builds the cache if needed and returns a new array copied from the dictionary's values, in
    ''' dictionary enumeration order rather than guaranteed PluNo order. An empty cache gives a
    ''' zero-length array. The result is Nothing when the cache is still Nothing, which happens
    ''' after a failed load that called ClearCache.
    ''' </summary>
    Public ReadOnly Property GetCache() As cPluRec()
        Get
            If m_Cache Is Nothing Then
                Me.Cache()
            End If
            Dim baseRec() As cPluRec = Nothing
            If m_Cache IsNot Nothing Then
                Dim values As Dictionary(Of Long, cPluRec).ValueCollection = m_Cache.Values
                ReDim baseRec(m_Cache.Count - 1)
                Try
                    values.CopyTo(baseRec, 0)
                Catch ex As Exception

                End Try
            End If

            GetCache = baseRec
        End Get

    End Property
    ''' <summary>
    ''' The key is the PluNo text produced by CacheKey. An empty or Nothing key is ignored, while
    ''' non-numeric text makes CLng throw.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        Dim lPluNo As Long
        If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
            lPluNo = CLng(szKey)
            If m_Cache IsNot Nothing Then
                If m_Cache.ContainsKey(lPluNo) Then
                    m_Cache.Remove(lPluNo)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' The current row's PluNo, which RemoveCacheRec parses back into the dictionary key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("PluNo")
        End Get
    End Property
    ''' <summary>
    ''' Copies the current row into the cache and ignores PluNo below 1. An existing entry is
    ''' refreshed in place, so any reference already handed out by FindCache sees the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cPluRec = Nothing
        Dim lPluNo As Long
        lPluNo = Me.LongValue("PluNo")
        If lPluNo >= 1 Then
            If m_Cache Is Nothing Then m_Cache = New Dictionary(Of Long, cPluRec)
            If m_Cache IsNot Nothing Then
                If m_Cache.ContainsKey(lPluNo) Then
                    'update record
                    objRec = m_Cache(lPluNo)
                Else
                    'new record
                    objRec = New cPluRec
                    m_Cache.Add(lPluNo, objRec)
                End If
                If objRec IsNot Nothing Then
                    objRec.InitFromDatabase(Me)
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' Resets the dictionary to empty. In on-demand mode it stays empty for FindCache to fill.
    ''' Otherwise every row with a positive key is loaded, through the result-set reader when the
    ''' database is SQL Server Compact and through UpdateCache per row for other databases.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cPluRec)
        Else
            m_Cache.Clear()
        End If
        If OnDemandCache = False Then
            If cRecordset.DatabaseType = eDatabase.eSqlCompact Then
                Dim dtStart As Date = Date.Now
                If MyBase.OpenResultSet(String.Empty, "Pluno") = True Then
                    Do While MyBase.OpenResultSetRead
                        ' The key is read from result column 1 as a decimal and converted to Long.
                        ' InitFromSqlCeResultSet then fills the record from the same open result
                        ' set.
                        Dim lSortCode As Long = Convert.ToInt64(MyBase.OpenResultSetItemDecimal(1))
                        Dim objPlu As cPluRec
                        If lSortCode > 0 Then
                            If m_Cache.ContainsKey(lSortCode) Then
                                objPlu = m_Cache(lSortCode)
                            Else
                                objPlu = New cPluRec
                                m_Cache.Add(lSortCode, objPlu)
                            End If
                            objPlu.InitFromSqlCeResultSet(lSortCode, Me)
                        End If
                    Loop
                End If
                Me.Close()
                Dim dtEnd As Date = Date.Now

                Dim ddiff As TimeSpan = dtEnd - dtStart
            Else
                If MyBase.Open("Select * From Plus Where Pluno > 0 Order By Pluno", True) Then
                    Do While MyBase.EOF = False
                        Me.UpdateCache()
                        MyBase.MoveNext()
                    Loop
                Else
                    ' A failed load leaves m_Cache as Nothing, so the next FindCache or GetCache
                    ' tries to build it again.
                    Me.ClearCache()
                End If
                MyBase.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Setting Nothing rather than only clearing marks the cache as not built, which triggers a
    ''' rebuild on the next lookup.
    ''' </summary>
    Public Sub ClearCache()
        If m_Cache IsNot Nothing Then
            m_Cache.Clear()
            m_Cache = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Treats the barcode as a PluNo. Text that CLng cannot convert, or that is not positive,
    ''' returns Nothing. Example: "000123" looks up PLU 123.
    ''' </summary>
    Function FindCacheBarCode(ByVal szBarCode As String) As cPluRec
        Dim lPluNo As Long = 0

        Try
            lPluNo = CLng(szBarCode)
        Catch ex As Exception
            lPluNo = 0
        End Try
        If lPluNo > 0 Then
            Return Me.FindCache(lPluNo)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Find an offsets data in the cache, if no offset then optionally you can create one in it. If cache not built then you can build it.
    ''' </summary>
    ''' <param name="lOffset"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function FindCache(ByVal lOffset As Long) As cPluRec
        ' With IgnoreCache set, the row is queried on every call and the result is not stored.
        ' Otherwise the cache is created on first use, with a full load unless in on-demand mode.
        ' A miss queries the database and caches the row only in on-demand mode. With a full load,
        ' a miss simply returns Nothing.
        Dim objFound As cPluRec = Nothing

        If IgnoreCache = True Then
            If MyBase.Open("Select * From " & MyBase.TableName & " Where PluNo=" & lOffset, True) = True Then
                If MyBase.EOF = False Then
                    objFound = New cPluRec
                    objFound.InitFromDatabase(Me)
                End If
            End If
            MyBase.Close()
        Else
            If m_Cache Is Nothing Then
                If OnDemandCache = False Then
                    Me.Cache()
                Else
                    m_Cache = New Dictionary(Of Long, cPluRec)
                End If

            End If
            If m_Cache IsNot Nothing Then
                If m_Cache.ContainsKey(lOffset) = True Then
                    objFound = m_Cache(lOffset)
                ElseIf OnDemandCache = True Then
                    'Seek Remotely
                    If MyBase.Open("Select * From " & MyBase.TableName & " Where PluNo=" & lOffset, True) = True Then
                        ' GetCacheRec reads from the recordset just opened on this PluNo. When
                        ' that query found nothing, it returns Nothing and adds nothing, so later
                        ' misses for the same number query again.
                        objFound = Me.GetCacheRec(lOffset)
                    End If
                    MyBase.Close()
                End If
            End If
        End If

        FindCache = objFound
    End Function

    ''' <summary>
    ''' Precondition: the recordset must already be positioned on the query for lPluNo, because the
    ''' new record is initialised from the current row.
    ''' </summary>
    Private Function GetCacheRec(ByVal lPluNo As Long) As cPluRec
        Dim objRet As cPluRec = Nothing

        If m_Cache Is Nothing Then
            m_Cache = New Dictionary(Of Long, cPluRec)

        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lPluNo) Then
                objRet = m_Cache(lPluNo)
            Else
                If MyBase.EOF = False Then
                    objRet = New cPluRec
                    objRet.InitFromDatabase(Me)
                    m_Cache.Add(lPluNo, objRet)
                End If
            End If
        End If
        Return objRet
    End Function
    ''' <summary>
    ''' Adds one node per PLU in PluNo order, with text "PluNo: Description" and the given check
    ''' state. Each node's tag is a cTaxGroupsLinksTreeRec of offset type, with PLU link type and
    ''' the PluNo.
    ''' </summary>
    Public Sub InitTree(ByVal objTreeControl As CustomControl.TriStateTreeViewEx, ByVal objParentNode As TreeNodeCollection, ByVal objCheckState As CustomControl.CheckBoxState)
        If Me.Open("SELECT PluNo,Description FROM " & Me.TableName & " ORDER BY PluNo", True) = True Then
            If Me.EOF = False Then
                Do While Me.EOF = False
                    objTreeControl.AddTreeNode(objParentNode, Me.Fields("PluNo") & ": " & Me.StringValue("Description"), 0, objCheckState, New cTaxGroupLinks.cTaxGroupsLinksTreeRec(cTaxGroupLinks.cTaxGroupsLinksTreeRec.eTaxGroupLinkNodeType.eOffset, cTaxGroupLinks.eLinkType.ePlu, -1, -1, -1, Me.Fields("PluNo")))
                    Me.MoveNext()
                Loop
            End If
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Lists PluNo and Description for rows passing the filter MakeFilter builds from the chosen
    ''' filter field and value, skipping PluNo of 0 or less. Column 1 is then widened, never
    ''' narrowed, to fit the longest PluNo.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As CustomControl.RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)

        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim lMaxLen As Integer = 0
        Dim sVal As String
        objView.ClearItems()

        Dim sFilter As String = MakeFilter(szFilterField, szFilter)
        Dim sOrder As String = "PluNo"
        If Me.Open("SELECT PluNo,Description FROM " & Me.TableName & sFilter & " ORDER BY " & sOrder, True) = True Then
            Do While Me.EOF = False
                If Me.Fields(sOrder) > 0 Then
                    sVal = Me.Fields(sOrder)
                    If sVal.Length > lMaxLen Then lMaxLen = sVal.Length
                    objItem = New CustomControl.RoundedListview.RoundedListViewItem
                    objItem(1, 1) = Me.Fields(sOrder)
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.Fields(sOrder)
                    objView.AddItem(objItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
        If lMaxLen > 0 Then
            sVal = String.Empty
            ' Chr(Asc("9")) is just "9", so the string is lMaxLen nines. Example: a longest PluNo
            ' of 6 digits is measured as "999999" in bold.
            sVal = sVal.PadLeft(lMaxLen, Chr(Asc("9")))
            Dim fWid As Single = objView.GetCharWidth(sVal, -1, FontStyle.Bold)
            If fWid > objView.ColSize(1) Then
                objView.ColSize(1) = fWid
            End If
        End If
    End Sub

    ''' <summary>
    ''' PLU Listview
    ''' </summary>
    ''' <param name="objView"></param>
    ''' <param name="lSalesGroupFilter"></param>
    ''' <param name="bOrderByPluNo"></param>
    ''' <param name="bFilterByPluSearchFlag"></param>
    ''' <remarks></remarks>
    Sub InitListView(ByVal objView As CustomControl.RoundedListview, ByVal lSalesGroupFilter As Long, ByVal bOrderByPluNo As Boolean, ByVal bFilterByPluSearchFlag As Boolean, ByVal iShowPriceLevel As Integer)
        ' Columns are rebuilt on each call, with a price column only when a level is requested.
        ' Rows can be limited to one sales group and ordered by number or description. PluNo of 0
        ' or less is skipped, and the number column is widened the same way as in InitProgramView.
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim lMaxLen As Integer = 0
        Dim sVal As String

        objView.ClearCols()
        objView.AddCol(1, 1, 75, StringAlignment.Near, "Plu")


        objView.AddCol(2, 1, 400, StringAlignment.Near, "Description")

        If iShowPriceLevel > 0 Then
            objView.AddCol(3, 1, 70, StringAlignment.Near, "Price")
        End If
        objView.ClearItems()

        Dim sSQL As String = "SELECT * FROM " & Me.TableName

        If lSalesGroupFilter > 0 Then
            sSQL &= " WHERE SalesGroupNo=" & lSalesGroupFilter
        End If
        Dim sOrder As String
        If bOrderByPluNo = True Then
            sOrder = " ORDER BY PluNo"
        Else
            sOrder = " ORDER BY Description"
        End If

        Dim objPlu As New cPluRec
        Dim bAdd As Boolean = False

        Dim objPrices As New cPluPrices
        Dim objPriceRec As cPluPricesRec

        If Me.Open(sSQL & sOrder, False) = True Then
            Do While Me.EOF = False
                Dim lPluNo As Long = Me.Fields("PluNo")
                If lPluNo > 0 Then
                    bAdd = True
                    ' The full record is loaded only when the search flag matters, so the plain
                    ' listing avoids that work.
                    If bFilterByPluSearchFlag = True Then
                        'Dont show in plu search flag
                        objPlu.InitFromDatabase(Me)
                        If objPlu.m_bDontShowInPluSearch = True Then bAdd = False
                    End If
                    If bAdd = True Then
                        sVal = lPluNo.ToString
                        If sVal.Length > lMaxLen Then lMaxLen = sVal.Length
                        objItem = New CustomControl.RoundedListview.RoundedListViewItem
                        objItem(1, 1) = lPluNo
                        objItem(2, 1) = Me.StringValue("Description")
                        If iShowPriceLevel > 0 Then
                            ' The price is looked up through the cPluPrices cache for this PLU at
                            ' the requested level, and its first price is shown.
                            objPriceRec = objPrices.FindCache(lPluNo, iShowPriceLevel, True)

                            objItem(3, 1) = Format(objPriceRec.Price(1), "#0.00")
                        End If

                        objItem.ItemData = lPluNo
                        objView.AddItem(objItem)
                    End If
                End If
                Me.MoveNext()
            Loop
            Me.Close()
            If lMaxLen > 0 Then
                sVal = String.Empty
                sVal = sVal.PadLeft(lMaxLen, Chr(Asc("9")))
                Dim fWid As Single = objView.GetCharWidth(sVal, -1, FontStyle.Bold)
                If fWid > objView.ColSize(1) Then
                    objView.ColSize(1) = fWid
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Lists only PLUs that are not hidden from search and that have a PLU-type countdown record in
    ''' cPluStock, showing the countdown quantity. Column 4 is a toggle column titled "Reset", and
    ''' multi-toggle mode allows several rows to be marked.
    ''' </summary>
    Sub InitListViewForStockCountDown(ByVal objView As CustomControl.RoundedListview)
        Dim objItem As CustomControl.RoundedListview.RoundedListViewItem
        Dim lMaxLen As Integer = 0
        Dim sVal As String

        objView.ClearCols()


        ' Column widths come from sample strings rather than fixed sizes.
        objView.AddCol(1, 1, "XXXXX", StringAlignment.Near, "PLU")
        objView.AddCol(2, 1, "XXXXXXXXXXXXXXXXXXXXXXXXXX", StringAlignment.Near, "Description")
        objView.AddCol(3, 1, "XXXXXX", StringAlignment.Near, "Qty")
        objView.AddCol(4, 1, "XXXXXX", StringAlignment.Near, "Reset")
        objView.SetToggleCol(4, "Reset", String.Empty)

        objView.ClearItems()
        objView.ShowHeaders = True
        objView.MultiToggleMode = True
        Dim sSQL As String = "SELECT * FROM " & Me.TableName
        Dim sOrder As String = " ORDER BY PluNo"

        Dim objPlu As New cPluRec
        Dim bAdd As Boolean = False

        Dim objPluStock As New cPluStock

        Dim dPluCountDown As Double
        Dim lPluNo As Long

        If Me.Open(sSQL & sOrder, False) = True Then
            Do While Me.EOF = False
                lPluNo = Me.LongValue("PluNo")
                If lPluNo > 0 Then
                    bAdd = True
                    objPlu.InitFromDatabase(Me)
                    If objPlu.m_bDontShowInPluSearch = True Then bAdd = False

                    If bAdd = True Then
                        dPluCountDown = 0
                        ' PLUs without a countdown record are left out entirely rather than shown
                        ' with zero.
                        Dim objPluStockRec As cPluStockRec = objPluStock.FindCache(cPluStockRec.eNumCountDownType.ePlu, lPluNo)
                        If objPluStockRec IsNot Nothing Then
                            dPluCountDown = objPluStockRec.m_dPluCountDownQty
                            sVal = lPluNo.ToString
                            If sVal.Length > lMaxLen Then lMaxLen = sVal.Length
                            objItem = New CustomControl.RoundedListview.RoundedListViewItem
                            objItem(1, 1) = lPluNo
                            objItem(2, 1) = Me.StringValue("Description")
                            objItem(3, 1) = Format(dPluCountDown, "#0.00")
                            objItem.ItemData = lPluNo
                            objView.AddItem(objItem)
                        End If

                    End If
                End If
                Me.MoveNext()
            Loop
            Me.Close()
            If lMaxLen > 0 Then
                sVal = String.Empty
                sVal = sVal.PadLeft(lMaxLen, Chr(Asc("9")))
                Dim fWid As Single = objView.GetCharWidth(sVal, -1, FontStyle.Bold)
                If fWid > objView.ColSize(1) Then
                    objView.ColSize(1) = fWid
                End If
            End If
        End If


    End Sub
    ''' <summary>
    ''' Adds two columns and lists every PLU with PluNo above 0 in number order. ItemData carries
    ''' the PluNo.
    ''' </summary>
    Sub InitListView(ByVal objView As CustomControl.ListBoxEx)

        objView.AddCol(1, 1, 100, StringAlignment.Near)
        objView.AddCol(2, 1, 400, StringAlignment.Near)


        objView.Items.Clear()
        If Me.Open("SELECT PluNo,Description FROM " & Me.TableName & " ORDER BY PluNo", True) = True Then
            Do While Me.EOF = False
                If Me.Fields("PluNo") > 0 Then
                    Dim objItem As New CustomControl.ListBoxEx.ListBoxExItem
                    objItem(1, 1) = Me.Fields("PluNo")
                    objItem(2, 1) = Me.StringValue("Description")
                    objItem.ItemData = Me.Fields("PluNo")
                    objView.Items.Add(objItem)
                End If
                Me.MoveNext()
            Loop
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Fills a standard ListView with PluNo as text and tag and Description as a sub-item,
    ''' optionally limited to one sales group. BeginUpdate and EndUpdate hold redraws until the fill
    ''' is done.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView, ByVal iSalesGrpFilter As Integer)

        objView.BeginUpdate()

        objView.Items.Clear()
        Dim objItem As ListViewItem
        Dim objSorter As CustomControl.ListViewItemComparer = Nothing
        ' The sorter is detached while items are added so each Add is not sorted separately.
        ' Reattaching it afterwards makes the ListView sort once in the sorter's order.
        If objView.ListViewItemSorter IsNot Nothing Then
            objSorter = CType(objView.ListViewItemSorter, CustomControl.ListViewItemComparer)
            objView.ListViewItemSorter = Nothing
        End If

        Dim sSQL As String = "SELECT PluNo,Description FROM " & Me.TableName
        If iSalesGrpFilter > 0 Then sSQL = sSQL & " WHERE SalesGroupNo=" & iSalesGrpFilter

        If Me.Open(sSQL & " ORDER BY PluNo", True) = True Then
            Do While Me.EOF = False
                objItem = New ListViewItem
                objItem.Text = Me.LongValue("PluNo")
                objItem.Tag = Me.LongValue("PluNo")
                objItem.SubItems.Add(Me.StringValue("Description"))

                objView.Items.Add(objItem)

                Me.MoveNext()
            Loop
            Me.Close()
        End If
        If objSorter IsNot Nothing Then
            objView.ListViewItemSorter = objSorter
        End If
        objView.EndUpdate()

    End Sub
#End Region

End Class
