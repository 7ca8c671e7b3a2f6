' Holds receipt templates and receipt history records, and moves them between database rows, UI
' lists and delimited text. A cReceiptDesignDet row is copied into a cReceiptDesignRec cell by
' InitFromDatabase. Cells are grouped by row into cReceiptDesignRowRec objects, keyed by column.
' The two recordset classes fill their Shared schema collections only on the first construction in
' the process, and later instances reuse them. cReceiptHistoryRec writes itself as a
' Chr(31)-separated string in ReplyString and reads that same positional layout back in
' DecodeString, so the two must change together.
Option Strict Off
Option Explicit On

Imports CustomControl

''' <summary>
''' One template row: holds its cells keyed by column and takes its zone from the first cell added.
''' </summary>
Public Class cReceiptDesignRowRec
	''' <summary>
	''' Keyed by the cell's column number as text; a column can appear at most once.
	''' </summary>
	Private m_arrCols As cCollection
	Private m_lRow As Integer
	''' <summary>
	''' Stays -1 until the first AddCol, which is how AddCol knows the zone has not yet been taken.
	''' </summary>
	Private m_lZone As Integer
	
	Public ReadOnly Property Details() As cCollection
		Get
			Details = m_arrCols
		End Get
	End Property
	
	Public ReadOnly Property Zone() As Integer
		Get
			Zone = m_lZone
		End Get
	End Property
	
	Public ReadOnly Property Row() As Integer
		Get
			Row = m_lRow
		End Get
	End Property
	
	''' <summary>
	''' The first cell for a column wins, and a later cell with the same column is dropped whole,
	''' zone included. The zone is set only once. Adding col 1 in zone 2 and then col 5 in zone 4
	''' leaves Zone at 2, so callers should add only cells from one zone to a row.
	''' </summary>
	Public Sub AddCol(ByVal obj As cReceiptDesignRec)
		Dim szKey As String
		
		' Option Strict Off converts the Integer column implicitly to its digits, so column 12
		' becomes the key "12".
		szKey = obj.m_lCol
		If m_arrCols.Contains(szKey) = False Then
            m_arrCols.AddItem(szKey, obj)
		End If
		
		If m_lZone = -1 Then
			m_lZone = obj.m_lZone
		End If
	End Sub
	
	''' <summary>
	''' Zone starts at -1 so the first AddCol call fills it.
	''' </summary>
	Public Sub New(ByVal lRow As Integer)
		m_arrCols = New cCollection
		m_lZone = -1
		m_lRow = lRow
	End Sub
End Class

''' <summary>
''' One cell of a receipt template, copied field by field from a ReceiptDesignDet row.
''' </summary>
Public Class cReceiptDesignRec
	Public m_lTemplateNo As Integer
	Public m_lRow As Integer
	Public m_lCol As Integer
    Public m_eLineType As CustomControl.ReceiptDesign.eLineType
    Public m_eFieldType As CustomControl.ReceiptDesign.eFieldType
	Public m_bDblHeight As Boolean
	Public m_bDblWidth As Boolean
	Public m_eFontStyle As Drawing.FontStyle
	Public m_lWidth As Integer
	Public m_szText As String
	Public m_eJustification As Drawing.StringAlignment
    Public m_iOrintation As Integer
    Public m_lZone As Integer

    ''' <summary>
    ''' Each Fields value is converted implicitly under Option Strict Off, including the casts to
    ''' the enum types. A column value that cannot convert to the target type raises at that
    ''' assignment and leaves the earlier fields already set.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
		m_lTemplateNo = dbRec.Fields("TemplateNo")
		m_lRow = dbRec.Fields("ObjectRow")
		m_lCol = dbRec.Fields("ObjectCol")
        m_eLineType = dbRec.Fields("LineType")
        m_eFieldType = dbRec.Fields("FieldType")
		m_bDblHeight = dbRec.Fields("DoubleHeight")
		m_bDblWidth = dbRec.Fields("DoubleWidth")
        m_eFontStyle = dbRec.Fields("FontStyle")
		m_lWidth = dbRec.Fields("ObjectWidth")
		m_szText = dbRec.Fields("ObjectText")
        m_eJustification = dbRec.Fields("Justification")
        m_iOrintation = dbRec.Fields("Orintation")
        m_lZone = dbRec.Fields("Zone")
	End Sub
