' Holds one cashed-off table record and moves it between a database row, a text line whose fields
' are split by ChrW(31), and running totals. cCashOffTables is the recordset for the CashOffTables
' table. Its constructor registers the column and index layout once in shared collections, and its
' methods query by final clerk or write every row to a back-office file. A record is filled from
' the current row with InitFromDataBase and serialised with ReportTotalsString or
' BackOfficeReplyString. It is rebuilt on the reading side with InitFromReportTotalsString or
' DecodeBackOfficeReplyString, so both sides must agree on field positions. Totals are gathered
' into one record by calling ResetTotals, then addTotals once per row.
Option Strict Off
Option Explicit On

''' <summary>
''' One cashed-off table. The public fields are also reached through properties, and m_objTotals
''' keeps a separate sum across other records.
''' </summary>
Public Class cCashOffTablesRec

    ' uses TransGUID as a link

    Public m_lTableNo As Long
    Public m_dtTimeOn As DateTime
    Public m_dtTimeOff As DateTime
    Public m_dTotalSale As Double
    Public m_dTotalMinutes As Double
    Public m_lCovers As Long
    Public m_lClerkCashedOff As Long
    Public m_lEcrCashedOff As Long
    Public m_lBillNo As Long
    Public m_lItemCount As Long
    Public m_szTrackDesc As String
    Public m_lClerkCreated As Long
    Public m_szTransGUID As String
    ''' <summary>
    ''' Accumulator filled only by addTotals and cleared by ResetTotals. The record's own sale,
    ''' minutes and covers are not included unless the record is passed to addTotals itself.
    ''' </summary>
    Private m_objTotals As TOTALS_STRUCT

    Private m_iStoredCount As Integer
    Private m_eResType As cTransaction.eNumResType
    Private m_szBookingRef As String


    Private Structure TOTALS_STRUCT
        Public m_lTotalInstances As Long
        Public m_lTotalCovers As Long
        Public m_dTotalSales As Double
        Public m_dTotalMins As Double
    End Structure

    ''' <summary>
    ''' Both string fields start empty rather than Nothing. Numbers start at zero, and dates start
    ''' at DateTime.MinValue.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        m_szTrackDesc = String.Empty
        m_szTransGUID = String.Empty
        m_objTotals = New TOTALS_STRUCT
        m_szBookingRef = String.Empty
    End Sub

    ''' <summary>
    ''' Must be called before a new aggregation, because addTotals only ever adds to the current
    ''' sums.
    ''' </summary>
    Public Sub ResetTotals()
        m_objTotals.m_lTotalInstances = 0
        m_objTotals.m_lTotalCovers = 0
        m_objTotals.m_dTotalSales = 0
        m_objTotals.m_dTotalMins = 0
    End Sub

    ''' <summary>
    ''' Counts one instance and adds that record's covers, sale and minutes. For example, records
    ''' with 2 and 4 covers and 30 and 45 minutes give TotalInstances 2, TotalCovers 6 and
    ''' TotalMinutes 75. A Nothing argument throws a NullReferenceException.
    ''' </summary>
    Public Sub addTotals(ByVal obj As cCashOffTablesRec)
        m_objTotals.m_lTotalInstances = m_objTotals.m_lTotalInstances + 1
        m_objTotals.m_lTotalCovers = m_objTotals.m_lTotalCovers + obj.m_lCovers
        m_objTotals.m_dTotalSales = m_objTotals.m_dTotalSales + obj.m_dTotalSale
        m_objTotals.m_dTotalMins = m_objTotals.m_dTotalMins + obj.m_dTotalMinutes
    End Sub

    Public ReadOnly Property TotalInstances() As Long
        Get
            TotalInstances = m_objTotals.m_lTotalInstances
        End Get
    End Property

    Public ReadOnly Property TotalCovers() As Long
        Get
            TotalCovers = m_objTotals.m_lTotalCovers
        End Get
    End Property

    Public ReadOnly Property TotalSales() As Double
        Get
            TotalSales = m_objTotals.m_dTotalSales
        End Get
    End Property

    Public ReadOnly Property TotalMinutes() As Double
        Get
            TotalMinutes = m_objTotals.m_dTotalMins
        End Get
    End Property

    ''' <summary>
    ''' Formats the accumulated minutes as hours:minutes without wrapping at a day. CInt first
    ''' rounds any fractional minutes. For example, 1505 minutes gives TotalHours 25.08, which Fix
    ''' turns into 25, with 5 minutes left, so the result is "25:05".
    ''' </summary>
    Public ReadOnly Property TotalTotalString() As String
        Get
            Dim ts As TimeSpan
            ts = New TimeSpan(0, CInt(m_objTotals.m_dTotalMins), 0)
            TotalTotalString = Fix(ts.TotalHours).ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
        End Get
    End Property

    ''' <summary>
    ''' Uses TimeSpan.Hours, which leaves out whole days. So 1505 minutes on this record gives
    ''' "01:05", not "25:05".
    ''' </summary>
    Public ReadOnly Property TotalString() As String
        Get
            Dim ts As TimeSpan
            ts = New TimeSpan(0, CInt(m_dTotalMinutes), 0)
            TotalString = ts.Hours.ToString.PadLeft(2, "0") & ":" & ts.Minutes.ToString.PadLeft(2, "0")
        End Get
    End Property

    ''' <summary>
    ''' Reads the current row by column name, and the names must match those registered in the
    ''' cCashOffTables constructor. OpenedClerkID maps to the creating clerk. The whole-number value
    ''' read for ResType is converted to the enum implicitly, which Option Strict Off allows.
    ''' </summary>
    Public Sub InitFromDataBase(ByVal objRec As cRecordset)
        m_lTableNo = objRec.LongValue("TableNo")
        m_dtTimeOn = objRec.DateValue("TimeOn")
        m_dtTimeOff = objRec.DateValue("TimeOff")
        m_dTotalSale = objRec.DoubleValue("TotalSale")
        m_dTotalMinutes = objRec.DoubleValue("TotalMinutes")
        m_lCovers = objRec.LongValue("Covers")
        m_lClerkCashedOff = objRec.LongValue("FinalClerkID") ' changed to final clerk id
        m_lEcrCashedOff = objRec.LongValue("Ecr")
        m_lBillNo = objRec.LongValue("BillNo")
        m_lItemCount = objRec.LongValue("ItemCount")
        m_szTrackDesc = objRec.StringValue("TrackDesc")
        m_lClerkCreated = objRec.LongValue("OpenedClerkID")
        m_szTransGUID = objRec.StringValue("TransGUID")
        m_iStoredCount = objRec.IntValue("StoredCount")
        m_eResType = objRec.IntValue("ResType")
        m_szBookingRef = objRec.StringValue("BookingRef")
    End Sub

    Public Property TransGUID() As String
        Get
            TransGUID = m_szTransGUID
        End Get
        Set(ByVal Value As String)
            m_szTransGUID = Value
        End Set
    End Property

    Public Property ClerkCreated() As Long
        Get
            ClerkCreated = m_lClerkCreated
        End Get
        Set(ByVal Value As Long)
            m_lClerkCreated = Value
        End Set
    End Property

    Public Property ResType() As cTransaction.eNumResType
        Get
            ResType = m_eResType
        End Get
        Set(ByVal Value As cTransaction.eNumResType)
            m_eResType = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string instead of Nothing, so the serialised lines get an empty last field
    ''' when the value was set to Nothing.
    ''' </summary>
    Public Property BookingRef() As String
        Get
            If m_szBookingRef IsNot Nothing Then
                BookingRef = m_szBookingRef
            Else
                BookingRef = String.Empty
            End If
        End Get
        Set(ByVal Value As String)
            m_szBookingRef = Value
        End Set
    End Property

    Public Property StoredCount() As Integer
        Get
            StoredCount = m_iStoredCount
        End Get
        Set(ByVal Value As Integer)
            m_iStoredCount = Value
        End Set
    End Property

    Public Property TrackDesc() As String
        Get
            TrackDesc = m_szTrackDesc
        End Get
        Set(ByVal Value As String)
            m_szTrackDesc = Value
        End Set
    End Property

    Public Property ItemCount() As Long
        Get
            ItemCount = m_lItemCount
        End Get
        Set(ByVal Value As Long)
            m_lItemCount = Value
        End Set
    End Property

    Public Property BillNo() As Long
        Get
            BillNo = m_lBillNo
        End Get
        Set(ByVal Value As Long)
            m_lBillNo = Value
        End Set
    End Property

    Public Property EcrCashedOff() As Long
        Get
            EcrCashedOff = m_lEcrCashedOff
        End Get
        Set(ByVal Value As Long)
            m_lEcrCashedOff = Value
        End Set
    End Property

    Public Property ClerkCashedOff() As Long
        Get
            ClerkCashedOff = m_lClerkCashedOff
        End Get
        Set(ByVal Value As Long)
            m_lClerkCashedOff = Value
        End Set
    End Property

    Public Property Covers() As Long
        Get
            Covers = m_lCovers
        End Get
        Set(ByVal Value As Long)
            m_lCovers = Value
        End Set
    End Property

    Public Property TotalMins() As Double
        Get
            TotalMins = m_dTotalMinutes
        End Get
        Set(ByVal Value As Double)
            m_dTotalMinutes = Value
        End Set
    End Property

    Public Property TotalSale() As Double
        Get
            TotalSale = m_dTotalSale
        End Get
        Set(ByVal Value As Double)
            m_dTotalSale = Value
        End Set
    End Property

    Public Property TableNo() As Long
        Get
            TableNo = m_lTableNo
        End Get
        Set(ByVal Value As Long)
            m_lTableNo = Value
        End Set
    End Property

    Public Property TimeOn() As DateTime
        Get
            TimeOn = m_dtTimeOn
        End Get
        Set(ByVal Value As DateTime)
            m_dtTimeOn = Value
        End Set
    End Property

    Public Property TimeOff() As DateTime
        Get
            TimeOff = m_dtTimeOff
        End Get
        Set(ByVal Value As DateTime)
            m_dtTimeOff = Value
        End Set
    End Property

    ''' <summary>
    ''' Index 0 holds the record marker and is not read. Option Strict Off lets each string element
    ''' convert implicitly to the field's Long, Double or Date type. Fields 1 and 14 to 23 are not
    ''' guarded, so a short array or non-numeric text throws to the caller.
    ''' </summary>
    Public Sub InitFromReportTotalsString(ByVal arrbits() As String)
        m_lTableNo = arrbits(1)
        Try
            ' The line carries day, month, year, hour, minute and second at 2 to 7, and they are
            ' passed here in year, month, day order. An invalid date is swallowed, which leaves
            ' the previous value in place (DateTime.MinValue on a new record).
            m_dtTimeOn = New DateTime(arrbits(4), arrbits(3), arrbits(2), _
                                      arrbits(5), _
                                      arrbits(6), _
                                      arrbits(7))
        Catch ex As Exception
        End Try
        Try
            m_dtTimeOff = New DateTime(arrbits(10), arrbits(9), arrbits(8), _
                                      arrbits(11), _
                                      arrbits(12), _
                                      arrbits(13))
        Catch ex As Exception
        End Try
        ' The string-to-Double conversion uses the current culture, as the writer's concatenation
        ' does. Writer and reader must therefore share a decimal separator.
        m_dTotalMinutes = arrbits(14)
        m_lCovers = arrbits(15)
        m_lEcrCashedOff = arrbits(16)
        m_lItemCount = arrbits(17)
        m_lClerkCashedOff = arrbits(18)
        m_lBillNo = arrbits(19)
        m_dTotalSale = arrbits(20)
        m_szTrackDesc = arrbits(21)
        m_lClerkCreated = arrbits(22)
        m_szTransGUID = arrbits(23)

        ' StoredCount is optional, so a line of only 24 fields still loads and keeps the previous
        ' count.
        Try
            StoredCount = arrbits(24)
        Catch ex As Exception
        End Try

        ' ResType and BookingRef share one guard. With exactly 26 fields, ResType is set,
        ' BookingRef throws, and the previous booking reference is kept.
        Try
            ResType = arrbits(25)
            BookingRef = arrbits(26)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Builds 27 fields (indices 0 to 26): marker 80, table, six time-on parts, six time-off parts,
    ''' minutes, covers, ECR, items, cashing-off clerk, bill, sale, track text, creating clerk,
    ''' GUID, stored count, ResType and BookingRef. TrackDesc and BookingRef must not contain
    ''' ChrW(31), or the reader's split shifts every later field.
    ''' </summary>
    Public ReadOnly Property ReportTotalsString() As String
        Get
            ReportTotalsString = 80 & ChrW(31) & _
                m_lTableNo & ChrW(31) & _
                    m_dtTimeOn.Day & ChrW(31) & _
                    m_dtTimeOn.Month & ChrW(31) & _
                    m_dtTimeOn.Year & ChrW(31) & _
                    m_dtTimeOn.Hour & ChrW(31) & _
                    m_dtTimeOn.Minute & ChrW(31) & _
                    m_dtTimeOn.Second & ChrW(31) & _
                    m_dtTimeOff.Day & ChrW(31) & _
                    m_dtTimeOff.Month & ChrW(31) & _
                    m_dtTimeOff.Year & ChrW(31) & _
                    m_dtTimeOff.Hour & ChrW(31) & _
                    m_dtTimeOff.Minute & ChrW(31) & _
                    m_dtTimeOff.Second & ChrW(31) & _
                    m_dTotalMinutes & ChrW(31) & _
                    m_lCovers & ChrW(31) & _
                    m_lEcrCashedOff & ChrW(31) & _
                    m_lItemCount & ChrW(31) & _
                    m_lClerkCashedOff & ChrW(31) & _
                    m_lBillNo & ChrW(31) & _
                    m_dTotalSale & ChrW(31) & _
                    m_szTrackDesc & ChrW(31) & _
                    m_lClerkCreated & ChrW(31) & _
                    m_szTransGUID & ChrW(31) & _
                    StoredCount & ChrW(31) & _
                     ResType & ChrW(31) & _
                    BookingRef
        End Get
    End Property

    ''' <summary>
    ''' Produces exactly the same line as ReportTotalsString. A change to either layout must be made
    ''' in both, and in both decoders.
    ''' </summary>
    Public Function BackOfficeReplyString() As String
        ' using 0 will make it a tabletotals for db format
        ' so using 80 instead will distinguish it
        BackOfficeReplyString = 80 & ChrW(31) & _
                m_lTableNo & ChrW(31) & _
                    m_dtTimeOn.Day & ChrW(31) & _
                    m_dtTimeOn.Month & ChrW(31) & _
                    m_dtTimeOn.Year & ChrW(31) & _
                    m_dtTimeOn.Hour & ChrW(31) & _
                    m_dtTimeOn.Minute & ChrW(31) & _
                    m_dtTimeOn.Second & ChrW(31) & _
                    m_dtTimeOff.Day & ChrW(31) & _
                    m_dtTimeOff.Month & ChrW(31) & _
                    m_dtTimeOff.Year & ChrW(31) & _
                    m_dtTimeOff.Hour & ChrW(31) & _
                    m_dtTimeOff.Minute & ChrW(31) & _
                    m_dtTimeOff.Second & ChrW(31) & _
                    m_dTotalMinutes & ChrW(31) & _
                    m_lCovers & ChrW(31) & _
                    m_lEcrCashedOff & ChrW(31) & _
                    m_lItemCount & ChrW(31) & _
                    m_lClerkCashedOff & ChrW(31) & _
                    m_lBillNo & ChrW(31) & _
                    m_dTotalSale & ChrW(31) & _
                    m_szTrackDesc & ChrW(31) & _
                    m_lClerkCreated & ChrW(31) & _
                    m_szTransGUID & ChrW(31) & _
                    StoredCount & ChrW(31) & _
                     ResType & ChrW(31) & _
                    BookingRef
    End Function

    ''' <summary>
    ''' Same index layout as InitFromReportTotalsString. Here, though, a bad date or a missing field
    ''' up to index 23 throws to the caller instead of being skipped.
    ''' </summary>
    Public Sub DecodeBackOfficeReplyString(ByVal szData As String)
        Dim arr() As String
        Dim dt As DateTime
        arr = szData.Split(ChrW(31))
        ' skip 0
        m_lTableNo = arr(1)
        dt = New DateTime(arr(4), arr(3), arr(2), arr(5), arr(6), arr(7))
        m_dtTimeOn = dt
        dt = New DateTime(arr(10), arr(9), arr(8), arr(11), arr(12), arr(13))
        m_dtTimeOff = dt
        m_dTotalMinutes = arr(14)
        m_lCovers = arr(15)
        m_lEcrCashedOff = arr(16)
        m_lItemCount = arr(17)
        m_lClerkCashedOff = arr(18)
        m_lBillNo = arr(19)
        m_dTotalSale = arr(20)
        m_szTrackDesc = arr(21)
        m_lClerkCreated = arr(22)
        m_szTransGUID = arr(23)
        Try
            StoredCount = arr(24)
        Catch ex As Exception

        End Try
        Try
            ResType = arr(25)
            BookingRef = arr(26)
        Catch ex As Exception

        End Try
    End Sub
End Class

''' <summary>
''' Recordset for the CashOffTables table. Its column and index definitions live in shared
''' collections, so every instance sees the same layout.
''' </summary>
Public Class cCashOffTables
    Inherits cRecordset

    ''' <summary>
    ''' Built by the first constructor call and reused by later instances through the FieldInfo and
    ''' IndexInfo overrides.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' This table keeps no cache, so there is nothing to refresh.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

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
    ''' TableName is set on every instance. The column list is built only while the shared
    ''' collection is still Nothing, so later instances skip AddField. The column names must match
    ''' those that InitFromDataBase reads.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        TableName = "CashOffTables"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' change to 40 to allow 36 char GUIDs 
            AddField("TransGUID", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, String.Empty)
            AddField("TableNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("TimeOn", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, String.Empty)
            AddField("TimeOff", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, String.Empty)
            AddField("TotalSale", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("TotalMinutes", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("Covers", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("FinalClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("Ecr", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("BillNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("ItemCount", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("TrackDesc", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, String.Empty)
            AddField("OpenedClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("StoredCount", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("ResType", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("BookingRef", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, String.Empty)
        End If

        ' A single index on TransGUID, the value that links these rows to their transaction.
        If m_CollIndexes Is Nothing Then
            Dim arr() As String
            m_CollIndexes = New cCollection
            ReDim arr(0)
            arr(0) = "TransGUID"
            AddIndex(1, arr, False)
        End If
    End Sub

    ''' <summary>
    ''' Builds "SELECT * FROM CashOffTables" and adds a FinalClerkID IN filter from the given clerk
    ''' numbers. For example, {"3","7"} gives "... Where FinalClerkID In(3,7)". A Nothing or empty
    ''' array, or any negative entry, leaves the WHERE clause off, so every row is selected. Returns
    ''' True only when the query opens and yields at least one row.
    ''' </summary>
    Public Function FindByClerkCashedOff(ByVal arrClerks() As String) As Boolean
        Dim szSQL As String
        Dim lClerk As Long
        Dim bOk As Boolean
        Dim szClerks As String
        Dim i As Integer
        Dim lrec As Integer

        szSQL = String.Empty
        szSQL = szSQL & "SELECT * FROM " & Me.TableName
        bOk = True
        ' validate a list
        szClerks = String.Empty
        If arrClerks Is Nothing Then
            bOk = False
        Else
            lrec = arrClerks.Length - 1
            If lrec < 0 Then bOk = False
            ' validate numbers
            For i = 0 To lrec
                ' Val keeps only a leading number, so "12abc" becomes 12 and "abc" becomes 0. Only
                ' digits then reach the SQL text. The Double result is rounded when stored in the
                ' Long.
                lClerk = Val(arrClerks(i))
                If lClerk < 0 Then bOk = False
                If szClerks.Length > 0 Then
                    szClerks = szClerks & ","
                End If
                szClerks = szClerks & lClerk
            Next
        End If

        If bOk Then
            szSQL = szSQL & " Where " & "FinalClerkID" & " In(" & szClerks & ")"
        End If

        FindByClerkCashedOff = False
        If Open(szSQL, True) Then
            FindByClerkCashedOff = Not EOF
        End If
    End Function

    ''' <summary>
    ''' Writes a header line, then one line per table row, and returns how many row lines were
    ''' written. The header is not counted. The row layout differs from ReportTotalsString: each
    ''' date is one culture-formatted field, and the creating clerk is left out. That gives 16
    ''' fields, which the two decoders in cCashOffTablesRec do not parse.
    ''' </summary>
    Public Function CreateBackOfficeFile(ByVal cThisEcr As cECRRec, _
                                     ByVal objFs As System.IO.StreamWriter) As Long
        Dim szBoBatchLine As System.Text.StringBuilder
        Dim lBoRecs As Long
        Dim cRec As cCashOffTablesRec
        Dim szLine As String
        ' used for BackOffice import
        szBoBatchLine = New System.Text.StringBuilder

        lBoRecs = 0
        Try
            Dim dtNow As Date = Date.Now
            ' The header starts with marker "0", followed by the ECR number, the description, the
            ' current date and the short time. A failure here is swallowed, and the rows are still
            ' written.
            szLine = "0" & ChrW(31) & _
                           cThisEcr.EcrNo & ChrW(31) & _
                           cThisEcr.Description & ChrW(31) & _
                           cUtilities.FormatDateString(dtNow, False, "/") & ChrW(31) & _
                           dtNow.ToShortTimeString
            objFs.WriteLine(szLine)

        Catch ex As Exception

        End Try

        ' One record object is reused for every row. InitFromDataBase overwrites every field each
        ' time.
        cRec = New cCashOffTablesRec

        ' Walks the result rows in order, calling MoveNext after each until EOF.
        If Me.Find("", True) Then
            Do Until Me.EOF
                cRec.InitFromDataBase(Me)

                ' Clears the shared builder so each line starts fresh without allocating a new
                ' one.
                szBoBatchLine.Remove(0, szBoBatchLine.Length)
                szBoBatchLine.Append(80)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_lTableNo)
                szBoBatchLine.Append(ChrW(31))

                ' The whole DateTime is appended with current-culture formatting, not split into
                ' parts as in ReportTotalsString.
                szBoBatchLine.Append(cRec.m_dtTimeOn)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_dtTimeOff)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_dTotalMinutes)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_lCovers)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_lEcrCashedOff)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_lItemCount)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_lClerkCashedOff)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_lBillNo)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_dTotalSale)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_szTrackDesc)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.m_szTransGUID)
                szBoBatchLine.Append(ChrW(31))

                ' added to add eg 1 of 3
                szBoBatchLine.Append(cRec.StoredCount)
                szBoBatchLine.Append(ChrW(31))

                szBoBatchLine.Append(cRec.ResType)
                szBoBatchLine.Append(ChrW(31))
                szBoBatchLine.Append(cRec.BookingRef)

                ' Counts only the rows whose line was written.
                Try
                    objFs.WriteLine(szBoBatchLine.ToString)
                    lBoRecs = lBoRecs + 1
                Catch ex As Exception

                End Try

                Me.MoveNext()
            Loop
        End If
        ' Runs whether or not Find returned rows, so the recordset is released on both paths.
        Me.Close()

        ' Holds 0 when no rows were found or every row write failed.
        CreateBackOfficeFile = lBoRecs
    End Function
End Class