End Class

''' <summary>
''' Recordset for the ReceiptDesignDet table, which holds one row per template cell. It can also
''' rebuild the table from a bulk text import: the pre-fetch step empties it, then each decoded line
''' adds a row.
''' </summary>
Public Class cReceiptDesignDet
    Inherits cRecordset

    ''' <summary>
    ''' Shared by all instances and filled only by the first constructor call; the overridden
    ''' properties below return these same collections.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            IndexInfo = m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            ProgramInfo = m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            FieldInfo = m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Deletes every row of the table before import lines arrive, so an import replaces the whole
    ''' table rather than merging. It returns False when the delete fails.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        If Me.Execute("Delete From " & Me.TableName, True) = True Then
            RenvaDexGetDataPreFetch = True
        Else
            RenvaDexGetDataPreFetch = False
        End If
    End Function

    ''' <summary>
    ''' Lines that are empty, or whose Chr(3)-separated part count differs from arrFields.Count, are
    ''' ignored without notice. Each part is matched by position to the field at the same index in
    ''' arrFields.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        If szLine IsNot Nothing AndAlso szLine.Length > 0 Then
            ' With 14 fields expected, a line needs exactly 13 Chr(3) separators to give 14 parts.
            Dim arrData As String() = szLine.Split(Chr(3))
            Dim szJustification As String = String.Empty
            If arrData.Length = arrFields.Count Then
                ' No row normally has ID -1, so the query comes back empty and AddNew runs, giving
                ' one new row per line. Edit runs only if such a row exists.
                If Me.Open("Select * From " & Me.TableName & " WHERE ID = -1", False) = True Then
                    ' If more than one row matches, nothing is written and the recordset is just
                    ' closed.
                    If Me.RecordCount <= 1 Then
                        If Me.EOF Then
                            Me.AddNew()
                        Else
                            Me.Edit()
                        End If

                        Dim nField As Integer
                        For nField = 0 To arrFields.Count - 1
                            Dim objField As cFieldInfo = arrFields.Item(nField)

                            If objField IsNot Nothing Then
                                ' A Nothing entry in arrFields skips the part at that position, so
                                ' the parts still line up by index.
                                Dim szData As String = arrData(nField)

                                Select Case objField.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        ' The part must split on a single space into exactly two
                                        ' pieces, a date part and a time part; otherwise the field
                                        ' is left unset on the new row.
                                        Dim arrDateData As String() = szData.Split(" ")
                                        If arrDateData.Length = 2 Then
                                            Dim szDate As String = arrDateData(0)
                                            Dim szTime As String = arrDateData(1)
                                            ' The parts are read as day/month/year and
                                            ' hour:minute:second, in the order they are passed to
                                            ' MakeDate below.
                                            Dim arrDate As String() = szDate.Split("/")
                                            Dim arrTime As String() = szTime.Split(":")

                                            Dim lHour As Integer
                                            Dim lMinutes As Integer
                                            Dim lSeconds As Integer

                                            Dim lDay As Integer
                                            Dim lMonth As Integer
                                            Dim lYear As Integer

                                            ' Each date and time part is converted on its own, and
                                            ' a part that fails to convert skips the field. A date
                                            ' or time with the wrong number of parts leaves all
                                            ' three of its values at 0 before MakeDate is called.
                                            If arrDate.Length = 3 Then
                                                Try
                                                    lDay = arrDate(0)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    lMonth = arrDate(1)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    lYear = arrDate(2)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            If arrTime.Length = 3 Then
                                                Try
                                                    lHour = arrTime(0)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    lMinutes = arrTime(1)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    lSeconds = arrTime(2)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            ' Day, month and year come first, then hour, minutes
                                            ' and seconds; any part from a date or time that did
                                            ' not split into three is still 0 here.
                                            Dim dDate As Date = cUtilities.MakeDate(lDay, lMonth, lYear, lHour, lMinutes, lSeconds)
                                            Me.Fields(objField.FieldName) = dDate
                                        End If

                                        Exit Select
                                    ' Only the exact text "1" gives True; "0", an empty part or
                                    ' "true" all give False.
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        If arrData(nField) = "1" Then
                                            Me.Fields(objField.FieldName) = True
                                        Else
                                            Me.Fields(objField.FieldName) = False
                                        End If
                                    Case Else
                                        ' Every other type gets the raw text, and the recordset
                                        ' field converts it.
                                        Me.Fields(objField.FieldName) = szData
                                End Select
                            End If
                        Next nField

                        ' Saves the row built above, whether it came from AddNew or Edit.
                        Me.Update()
                    End If
                End If

                ' Runs whenever the part count matched, even if Open failed.
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' TableName is set on every instance. The program, field and index lists are built only when
    ''' their Shared collection is still Nothing.
    ''' </summary>
    Public Sub New()
        Me.TableName = "ReceiptDesignDet"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Registers the receipt design program entry once, using frmReceiptDesign as the form
            ' name.
            Me.AddProg(cProgramItems.enumProgramOptions.eReceiptDesign, "Receipt Design", "frmReceiptDesign", 0, True, True, True, True, True, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            ' Fields are listed in this order, and the names match those read by
            ' cReceiptDesignRec.InitFromDatabase.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("TemplateNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            Me.AddField("ObjectRow", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("ObjectCol", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("LineType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("FieldType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("DoubleHeight", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("DoubleWidth", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("FontStyle", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("ObjectWidth", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("ObjectText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, String.Empty)
            Me.AddField("Justification", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Orintation", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            ' Index 1 is on TemplateNo, so all cells of one template can be looked up together.
            Me.AddIndex(1, New String() {"TemplateNo"}, False)
        End If
    End Sub

    Public Overrides Sub UpdateCache()
    End Sub
End Class

''' <summary>
''' Header of one receipt template: its description, grid size, and a start row and height for each
''' of six zones.
''' </summary>
Public Class cReceiptDesignHeadRec
	Public m_lTemplateNo As Integer
	Public m_szDescription As String
	''' <summary>
	''' A VB upper bound of 5 gives six slots, 0 to 5, so Zone1 is index 0 and Zone6 is index 5; the
	''' same holds for the heights.
	''' </summary>
	Public m_arrZoneRows(5) As Integer
    Public m_arrZoneHeights(5) As Integer
	Public m_lCols As Integer
	Public m_lRows As Integer
	
	''' <summary>
	''' Copies one ReceiptDesignHead row. Zones 1 to 6 are read here.
	''' </summary>
	Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
		m_lTemplateNo = dbRec.Fields("TemplateNo")
		m_szDescription = dbRec.Fields("Description")
		' Zone N is stored at index N-1 in both arrays.
		m_arrZoneRows(0) = dbRec.Fields("Zone1Row")
		m_arrZoneRows(1) = dbRec.Fields("Zone2Row")
		m_arrZoneRows(2) = dbRec.Fields("Zone3Row")
		m_arrZoneRows(3) = dbRec.Fields("Zone4Row")
        m_arrZoneRows(4) = dbRec.Fields("Zone5Row")
        m_arrZoneRows(5) = dbRec.Fields("Zone6Row")
		
		m_arrZoneHeights(0) = dbRec.Fields("Zone1Height")
		m_arrZoneHeights(1) = dbRec.Fields("Zone2Height")
		m_arrZoneHeights(2) = dbRec.Fields("Zone3Height")
		m_arrZoneHeights(3) = dbRec.Fields("Zone4Height")
        m_arrZoneHeights(4) = dbRec.Fields("Zone5Height")
        m_arrZoneHeights(5) = dbRec.Fields("Zone6Height")
		m_lCols = dbRec.Fields("TotalCols")
		m_lRows = dbRec.Fields("TotalRows")
	End Sub
End Class

''' <summary>
''' Recordset for the ReceiptDesignHead table: one row per template. It fills program lists, list
''' boxes, list views and combos with template number and description.
''' </summary>
Public Class cReceiptDesignHead
    Inherits cRecordset

    Public Enum eNumViewTypes As Integer
        eBoth = 0
        eScreenOnly = 1
        ePrinterOnly = 2
        eUserChoice = 3
    End Enum

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            IndexInfo = m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            ProgramInfo = m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            FieldInfo = m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Same one-time Shared setup as the detail table, but for the header's zone, size and
    ''' description fields.
    ''' </summary>
    Public Sub New()
        Me.TableName = "ReceiptDesignHead"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            Me.AddProg(cProgramItems.enumProgramOptions.eReceiptDesign, "Receipt Design", "frmReceiptDesign", 0, True, True, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("TemplateNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, String.Empty)
            Me.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
            Me.AddField("Zone1Row", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone2Row", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone3Row", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone4Row", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone5Row", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone6Row", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)

            Me.AddField("Zone1Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone2Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone3Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone4Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone5Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Zone6Height", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)

            Me.AddField("TotalCols", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("TotalRows", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            Me.AddIndex(1, New String() {"TemplateNo"}, False)
        End If
    End Sub

    ''' <summary>
    ''' A positive number searches by template, for example 7 gives "TemplateNo=7". Zero or a
    ''' negative number passes an empty criterion to the base Find.
    ''' </summary>
    Public Overloads Function Find(ByVal lTemplateNo As Long) As Boolean
        If lTemplateNo > 0 Then
            Find = Me.Find("TemplateNo=" & lTemplateNo, False)
        Else
            Find = Me.Find("", False)
        End If
    End Function

    ''' <summary>
    ''' Clears the view, then adds one item per row with TemplateNo in column 1, Description in
    ''' column 2, and the number in ItemData. Rows whose TemplateNo is 0 or less are skipped.
    ''' </summary>
    Public Overrides Sub InitProgramView(ByRef objView As RoundedListview, ByVal lProgNo As cProgramItems.enumProgramOptions, ByVal szFilterField As String, ByVal szFilter As String, ByVal szAppPath As String)
        objView.ClearItems()
        Dim szFilterString As String = MakeFilter(szFilterField, szFilter)
        Dim szIndexField As String = "TemplateNo"

        ' MakeFilter's result goes straight between the table name and ORDER BY, so rows come out
        ' ascending by template number.
        If Me.Open("SELECT TemplateNo,Description FROM " & Me.TableName & szFilterString & " ORDER BY " & szIndexField, True) = True Then
            While Me.EOF = False
                If Me.LongValue(szIndexField) > 0 Then
                    Dim rti As New RoundedListview.RoundedListViewItem

                    rti.Text(1, 1) = Me.Fields(szIndexField)
                    rti.Text(2, 1) = Me.Fields("Description")
                    rti.ItemData = Me.Fields(szIndexField)
                    objView.AddItem(rti)
                End If

                Me.MoveNext()
            End While

            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Fills a ListBoxEx the same way as InitProgramView, with no filter, skipping non-positive
    ''' template numbers. It returns True whether or not Open succeeded.
    ''' </summary>
    Public Function InitListView(ByVal objView As ListBoxEx) As Boolean
        objView.Items.Clear()

        If Me.Open("SELECT TemplateNo,Description FROM " & Me.TableName & " ORDER BY TemplateNo", True) = True Then
            While Me.EOF = False
                If Me.LongValue("TemplateNo") > 0 Then
                    Dim lbExItem As New CustomControl.ListBoxEx.ListBoxExItem

                    lbExItem.Text(1, 1) = Me.Fields("TemplateNo")
                    lbExItem.Text(2, 1) = Me.Fields("Description")

                    lbExItem.ItemData = Me.Fields("TemplateNo")
                    objView.Items.Add(lbExItem)
                End If

                Me.MoveNext()
            End While

            Me.Close()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fills a standard ListView inside BeginUpdate and EndUpdate: the number goes in the item text
    ''' and Tag, the description in the first subitem. Close and EndUpdate run even if Open failed.
    ''' </summary>
    Public Sub InitListView(ByVal objView As ListView)
        objView.Items.Clear()

        objView.BeginUpdate()
        If Me.Open("SELECT TemplateNo,Description FROM " & Me.TableName & " ORDER BY TemplateNo", True) = True Then
            While Me.EOF = False
                If Me.LongValue("TemplateNo") > 0 Then
                    Dim lvItem As New ListViewItem

                    lvItem.Text = Me.Fields("TemplateNo")
                    lvItem.Tag = Me.Fields("TemplateNo")

                    lvItem.SubItems.Add(Me.Fields("Description"))

                    objView.Items.Add(lvItem)
                End If

                Me.MoveNext()
            End While
        End If

        Me.Close()
        objView.EndUpdate()
    End Sub

    ''' <summary>
    ''' Sets up two columns, 25 and 400 wide. A non-empty szNoneText adds a first entry with value
    ''' 0, which cannot clash with a real template because only TemplateNo values above 0 are added.
    ''' </summary>
    Public Sub InitCombo(ByRef objCombo As ComboBoxEx, ByVal szNoneText As String)
        objCombo.BeginUpdate()
        objCombo.Items.Clear()
        objCombo.AddCol(1, 25)
        objCombo.AddCol(2, 400)
        If szNoneText <> "" Then
            Dim cbeItem As New ComboBoxExItem

            cbeItem.Text(1) = 0
            cbeItem.Text(2) = szNoneText

            cbeItem.ItemData = 0
            cbeItem.ItemData2 = 0
            objCombo.Items.Add(cbeItem)
        End If

        If Me.Open("SELECT TemplateNo,Description FROM " & Me.TableName & " ORDER BY TemplateNo", True) = True Then
            While Me.EOF = False
                If Me.LongValue("TemplateNo") > 0 Then
                    Dim cbeItem As New ComboBoxExItem

                    cbeItem.Text(1) = Me.Fields("TemplateNo")
                    cbeItem.Text(2) = Me.Fields("Description")

                    cbeItem.ItemData = Me.Fields("TemplateNo")
                    objCombo.Items.Add(cbeItem)
                End If

                Me.MoveNext()
            End While
        End If

        Me.Close()

        objCombo.EndUpdate()
    End Sub

    Public Overrides Sub UpdateCache()
        'called when database is refreshed !!
    End Sub
End Class

''' <summary>
''' One receipt history entry. It is loaded from a cReceiptHistory row or from delimited text,
''' written back out with ReplyString, and offers formatted text for display.
''' </summary>
Public Class cReceiptHistoryRec
    Public Enum eRecordType As Integer
        ePoslLink  'Received from PoslLink by TCP/IP
        eRenvaDex 'PoslLink has requested the data via GetTransHist=
    End Enum

    Public m_lID As Long
    Public m_szTransGUID As String
    Public m_lTransPos As Long 'Pos No of the last sale for these bills 
    Public m_lClerkID As Long
    Public m_lTrackType As cTransaction.eTrackType
    Public m_lTrackOffset As Long
    Public m_dSaleTotal As Double
    Public m_dDiscount As Double
    Public m_dtSaleDate As Date
    ''' <summary>
    ''' Held as an hhmm number, as FormattedTime reads it; 930 means 09:30.
    ''' </summary>
    Public m_lSaleTime As Long
    Public m_szTrackDesc As String
    Public m_szFileName As String
    Public m_lEcrNo As Long
    Public m_lMediaNo As Long
    Public m_iGotFromTerminal As Integer 'Not important
    Public m_eRecordType As eRecordType
    Public m_szAllMedia As String
    Public m_iPrintCount As Integer

    ''' <summary>
    ''' Only the ID and three strings are set; m_szAllMedia stays Nothing and the numbers keep their
    ''' defaults.
    ''' </summary>
    Public Sub New()
        m_lID = 0
        m_szTransGUID = String.Empty
        m_szTrackDesc = String.Empty
        m_szFileName = String.Empty
    End Sub

    ''' <summary>
    ''' Fills every stored field except m_eRecordType and m_iGotFromTerminal. TrackType and SaleDate
    ''' use the raw Fields value and an implicit conversion, while the rest go through the typed
    ''' accessors.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal rst As cReceiptHistory)
        m_lID = rst.LongValue("ID")
        m_szTransGUID = rst.StringValue("TransGUID")
        m_lTransPos = rst.LongValue("TransPos")
        m_lClerkID = rst.LongValue("ClerkID")
        m_lTrackType = rst.Fields("TrackType")
        m_lTrackOffset = rst.LongValue("TrackOffset")
        m_dSaleTotal = rst.DoubleValue("SaleTotal")
        m_dtSaleDate = rst.Fields("SaleDate")
        m_lSaleTime = rst.LongValue("TimeOfSale")
        m_szTrackDesc = rst.StringValue("TrackDesc")
        m_szFileName = rst.StringValue("FileName")
        m_lEcrNo = rst.LongValue("EcrNo")
        m_lMediaNo = rst.LongValue("MediaNo")
        m_dDiscount = rst.DoubleValue("Discount")
        m_szAllMedia = rst.StringValue("AllMedia")
        m_iPrintCount = rst.IntValue("PrintCount")
    End Sub

    ''' <summary>
    ''' Splits on Chr(31) and assigns by position 0 to 17, the same order ReplyString writes. Extra
    ''' parts, such as the empty one after ReplyString's trailing separator, are ignored. Missing
    ''' trailing parts leave those fields as they were.
    ''' </summary>
    Public Sub DecodeString(ByVal szData As String)
        Dim arrValues() As String = Split(szData, Chr(31))
        Dim lDay As Integer
        Dim lMonth As Integer
        Dim lYear As Integer

        For nField As Integer = 0 To arrValues.Length - 1
            Select Case nField
                Case 0
                    m_szTransGUID = cUtilities.StringtoString(arrValues(nField))
                Case 1
                    m_lTransPos = cUtilities.StringToLong(arrValues(nField))
                Case 2
                    m_lClerkID = cUtilities.StringToLong(arrValues(nField))
                Case 3
                    m_lTrackType = cUtilities.StringToInt(arrValues(nField))
                Case 4
                    m_lTrackOffset = cUtilities.StringToLong(arrValues(nField))
                Case 5
                    m_dSaleTotal = cUtilities.StringToDouble(arrValues(nField))
                Case 6
                    ' Day, month and year are only collected in the loop and are turned into a
                    ' date once it ends.
                    lDay = cUtilities.StringToInt(arrValues(nField))
                Case 7
                    lMonth = cUtilities.StringToInt(arrValues(nField))
                Case 8
                    lYear = cUtilities.StringToInt(arrValues(nField))
                Case 9
                    m_lSaleTime = cUtilities.StringToLong(arrValues(nField))
                Case 10
                    m_szTrackDesc = cUtilities.StringtoString(arrValues(nField))
                Case 11
                    m_szFileName = cUtilities.StringtoString(arrValues(nField))
                Case 12
                    m_lEcrNo = cUtilities.StringToLong(arrValues(nField))
                Case 13
                    m_lMediaNo = cUtilities.StringToLong(arrValues(nField))
                Case 14
                    m_dDiscount = cUtilities.StringToDouble(arrValues(nField))
                Case 15
                    m_szAllMedia = cUtilities.StringtoString(arrValues(nField))
                Case 16
                    m_iPrintCount = cUtilities.StringToInt(arrValues(nField))
                Case 17
                    m_lID = cUtilities.StringToLong(arrValues(nField))
            End Select
        Next nField

        ' Always rebuilt, so a string with fewer than nine parts passes 0 for each missing date
        ' part.
        m_dtSaleDate = cUtilities.MakeDate(lDay, lMonth, lYear)
    End Sub

    ''' <summary>
    ''' Pads to four digits, then splits into two pairs: 930 gives "0930" and then "09:30", and 5
    ''' gives "00:05". For longer values only the first four digits are used, so 12345 gives
    ''' "12:34".
    ''' </summary>
    Public ReadOnly Property FormattedTime() As String
        Get
            Dim szTemp As String = m_lSaleTime

            szTemp = szTemp.PadLeft(4, "0")

            FormattedTime = Mid(szTemp, 1, 2) & ":" & Mid(szTemp, 3, 2)
        End Get
    End Property

    ''' <summary>
    ''' Looks up the clerk in the cClerk cache by ID. If no record is found it falls back to "Clerk
    ''' " plus the number, for example "Clerk 12".
    ''' </summary>
    Public ReadOnly Property FormattedClerk() As String
        Get
            Dim objRecClerk As New cClerk
            Dim objClerk As cClerkRec = objRecClerk.FindCache(Me.m_lClerkID)

            If objClerk IsNot Nothing Then
                FormattedClerk = objClerk.Description
            Else
                FormattedClerk = "Clerk " & m_lClerkID
            End If
        End Get
    End Property

    Public ReadOnly Property FormattedTotal() As String
        Get
            ' "#0.00" always shows two decimals and at least one whole digit: 5 gives "5.00" and
            ' 0.5 gives "0.50".
            FormattedTotal = Format(Me.m_dSaleTotal, "#0.00")
        End Get
    End Property

    Public ReadOnly Property FormattedDiscount() As String
        Get
            FormattedDiscount = Format(Me.m_dDiscount, "#0.00")
        End Get
    End Property

    ''' <summary>
    ''' Turns a Nothing description into an empty string, so callers never see Nothing.
    ''' </summary>
    Public ReadOnly Property TrackDesc() As String
        Get
            If m_szTrackDesc Is Nothing Then
                TrackDesc = ""
            Else
                TrackDesc = m_szTrackDesc
            End If
        End Get
    End Property
    ''' <summary>
    ''' Gives the localized label for clerk, table or tab, with "Unknown" for any other type,
    ''' followed by a space and the track offset, for example the Table text then " 12".
    ''' </summary>
    Public ReadOnly Property FormattedTrackType() As String
        Get
            Dim szReturn As String = String.Empty

            Select Case m_lTrackType
                Case cTransaction.eTrackType.eClerk
                    szReturn = cUsrTxt.Txt("Clerk")
                Case cTransaction.eTrackType.eTable
                    szReturn = cUsrTxt.Txt("Table")
                Case cTransaction.eTrackType.eTab
                    szReturn = cUsrTxt.Txt("Tab")
                Case Else
                    szReturn = cUsrTxt.Txt("Unknown")
            End Select

            FormattedTrackType = szReturn & " " & m_lTrackOffset
        End Get
    End Property

    ''' <summary>
    ''' Writes the 18 positions DecodeString reads, each followed by Chr(31), the ID included. The
    ''' sale date goes out only as day, month and year, and the time travels separately in
    ''' m_lSaleTime. String fields that are Nothing become empty text under the &amp; operator.
    ''' </summary>
    Public Function ReplyString() As String
        ReplyString = String.Empty & m_szTransGUID & Chr(31) & _
                                CStr(m_lTransPos) & Chr(31) & _
                                CStr(m_lClerkID) & Chr(31) & _
                                CStr(Me.m_lTrackType) & Chr(31) & _
                                CStr(m_lTrackOffset) & Chr(31) & _
                                CStr(Me.m_dSaleTotal) & Chr(31) & _
                                CStr(Me.m_dtSaleDate.Day) & Chr(31) & _
                                CStr(Me.m_dtSaleDate.Month) & Chr(31) & _
                                CStr(Me.m_dtSaleDate.Year) & Chr(31) & _
                                CStr(Me.m_lSaleTime) & Chr(31) & _
                                Me.m_szTrackDesc & Chr(31) & _
                                Me.m_szFileName & Chr(31) & _
                                CStr(Me.m_lEcrNo) & Chr(31) & _
                                CStr(Me.m_lMediaNo) & Chr(31) & _
                                CStr(Me.m_dDiscount) & Chr(31) & _
                                Me.m_szAllMedia & Chr(31) & _
                                CStr(Me.m_iPrintCount) & Chr(31) & _
                                CStr(Me.m_lID) & Chr(31)
    End Function
End Class
