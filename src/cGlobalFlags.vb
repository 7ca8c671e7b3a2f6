' Keeps the global on/off option flags of the program, each stored as a row of the GlobalFlags
' table holding a group number (FlagNo), a bit position within the group (FlagBit) and a Boolean
' value. A shared in-memory cache, built by InitFlags and filled from the table by Cache, lets the
' static GetOption property answer lookups without a query; the cache is keyed by the eFlagOptions
' value, not by FlagNo and FlagBit, so each cFlagBit entry is what links an enum value to its
' table row. UpdateFlag, SetFlagBit and SaveTree write rows. BuildTree and SaveTree move the same
' flags to and from a two-level check-box tree (groups, then bits). DecodeRenvaDexLine imports
' rows from delimited text lines.
Imports System.Windows.Forms

''' <summary>
''' A recordset bound to the GlobalFlags table; every collection below is Shared, so every instance
''' sees one cache and one schema description, and the first constructor call fills them.
''' </summary>
Public Class cGlobalFlags
    Inherits cRecordset

#Region "Variables"
    ''' <summary>
    ''' Flag groups (cFlagOption) in the order they are shown in the tree; added without keys, so
    ''' they are read only by enumeration.
    ''' </summary>
    Private Shared m_CollFlags As Collection
    ''' <summary>
    ''' Every flag definition (cFlagBit), added with CStr of its eFlagOptions value as the key.
    ''' Being Nothing is the test used throughout for "InitFlags has not run yet".
    ''' </summary>
    Private Shared m_CollOptions As Collection
    ''' <summary>
    ''' Column descriptions built once in the constructor and returned through the FieldInfo
    ''' override.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' True only after Cache has opened the table and read every row; it stays False if the open
    ''' fails, so GetOption and GetFlag then try Cache again on each call.
    ''' </summary>
    Private Shared m_bOptionsLoaded As Boolean = False
    ''' <summary>
    ''' Program registration built once in the constructor and returned through the ProgramInfo
    ''' override.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
    ''' <summary>
    ''' Index definitions built once in the constructor and returned through the IndexInfo override.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection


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
    ''' Empties the whole table with one statement and passes the Boolean from Execute straight
    ''' back; the objProgInfo argument is not used here.
    ''' </summary>
    Public Overloads Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
        Return Execute("Delete From " & Me.TableName, True)
    End Function
    ''' <summary>
    ''' Writes one text line as one new row: the line is split on the character with code 3 and
    ''' piece N goes to the column described by arrFields(N), so a line whose piece count differs
    ''' from arrFields.Count is ignored entirely. A Nothing or empty line does nothing.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cProgInfo, ByVal szLine As String)
        If Not szLine Is Nothing AndAlso szLine.Length > 0 Then
            Dim arrDetails() As String
            Dim objField As cFieldInfo
            Dim iField As Integer
            Dim szSaveText As String = String.Empty

            ' Chr(&H3) is the field separator; a separator at the end of a line yields one extra,
            ' empty piece, which makes the count check below fail.
            arrDetails = szLine.Split(Chr(&H3))
            If arrDetails.Length = arrFields.Count Then
                ' The query selects the row whose ID is -1, normally none, giving an empty set to
                ' append to; the RecordCount check makes sure no more than one row could be
                ' overwritten.
                If Me.Open("Select * From " & Me.TableName & " WHERE ID = -1", False) AndAlso Me.RecordCount <= 1 Then
                    ' On an empty set a new row is appended; if a row with ID -1 already exists it
                    ' is edited in place instead.
                    If Me.EOF Then
                        Me.AddNew()
                    Else
                        Me.Edit()
                    End If
                    ' Pieces are matched to columns by position only; a Nothing entry in arrFields
                    ' skips that piece, which allows positions that carry no column.
                    For iField = 0 To arrFields.Count - 1
                        objField = arrFields(iField)
                        If Not objField Is Nothing Then
                            ' szSaveText holds the raw piece, which every branch below reads.
                            szSaveText = arrDetails(iField)
                            Select Case objField.Type
                                ' Date-time pieces are expected as a date and a time separated by
                                ' one space, the date as year/month/day and the time as
                                ' hours:minutes:seconds.
                                Case cFieldInfo.enumdbFieldType.DateTime
                                    Dim arrTime() As String
                                    Dim arrDate() As String
                                    Dim arrTimeElements() As String
                                    Dim szDate As String
                                    Dim szTime As String
                                    Dim iYear, iMonth, iDay As Integer
                                    Dim iHours, iMins, iSeconds As Integer
                                    Dim dtValue As Date

                                    ' Any piece that does not split into exactly two parts on a
                                    ' space is skipped, so the column keeps whatever value the new
                                    ' or edited row already had.
                                    arrTime = szSaveText.Split(" ")
                                    If arrTime.Length <> 2 Then Continue For
                                    'Split the Text into 2 elements
                                    szDate = arrTime(0)
                                    szTime = arrTime(1)
                                    ' Date and time are split on "/" and ":"; if either does not
                                    ' give exactly three parts, that half is not parsed and its
                                    ' variables are passed to MakeDate as they stand.
                                    arrDate = szDate.Split("/")
                                    arrTimeElements = szTime.Split(":")
                                    ' Each part is converted in its own Try so a part that will
                                    ' not convert does not abort the others or the line; that
                                    ' part's variable is just not assigned.
                                    If arrDate.Length = 3 Then
                                        'Set the Date Information
                                        Try
                                            ' Year is the first part, so the date must be in
                                            ' year/month/day order; "05/17/2020" would give year 5
                                            ' and month 17.
                                            iYear = CInt(arrDate(0))
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            iMonth = CInt(arrDate(1))
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            iDay = CInt(arrDate(2))
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    ' Time parts are taken as hours, minutes and seconds in that
                                    ' order.
                                    If arrTimeElements.Length = 3 Then
                                        'Set the Time Information
                                        Try
                                            iHours = CInt(arrTimeElements(0))
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            iMins = CInt(arrTimeElements(1))
                                        Catch ex As Exception

                                        End Try
                                        Try
                                            iSeconds = CInt(arrTimeElements(2))
                                        Catch ex As Exception

                                        End Try
                                    End If
                                    ' Building the Date is left to cUtilities.MakeDate, which
                                    ' takes the six integer parts in this order.
                                    dtValue = cUtilities.MakeDate(iYear, iMonth, iDay, iHours, iMins, iSeconds)
                                    Me.Fields(objField.FieldName) = dtValue
                                ' A bit column is True only for the exact text "1"; "0", "true", "
                                ' 1" or an empty piece all store False.
                                Case cFieldInfo.enumdbFieldType.BitField
                                    If arrDetails(iField) = "1" Then
                                        Me.Fields(objField.FieldName) = True
                                    Else
                                        Me.Fields(objField.FieldName) = False
                                    End If
                                ' Every other column type gets the raw text, leaving any
                                ' conversion to the field assignment.
                                Case Else
                                    Me.Fields(objField.FieldName) = szSaveText
                            End Select
                        End If
                    Next
                    ' Update runs only when the open and the row count check above succeeded.
                    Me.Update()
                End If
                ' Close runs whenever the piece count matched, whether or not the open succeeded.
                Me.Close()
            End If
        End If
    End Sub
    
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Sets the table name, then fills the shared program, field and index descriptions; the
    ''' Nothing checks make each block run only for the first instance created in the process.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        Me.TableName = "GlobalFlags"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            ' Registers this table as the eGlobalFlags program item with the display text "Global
            ' Flags" and form name "frmGlobalFlags"; the remaining arguments are passed as
            ' constants.
            AddProg(cProgramItems.enumProgramOptions.eGlobalFlags, "Global Flags", "frmGlobalFlags", 0, False, False, False, True, True, True, True, False, String.Empty, False, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' Four columns: an ID key, the group number, the bit position within the group and the
            ' Boolean value; FlagNo and FlagBit are the pair every lookup in this class searches
            ' on.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, Nothing, 6, False, String.Empty)
            Me.AddField("FlagNo", cFieldInfo.enumdbFieldType.NumericField, Nothing, 6, True, "FlagNo")
            Me.AddField("FlagBit", cFieldInfo.enumdbFieldType.NumericField, Nothing, 6, False, "FlagBit")
            Me.AddField("FlagValue", cFieldInfo.enumdbFieldType.BitField, Nothing, 1, False, "FlagValue")
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' One index, on FlagNo only; lookups here always add FlagBit in the criteria.
            Dim arrFields() As String = {"FlagNo"}
            Me.AddIndex(1, arrFields, False)
        End If
        ' Fills the shared flag definitions, so after any constructor m_CollOptions is no longer
        ' Nothing.
        InitFlags()
    End Sub

    ''' <summary>
    ''' Persists one flag and updates its cached value: the enum value is the cache key, the cached
    ''' cFlagBit supplies FlagNo and FlagBit, and the matching row is edited or a new row added.
    ''' Returns False when the enum value has no cache entry or the update fails, and True when the
    ''' stored value already equalled bVal.
    ''' </summary>
    Public Shared Function UpdateFlag(ByVal eFlag As eFlagOptions, ByVal bVal As Boolean) As Boolean
        Dim objFlags As cGlobalFlags
        Dim bRtn As Boolean = False
        Dim szValue As String
        Dim objFlag As cFlagBit = Nothing

        ' CInt then CStr gives the text key; e.g. PrintBillNoOnKP becomes "8", whose entry is
        ' group 1, bit 3, so the row searched for is FlagNo=1 AND FlagBit=3.
        szValue = CStr(CInt(eFlag))
        ' Constructing the temporary instance already runs InitFlags; Cache then also loads the
        ' stored values.
        If m_CollOptions Is Nothing Then
            Dim objCache As New cGlobalFlags
            objCache.Cache()
        End If
        If Not m_CollOptions Is Nothing Then
            ' The key must be a String: an Integer would make the Collection return the entry at
            ' that position instead. A missing key throws and is caught, leaving Nothing.
            Try
                objFlag = m_CollOptions(szValue)
            Catch ex As Exception
                objFlag = Nothing
            End Try
        End If
        If Not objFlag Is Nothing Then
            objFlags = New cGlobalFlags
            ' Find is given only a criteria string; on a hit the found row is edited, otherwise a
            ' row is appended with the group and bit numbers filled in.
            If objFlags.Find("FlagNo=" & objFlag.FlagNo & " AND FlagBit=" & objFlag.BitNo, False) Then
                objFlags.Edit()
            Else
                objFlags.AddNew()
                objFlags.Fields("FlagNo") = objFlag.FlagNo
                objFlags.Fields("FlagBit") = objFlag.BitNo
            End If
            objFlags.Fields("FlagValue") = bVal
            ' Skipping Update when nothing changed avoids a write and still reports success.
            If objFlags.DataHasChanged Then
                bRtn = objFlags.Update
            Else
                bRtn = True
            End If
            ' The cached value is set even when the Update fails, so the cache can then differ
            ' from the table until the next Cache.
            objFlag.Value = bVal
            objFlags.Close()
        End If
        Return bRtn
    End Function

    ''' <summary>
    ''' Tells whether the table holds a row for the flag, whatever its value; the enum value is
    ''' turned into FlagNo and FlagBit through the cache as in UpdateFlag. Returns False for an enum
    ''' value with no cache entry.
    ''' </summary>
    Public Function DoesFlagRecordExist(ByVal eFlag As eFlagOptions) As Boolean
        Dim bRtn As Boolean
        Dim szValue As String
        Dim objFlag As cFlagBit = Nothing

        szValue = CStr(CInt(eFlag))
        If m_CollOptions Is Nothing Then
            Dim objCache As New cGlobalFlags
            objCache.Cache()
        End If
        If Not m_CollOptions Is Nothing Then
            Try
                objFlag = m_CollOptions(szValue)
            Catch ex As Exception
                objFlag = Nothing
            End Try
        End If
        If Not objFlag Is Nothing Then
            ' Close runs only inside this branch, after the Find; when the flag has no cache entry
            ' nothing was opened.
            bRtn = Me.Find("FlagNo=" & objFlag.FlagNo & " AND FlagBit=" & objFlag.BitNo, False)
            Me.Close()
        End If
        Return bRtn
    End Function

    ''' <summary>
    ''' Builds the flag definitions once per process: each group added to m_CollFlags, followed by
    ''' its bits added to m_CollOptions with the eFlagOptions value as the key. Every value starts
    ''' False until Cache reads the table. Keys must be unique, because Collection.Add throws on a
    ''' duplicate key and the rest of the list would not be added.
    ''' </summary>
    Private Shared Sub InitFlags()
        If m_CollFlags Is Nothing Then
            m_CollFlags = New Collection
            m_CollOptions = New Collection
            'Bills
            m_CollFlags.Add(New cFlagOption(1, "Bill Numbers"))
            m_CollOptions.Add(New cFlagBit(1, 1, "Auto Assign Bill To Clerk", False), CStr(1))
            m_CollOptions.Add(New cFlagBit(1, 2, "Auto Assign Bill To Table", False), CStr(2))
            m_CollOptions.Add(New cFlagBit(1, 3, "Print Bill Number On KP", False), CStr(8))
            m_CollOptions.Add(New cFlagBit(1, 4, "Print Bill Number On Bills", False), CStr(9))
            m_CollOptions.Add(New cFlagBit(1, 5, "Print Bill Number On Receipt", False), CStr(10))
            m_CollOptions.Add(New cFlagBit(1, 6, "Auto Assign Bill To Tab", False), CStr(28))
            m_CollOptions.Add(New cFlagBit(1, 7, "Bill Numbers Double Height", False), CStr(53))
            m_CollOptions.Add(New cFlagBit(1, 8, "Use Bill Sequence To Map Printers", False), CStr(110))
            m_CollOptions.Add(New cFlagBit(1, 9, "Show Service Charge Separate On Bills", False), CStr(139))
            m_CollOptions.Add(New cFlagBit(1, 10, "Bill Number From Master Terminal", False), CStr(150))
            'Print Flags 1
            m_CollFlags.Add(New cFlagOption(2, "Print Flags 1"))
            ' Bit 6 is not defined in this group; positions are kept only by the numbers written
            ' here, not by the order of the calls.
            m_CollOptions.Add(New cFlagBit(2, 1, "Print Header On Receipt", False), CStr(3))
            m_CollOptions.Add(New cFlagBit(2, 2, "Print Advert On Receipt", False), CStr(4))
            m_CollOptions.Add(New cFlagBit(2, 3, "Print Footer On Receipt", False), CStr(5))
            m_CollOptions.Add(New cFlagBit(2, 4, "Print VatCode On Receipt", False), CStr(6))
            m_CollOptions.Add(New cFlagBit(2, 5, "Consolidate Receipt", False), CStr(7))
            m_CollOptions.Add(New cFlagBit(2, 7, "Store And Send On Clerk Logoff - Tables", False), CStr(21))
            m_CollOptions.Add(New cFlagBit(2, 8, "Store And Send On Clerk Logoff - Tabs", False), CStr(29))
            m_CollOptions.Add(New cFlagBit(2, 9, "Compulsory Receipt - If KP Item", False), CStr(30))
            m_CollOptions.Add(New cFlagBit(2, 10, "Compulsory Receipt - If Table", False), CStr(31))
            m_CollOptions.Add(New cFlagBit(2, 11, "Compulsory Receipt - If Tab", False), CStr(32))
            m_CollOptions.Add(New cFlagBit(2, 12, "No Loyalty Statement If No Points Gained/Used", False), CStr(33))
            m_CollOptions.Add(New cFlagBit(2, 13, "KP Corrections And Refunds Show In Red", False), CStr(36))
            m_CollOptions.Add(New cFlagBit(2, 14, "Use Track Created Clerk Name", False), CStr(37))
            m_CollOptions.Add(New cFlagBit(2, 15, "No Loyalty Statement On Receipt", False), CStr(38))
            m_CollOptions.Add(New cFlagBit(2, 16, "No Loyalty Value On Receipt", False), CStr(66))
            'Print Flags 2
            m_CollFlags.Add(New cFlagOption(13, "Print Flags 2"))
            m_CollOptions.Add(New cFlagBit(13, 1, "Dont Print Blank Address Lines", False), CStr(45))
            m_CollOptions.Add(New cFlagBit(13, 2, "Dont Print Blank Advert Lines", False), CStr(43))
            m_CollOptions.Add(New cFlagBit(13, 3, "Dont Print Blank Footer 1 Lines", False), CStr(44))
            m_CollOptions.Add(New cFlagBit(13, 4, "Table Number Prints Red On KP", False), CStr(46))
            m_CollOptions.Add(New cFlagBit(13, 5, "KP Items DBL Height", False), CStr(47))
            m_CollOptions.Add(New cFlagBit(13, 6, "Send Refunds To KP", False), CStr(48))
            m_CollOptions.Add(New cFlagBit(13, 7, "Only Print KP Qty > 1", False), CStr(50))
            m_CollOptions.Add(New cFlagBit(13, 8, "KP Items Print In Red", False), CStr(55))
            m_CollOptions.Add(New cFlagBit(13, 9, "KP Items Print In Bold", False), CStr(56))
            m_CollOptions.Add(New cFlagBit(13, 10, "KP Items DBL Width", False), CStr(57))
            m_CollOptions.Add(New cFlagBit(13, 11, "KP Condiment Items DBL Height", False), CStr(62))
            m_CollOptions.Add(New cFlagBit(13, 12, "KP Condiment Items Print In Red", False), CStr(59))
            m_CollOptions.Add(New cFlagBit(13, 13, "KP Condiment Items Print In Bold", False), CStr(60))
            m_CollOptions.Add(New cFlagBit(13, 14, "KP Condiment Items DBL Width", False), CStr(61))
            m_CollOptions.Add(New cFlagBit(13, 15, "Only Print KP Condiment Qty > 1", False), CStr(64))
            m_CollOptions.Add(New cFlagBit(13, 16, "Dont Send To KP On Sale Finalized", False), CStr(67))
            'Print Flags 3
            m_CollFlags.Add(New cFlagOption(15, "Print Flags 3"))
            m_CollOptions.Add(New cFlagBit(15, 1, "Print Your Server Is On Receipt", False), CStr(75))
            m_CollOptions.Add(New cFlagBit(15, 2, "Only Send To KP When Table", False), CStr(81))
            m_CollOptions.Add(New cFlagBit(15, 3, "Only Send To KP When Tab", False), CStr(82))
            m_CollOptions.Add(New cFlagBit(15, 4, "Only Send To KP When Clerk", False), CStr(83))
            m_CollOptions.Add(New cFlagBit(15, 5, "Print Header On Bills", False), CStr(96))
            m_CollOptions.Add(New cFlagBit(15, 6, "Print Advert On Bills", False), CStr(97))
            m_CollOptions.Add(New cFlagBit(15, 7, "Print Footer On Bills", False), CStr(98))
            m_CollOptions.Add(New cFlagBit(15, 8, "Dont Print Move Table To Kitchen Printers", False), CStr(102))
            m_CollOptions.Add(New cFlagBit(15, 9, "TrackType And Covers On Same Line", False), CStr(111))
            m_CollOptions.Add(New cFlagBit(15, 10, "Main SubTotal After Other Currency", False), CStr(119))
            m_CollOptions.Add(New cFlagBit(15, 11, "Print Footer2 On Receipt", False), CStr(122))
            m_CollOptions.Add(New cFlagBit(15, 12, "Print Footer2 On Bills", False), CStr(123))
            m_CollOptions.Add(New cFlagBit(15, 13, "Dont Print Blank Footer 2 Lines", False), CStr(125))
            m_CollOptions.Add(New cFlagBit(15, 14, "Print Covers In Red", False), CStr(126))
            m_CollOptions.Add(New cFlagBit(15, 15, "Cashback Prints Extra Receipt", False), CStr(136))
            m_CollOptions.Add(New cFlagBit(15, 16, "Print TrackName On Bills/Receipt", False), CStr(137))
            'Tracking
            m_CollFlags.Add(New cFlagOption(3, "Tracking"))
            m_CollOptions.Add(New cFlagBit(3, 1, "Clerks Float In Location Only", False), CStr(12))
            m_CollOptions.Add(New cFlagBit(3, 2, "Tables Float In Location Only", False), CStr(14))
            m_CollOptions.Add(New cFlagBit(3, 3, "Tabs Float In Location Only", False), CStr(22))
            m_CollOptions.Add(New cFlagBit(3, 4, "Remove Table Hold When Opened", False), CStr(52))
            m_CollOptions.Add(New cFlagBit(3, 5, "Transaction Number Does Not Reset", False), CStr(94))
            m_CollOptions.Add(New cFlagBit(3, 6, "Disable Remote Logoff Clerk", False), CStr(141))
            m_CollOptions.Add(New cFlagBit(3, 7, "Release Clerk Lock On Logoff For Tables", False), CStr(159))
            m_CollOptions.Add(New cFlagBit(3, 8, "Release Clerk Lock On Logoff For Tabs", False), CStr(160))
            'Internet
            m_CollFlags.Add(New cFlagOption(5, "Internet"))
            ' As in group 2, bit 6 of this group has no entry.
            m_CollOptions.Add(New cFlagBit(5, 1, "Send Transactions To RenvaDex", False), CStr(17))
            m_CollOptions.Add(New cFlagBit(5, 2, "Update Time From TimeServer", False), CStr(93))
            m_CollOptions.Add(New cFlagBit(5, 3, "Allow Clerk SwipeCode Update From BackOffice", False), CStr(108))
            m_CollOptions.Add(New cFlagBit(5, 4, "Allow Terminal Restriction Update From BackOffice", False), CStr(112))
            m_CollOptions.Add(New cFlagBit(5, 5, "Check WindowsUpdate @ EOD", False), CStr(177))
            m_CollOptions.Add(New cFlagBit(5, 7, "Enable TLS1.2", False), CStr(175))
            m_CollOptions.Add(New cFlagBit(5, 8, "Disable KeepAlive On WebServices", False), CStr(127))
            m_CollOptions.Add(New cFlagBit(5, 9, "Send Data In Chunks On WebServices", False), CStr(131))
            m_CollOptions.Add(New cFlagBit(5, 10, "Allow Clerk Dallas Update From BackOffice", False), CStr(134))
            m_CollOptions.Add(New cFlagBit(5, 11, "Ignore SSL Errors", False), CStr(135))
            m_CollOptions.Add(New cFlagBit(5, 12, "Sales By Transaction", False), CStr(147))
            m_CollOptions.Add(New cFlagBit(5, 13, "Open Tracks Sent RealTime", False), CStr(148))
            m_CollOptions.Add(New cFlagBit(5, 14, "Update Foreign Currencies", False), CStr(155))
            m_CollOptions.Add(New cFlagBit(5, 15, "Ignore Expect100Continue", False), CStr(164))
            'Scanning
            m_CollFlags.Add(New cFlagOption(6, "Scanning"))
            m_CollOptions.Add(New cFlagBit(6, 1, "Use Plu If Barcode Not Found", False), CStr(18))
            m_CollOptions.Add(New cFlagBit(6, 2, "Disable Direct Loyalty Swipe", False), CStr(20))
            m_CollOptions.Add(New cFlagBit(6, 3, "Loyalty - Ignore Leading Zeros", False), CStr(58))
            m_CollOptions.Add(New cFlagBit(6, 4, "Loyalty - Auto Add Card If Not Found", False), CStr(74))
            m_CollOptions.Add(New cFlagBit(6, 5, "Loyalty - Always Show Confirmation Popup", False), CStr(80))
            m_CollOptions.Add(New cFlagBit(6, 6, "Loyalty - Allow Multiple Cards In Transaction", False), CStr(85))
            m_CollOptions.Add(New cFlagBit(6, 7, "Prompt AddNew Plu On Barcode Not Found", False), CStr(107))
            m_CollOptions.Add(New cFlagBit(6, 8, "Disable Loyalty Keyed Entry", False), CStr(120))
            m_CollOptions.Add(New cFlagBit(6, 9, "Allow Not Signed On Loyalty", False), CStr(129))
            'Network
            m_CollFlags.Add(New cFlagOption(7, "Network"))
            m_CollOptions.Add(New cFlagBit(7, 1, "Dont Broadcast UDP", False), CStr(19))
            m_CollOptions.Add(New cFlagBit(7, 2, "Broadcast Sales", False), CStr(23))
            m_CollOptions.Add(New cFlagBit(7, 3, "CountDown In Location Only", False), CStr(91))
            m_CollOptions.Add(New cFlagBit(7, 4, "CountDown Use TCP/IP", False), CStr(184))
            'Dallas Keys
            m_CollFlags.Add(New cFlagOption(8, "Dallas Keys"))
            m_CollOptions.Add(New cFlagBit(8, 1, "Dallas Key Remove Stays Signed On", False), CStr(24))
            'Tax 
            m_CollFlags.Add(New cFlagOption(9, "Tax"))
            m_CollOptions.Add(New cFlagBit(9, 1, "Tax Calculated On Adjusted Value", False), CStr(25))
            m_CollOptions.Add(New cFlagBit(9, 2, "Use Simple Tax System", False), CStr(95))
            m_CollOptions.Add(New cFlagBit(9, 3, "Use Tax Rounding On Each PLU", False), CStr(106))
            'Compulsions
            m_CollFlags.Add(New cFlagOption(10, "Compulsions"))
            m_CollOptions.Add(New cFlagBit(10, 1, "Compulsions At End", False), CStr(26))
            m_CollOptions.Add(New cFlagBit(10, 2, "Track Number Compulsions  - Only Check Items Not Sent To KP", False), CStr(35))
            'View Options 1
            m_CollFlags.Add(New cFlagOption(11, "View Options 1"))
            m_CollOptions.Add(New cFlagBit(11, 1, "Hide Running Totals When In Sales Mode", False), CStr(34))
            m_CollOptions.Add(New cFlagBit(11, 2, "Show Change Dialog", False), CStr(39))
            m_CollOptions.Add(New cFlagBit(11, 3, "Use Standard Condiment Bar", False), CStr(42))
            m_CollOptions.Add(New cFlagBit(11, 4, "No Loyalty Statement On Journal", False), CStr(51))
            m_CollOptions.Add(New cFlagBit(11, 5, "Disable Not Signed On Box", False), CStr(68))
            m_CollOptions.Add(New cFlagBit(11, 6, "Show Track Name On Table Plan", False), CStr(70))
            m_CollOptions.Add(New cFlagBit(11, 7, "Dont Auto Select Last Item In Journal", False), CStr(76))
            m_CollOptions.Add(New cFlagBit(11, 8, "Mark Adjusted Items On Journal", False), CStr(86))
            m_CollOptions.Add(New cFlagBit(11, 9, "Swipe Only On Gift Card Sale", False), CStr(87))
            m_CollOptions.Add(New cFlagBit(11, 10, "Dont Show Currency Symbol On Items", False), CStr(92))
            m_CollOptions.Add(New cFlagBit(11, 11, "Engineer Code Display Disabled", False), CStr(99))
            m_CollOptions.Add(New cFlagBit(11, 12, "Show Small TableNo On Table Plan", False), CStr(117))
            m_CollOptions.Add(New cFlagBit(11, 13, "No Customer Info On Rear Display", False), CStr(149))
            m_CollOptions.Add(New cFlagBit(11, 14, "Use New Menu Buttons", False), CStr(173))
            m_CollOptions.Add(New cFlagBit(11, 15, "Show Prices On Keyboard", False), CStr(174))
            m_CollOptions.Add(New cFlagBit(11, 16, "Show KP Preview", False), CStr(179))
            'Control 1
            m_CollFlags.Add(New cFlagOption(12, "Control Options 1"))
            m_CollOptions.Add(New cFlagBit(12, 1, "Use System Price Level If Zero Price", False), CStr(40))
            m_CollOptions.Add(New cFlagBit(12, 2, "Auto Use Remaining Loyalty Balance", False), CStr(41))
            m_CollOptions.Add(New cFlagBit(12, 3, "Employee Points Redemption By Item", False), CStr(84))
            m_CollOptions.Add(New cFlagBit(12, 4, "Adjustments Calc On Individual Bill Split", False), CStr(69))
            m_CollOptions.Add(New cFlagBit(12, 5, "Dont Allow Payment If No Items Sold", False), CStr(72))
            m_CollOptions.Add(New cFlagBit(12, 6, "Gift Card Swipe Redeem In Payment Mode Only", False), CStr(78))
            m_CollOptions.Add(New cFlagBit(12, 7, "Reset Cash Declaration Before Entry", False), CStr(79))
            m_CollOptions.Add(New cFlagBit(12, 8, "Default Covers To 1 If Not Specified", False), CStr(88))
            m_CollOptions.Add(New cFlagBit(12, 9, "Show Bill Printed Continue Message", False), CStr(89))
            m_CollOptions.Add(New cFlagBit(12, 10, "Show Covers Confirmation Message", False), CStr(90))
            m_CollOptions.Add(New cFlagBit(12, 11, "Use Normal Prices Instead Of Condiment Prices", False), CStr(101))
            m_CollOptions.Add(New cFlagBit(12, 12, "Run CheckDisk At End Of Day", False), CStr(118))
            m_CollOptions.Add(New cFlagBit(12, 13, "Reboot Pos At End Of Day", False), CStr(121))
            m_CollOptions.Add(New cFlagBit(12, 14, "Allow Multi Mag Rules", False), CStr(128))
            m_CollOptions.Add(New cFlagBit(12, 15, "Reset Clerk Restrictions At EOD", False), CStr(130))
            m_CollOptions.Add(New cFlagBit(12, 16, "Reset PLU Disabled At EOD", False), CStr(158))
            'Control 2
            m_CollFlags.Add(New cFlagOption(20, "Control Options 2"))
            ' Keys here are not in ascending order; e.g. bit 6 is key 109, so an entry's key has
            ' to be looked up from this list, not worked out.
            m_CollOptions.Add(New cFlagBit(20, 1, "ByPass Not Signed On Warning", False), CStr(161))
            m_CollOptions.Add(New cFlagBit(20, 2, "Ignore Allow Zero Price If Use System Price Level", False), CStr(166))
            m_CollOptions.Add(New cFlagBit(20, 3, "Remove Covers On Zero Value Transaction", False), CStr(170))
            m_CollOptions.Add(New cFlagBit(20, 4, "Ignore Numeric Entry On Clerk Login", False), CStr(172))
            m_CollOptions.Add(New cFlagBit(20, 5, "Prevent Merge/Transfer When Opening Tables", False), CStr(178))
            m_CollOptions.Add(New cFlagBit(20, 6, "Prevent Negative Sale After ErrorCorrect", False), CStr(109))
            m_CollOptions.Add(New cFlagBit(20, 7, "Allow Finalise Sale On PrePay", False), CStr(182))
            m_CollOptions.Add(New cFlagBit(20, 8, "Sessions From Till", False), CStr(186))
            m_CollOptions.Add(New cFlagBit(20, 9, "Complete Zero Transactions At EOD", False), CStr(189))
            m_CollOptions.Add(New cFlagBit(20, 10, "Swipe Only On Gift Card Redemption", False), CStr(191))
            m_CollOptions.Add(New cFlagBit(20, 11, "Check 'Allow Zero Price' Flag On PLU For Condiments", False), CStr(192))
            m_CollOptions.Add(New cFlagBit(20, 12, "Restart BioMetric At EOD", False), CStr(193))
            m_CollOptions.Add(New cFlagBit(20, 13, "Open Cash Drawer On Partial Tender", False), CStr(195))
            m_CollOptions.Add(New cFlagBit(20, 14, "Function 63 - Keyboard Back - Jump to previous Keyboard", False), CStr(196))
            m_CollOptions.Add(New cFlagBit(20, 15, "Use PLU Stock Qty Advanced", False), CStr(200))
            'Reports
            m_CollFlags.Add(New cFlagOption(14, "Reports"))
            m_CollOptions.Add(New cFlagBit(14, 1, "Use Custom Cash Dec", False), CStr(54))
            m_CollOptions.Add(New cFlagBit(14, 2, "Dont Show Value On KVStats Report", False), CStr(63))
            m_CollOptions.Add(New cFlagBit(14, 3, "Time Zoned Reports By Transaction", False), CStr(71))
            m_CollOptions.Add(New cFlagBit(14, 4, "GT2 Resets At EOD", False), CStr(77))
            'Rooms
            m_CollFlags.Add(New cFlagOption(16, "Rooms", True))
            m_CollOptions.Add(New cFlagBit(16, 1, "Dont Post Zero Value Items", False), CStr(100))
            m_CollOptions.Add(New cFlagBit(16, 2, "Alpha Room Numbers", False), CStr(124))
            ' Key 132 keeps its row position and bit even though its text marks it as unused, so
            ' existing table rows for group 16 bit 3 still load into it.
            m_CollOptions.Add(New cFlagBit(16, 3, "NOT USED", False), CStr(132))
            m_CollOptions.Add(New cFlagBit(16, 4, "Show GuestList For Room Selection", False), CStr(152))
            m_CollOptions.Add(New cFlagBit(16, 5, "Post RezLynx Data Grouped", False), CStr(169))
            m_CollOptions.Add(New cFlagBit(16, 6, "Confirm Room With Signature", False), CStr(181))
            'Ledgers  / Deposits / Vouchers
            m_CollFlags.Add(New cFlagOption(17, "Ledgers And Deposits"))
            m_CollOptions.Add(New cFlagBit(17, 1, "Allow Add New Ledger Customer", False), CStr(103))
            m_CollOptions.Add(New cFlagBit(17, 2, "Allow Add New Ledger", False), CStr(104))
            m_CollOptions.Add(New cFlagBit(17, 3, "Allow Add New Deposit", False), CStr(105))
            m_CollOptions.Add(New cFlagBit(17, 4, "Filter Customer By Location", False), CStr(113))
            m_CollOptions.Add(New cFlagBit(17, 5, "Allow Add New Deposit Customer", False), CStr(165))
            m_CollOptions.Add(New cFlagBit(17, 6, "Ledger By Customer No", False), CStr(168))
            m_CollOptions.Add(New cFlagBit(17, 7, "Hide Values On Ledger List", False), CStr(201))
            'GiftCards
            m_CollFlags.Add(New cFlagOption(18, "GiftCards"))
            m_CollOptions.Add(New cFlagBit(18, 1, "Dont Prompt For Issue Reason", False), CStr(133))
            'Print Flags 4
            m_CollFlags.Add(New cFlagOption(19, "Print Flags 4"))
            m_CollOptions.Add(New cFlagBit(19, 1, "Prompt For Receipt", False), CStr(138))
            m_CollOptions.Add(New cFlagBit(19, 2, "Print Logo On EFT Receipt", False), CStr(140))
            m_CollOptions.Add(New cFlagBit(19, 3, "Print Loyalty Scheme Not Used On Bill", False), CStr(142))
            m_CollOptions.Add(New cFlagBit(19, 4, "Always Print Loyalty Activation Info", False), CStr(143))
            m_CollOptions.Add(New cFlagBit(19, 5, "Table/Tab Info Bold On Receipt", False), CStr(144))
            m_CollOptions.Add(New cFlagBit(19, 6, "Table/Tab Info DblWidth On Receipt", False), CStr(145))
            m_CollOptions.Add(New cFlagBit(19, 7, "Show Service Charge Separate On Receipt", False), CStr(146))
            m_CollOptions.Add(New cFlagBit(19, 8, "Condiment Qty Is Actual Qty Of Condiment", False), CStr(151))
            m_CollOptions.Add(New cFlagBit(19, 9, "Consolidate Condiments On KP", False), CStr(153))
            m_CollOptions.Add(New cFlagBit(19, 10, "No Subtotal On Grouping For Receipts/Bills", False), CStr(154))
            m_CollOptions.Add(New cFlagBit(19, 11, "Print KP Headers On Footer", False), CStr(156))
            m_CollOptions.Add(New cFlagBit(19, 12, "Show Currency Conversions On Receipt", False), CStr(157))
            m_CollOptions.Add(New cFlagBit(19, 13, "Print Covers On Receipt", False), CStr(162))
            m_CollOptions.Add(New cFlagBit(19, 14, "Print Covers On Bills", False), CStr(163))
            m_CollOptions.Add(New cFlagBit(19, 15, "Print Table Description Instead Of Number", False), CStr(116))
            m_CollOptions.Add(New cFlagBit(19, 16, "Print Receipt Barcode", False), CStr(114))
            'Print Flags 5
            m_CollFlags.Add(New cFlagOption(21, "Print Flags 5"))
            m_CollOptions.Add(New cFlagBit(21, 1, "Print Ticket Counter On Labels", False), CStr(176))
            m_CollOptions.Add(New cFlagBit(21, 2, "Send Wastage To KPs / KVs", False), CStr(115))
            m_CollOptions.Add(New cFlagBit(21, 3, "Consolidate Condiments On Receipt", False), CStr(183))
            m_CollOptions.Add(New cFlagBit(21, 4, "Hide WebOrder Customer Name On Receipt", False), CStr(187))
            m_CollOptions.Add(New cFlagBit(21, 5, "Hide WebOrder Phone Number On Receipt", False), CStr(188))
            m_CollOptions.Add(New cFlagBit(21, 6, "Hide WebOrder Number On Receipt", False), CStr(190))
            m_CollOptions.Add(New cFlagBit(21, 7, "Use EFT Receipt Text", False), CStr(194))
            m_CollOptions.Add(New cFlagBit(21, 8, "Dont Print Clerk Name On Receipts", False), CStr(197))
            m_CollOptions.Add(New cFlagBit(21, 9, "Make Condiments In Different PrintGroups Main Items", False), CStr(198))
            m_CollOptions.Add(New cFlagBit(21, 10, "WebOrder Address Print DblWidth Bold", False), CStr(199))
            'KV
            m_CollFlags.Add(New cFlagOption(22, "Kitchen Video"))
            m_CollOptions.Add(New cFlagBit(22, 1, "KV Real Time", False), CStr(180))
            'View Options 2
            m_CollFlags.Add(New cFlagOption(23, "View Options 2"))
            m_CollOptions.Add(New cFlagBit(23, 1, "Always Show Allergen Icons On Keys", False), CStr(185))
        End If
    End Sub

    ''' <summary>
    ''' Values are the text keys of m_CollOptions entries; gaps in the numbering are values with no
    ''' entry, and GetOption returns False for any value that has none. Values carrying a NotUsed_
    ''' prefix still have entries in group 16, so they load and save like the others.
    ''' </summary>
    Public Enum eFlagOptions
        AutoAssignBillsToClerks = 1
        AutoAssignBillsToTables = 2
        PrintHeaderOnReceipt = 3
        PrintAdvertTextOnReceipt = 4
        PrintFooter1OnRecipet = 5
        PrintVatCodeOnRecipet = 6
        ConsolidateReceipt = 7
        PrintBillNoOnKP = 8
        PrintBillNoOnBills = 9
        PrintBillNoOnReceipt = 10
        ClerksFloatLocationOnly = 12
        TablesFloatLocationOnly = 14
        SendTransactionsViaInternet = 17
        UsePluIfBarcodeNotFound = 18
        DontBroadcastUDP = 19
        DisableDirectLoyaltySwipe = 20
        StoreSendOnLogoffForTables = 21
        TabsFloatLocationOnly = 22
        BroadCastSales = 23
        DallasKeyRemoveStaysSignon = 24
        TaxCalcOnAdjustedValue = 25
        CompulsionsAtEnd = 26
        AutoAssignBillsToTabs = 28
        StoreSendOnLogoffForTabs = 29
        AlwaysPrintReceiptIfKPItem = 30
        AlwaysPrintReceiptIfTable = 31
        AlwaysPrintReceiptIfTab = 32
        NoLoyaltyStatementIfNotRedeemed = 33
        HideRunningTotalsDuringSalesMode = 34
        TrackNumberCompulsionOnNoneKPSentItems = 35
        KPCorrectionsAndRefundsShowInRed = 36
        UseTrackCreatedClerkNameForBillsReceipt = 37
        NoLoyaltyStatementOnReceipt = 38
        ShowChangeDialog = 39
        UseSystemPriceLevelIfZeroPrice = 40
        AutoUseRemainingBalanceOnLoyalty = 41
        StandardCondimentBar = 42
        DontPrintBlankAdvertLines = 43
        DontPrintBlankFooter1Lines = 44
        DontPrintBlankAddressLines = 45
        TableNumberPrintsRedOnKP = 46
        KPItemsPrintDblHeight = 47
        SendRefundsToKP = 48
        OnlyPrintKPQtyGreaterThan1 = 50
        NoLoyaltyStatementOnJournal = 51
        RemoveTableHoldWhenOpened = 52
        BillNumberDoubleHeight = 53
        UseCustomCashDec = 54
        KPItemsPrintInRed = 55
        KPItemsPrintInBold = 56
        KPItemsPrintDblWidth = 57
        LoyaltyIgnoreLeadingZeros = 58
        KPItemsPrintInRedIfCondiment = 59
        KPItemsPrintInBoldIfCondiment = 60
        KPItemsPrintDblWidthIfCondiment = 61
        KPItemsPrintDblHeightIfCondiment = 62
        DontShowValueOnKVStatsReport = 63
        OnlyPrintKPCondimentQtyGreaterThan1 = 64
        LoyaltyHideValue = 66
        DontSendToKPOnFinalizeSale = 67
        DontShowNotSignedOnDialog = 68
        AdjustmentsCalcOnIndividualBillSplit = 69
        ShowTrackNameOnTablePlan = 70
        TimeZonedReportsByTransaction = 71
        DontAllowPaymentIfNoItemsSold = 72
        AutoAddLoyaltyIfCardNotFound = 74
        PrintYourServerIsOnReceipt = 75
        DontAutoSelectLastItemInJournal = 76
        GT2ResetsAtEndOfDay = 77
        GiftCardSwipeRedeemInPaymentMode = 78
        ResetCashDecBeforeEntry = 79
        AlwaysShowLoyaltyConfimation = 80
        OnlySendToKPsWhenTable = 81
        OnlySendToKPsWhenTab = 82
        OnlySendToKPsWhenClerk = 83
        EmployeePointsRedemptionByItem = 84
        AllowMultipleLoyaltyCardSwipes = 85
        MarkAdjustedItemsOnJournal = 86
        SwipeOnlyOnGiftCardSale = 87
        DefaultCoversTo1IfNotSpecified = 88
        BillHasBeenPrintedContinueMessage = 89
        ShowCoversConfirmationMessage = 90
        CountDownInLocationOnly = 91
        DontShowCurrencySymbolOnItems = 92
        UpdateTimeFromTimeServers = 93
        TransactionNumberDoesNotReset = 94
        UseSimpleTaxSystem = 95
        PrintHeaderOnBills = 96
        PrintAdvertTextOnBills = 97
        PrintFooter1OnBills = 98
        EngineerCodeDisplayDisabled = 99
        NotUsed_DontPostZeroValueItemsToRooms = 100 'Moved to Rooms Flags
        UseNormalPricesInsteadOfCondimentPrices = 101
        DontPrintMoveTableToKitchenPrinters = 102
        LedgersAllowAddCustomer = 103
        LedgersDepositsAllowAddNewLedger = 104
        LedgersDepositsAllowAddNewDeposit = 105
        UseTaxRoundingOnEachPLU = 106
        PromptAddNewPluOnBarcodeNotFound = 107
        AllowClerkSwipeCodeUpdateFromBackOffice = 108
        PreventNegativeSaleAfterErrorCorrect = 109
        UseBillSequenceToMapPrinters = 110
        TrackTypeAndCoversPrintOnSameLine = 111
        AllowClerkTerminalRestrictionUpdateFromBackOffice = 112
        FilterCustomerByLocation = 113
        PrintReceiptBarcode = 114
        SendWastageToKPKV = 115
        PrintTableDescriptionNotNumber = 116
        ShowSmallTableNoOnTablePlan = 117
        RunCheckDiskAtEOD = 118
        MainSubtotalAfterOtherCurrency = 119
        DisableLoyaltyKeyedEntry = 120
        RebootTerminalAfterEOD = 121
        PrintFooter2OnRecipet = 122
        PrintFooter2OnBills = 123
        NotUsed_AlphaRoomNumbers = 124 'Moved to Rooms Flags
        DontPrintBlankFooter2Lines = 125
        PrintCoversInRed = 126
        DisableKeepAliveOnWebServices = 127
        AllowMultimagRules = 128
        AllowNotSignedOnLoyalty = 129
        ResetClerkRestrictionsAtEOD = 130
        SendDataInChunksOnWebServices = 131
        NotUsed_SendNonRoomsSalesToRoomSystem = 132
        DontPromptForGiftCardIssueReason = 133
        AllowClerkDallasUpdateFromBackOffice = 134
        IgnoreSSLErrors = 135
        CashBackPrintsExtraReceipt = 136
        PrintTrackNameOnBillsReceipt = 137
        PromptForReceipt = 138
        ShowServiceChargeSeparateOnBills = 139
        PrintLogoOnEFTReceipts = 140
        DisableRemoteLogoffClerk = 141
        PrintLoyaltyNotUsedSchemeOnBill = 142
        AlwaysPrintLoyaltyActivationInfo = 143
        TableDetailsBoldOnReceipt = 144
        TableDetailsDblWidthOnReceipt = 145
        ShowServiceChargeSeparateOnReceipts = 146
        SalesByTransaction = 147
        OpenTracksSentRealTime = 148
        NoCustomerInfoOnRearDisplay = 149
        BillNumberFromMasterTerminal = 150
        CondimentQtyIsActualQtyOfCondiment = 151
        NotUsed_ShowGuestListForRoomSelection = 152 'Moved to Rooms Flags
        ConsolidateCondimentsOnKP = 153
        NoSubTotalOnGroupsForReceiptsBills = 154
        UpdateForeignCurrencies = 155
        PrintKPHeadersOnFooter = 156
        ShowCurrencyConversionsOnReceipt = 157
        ResetPLUDisabledAtEOD = 158
        ReleaseClerkLockOnLogoffForTables = 159
        ReleaseClerkLockOnLogoffForTabs = 160
        ByPassShowNotSignedOnError = 161
        PrintCoversOnReceipt = 162
        PrintCoversOnBills = 163
        IgnoreExpect100Continue = 164
        DepositsAllowAddCustomer = 165
        IgnoreAllowZeroPriceIfUseSystemPriceLevel = 166
        LedgerByCustomerNo = 168
        NotUsed_PostRezDataGrouped = 169 'Moved to Rooms Flags
        RemoveCoversOnZeroValueTransaction = 170
        IgnoreNumericEntryOnClerkLogin = 172
        UseNewMenuButtons = 173
        ShowPricesOnKeyboard = 174
        EnableTLS12 = 175
        PrintTicketCounterOnLabels = 176
        CheckWindowsUpdateAtEOD = 177
        PreventMergeTransferWhenOpeningTable = 178
        ShowKPPreview = 179
        KVRealTime = 180
        NotUsed_ConfirmRoomWithSignature = 181
        AllowFinaliseSaleOnPrePay = 182
        ConsolidateCondimentsOnReceipt = 183
        CountDownUseTCPIP = 184
        ShowAllergenIconsOnKeys = 185
        SessionsFromTill = 186
        HideWebOrderCustomerNameOnReceipt = 187
        HideWebOrderPhoneNumberOnReceipt = 188
        CompleteZeroTransactionsAtEOD = 189
        HideWebOrderNumberOnReceipt = 190
        SwipeOnlyOnGiftCardRedemption = 191
        CheckAllowZeroPriceForCondiments = 192
        RestartBioMetricAtEOD = 193
        UseEFTReceiptText = 194
        OpenCashDrawerOnPartialTender = 195
        KeyboardBackJumpToPreviousKeyboard = 196
        DontPrintClerkNameOnReceipts = 197
        MakeCondimentsInDifferentPrintGroupsMainItems = 198
        WebAddressDblWidthBold = 199
        UsePLUStockQtyAdvanced = 200
        HideValuesOnLedgerList = 201

    End Enum

    ''' <summary>
    ''' Fixed value returned on every call; it does not read the flag cache.
    ''' </summary>
    Public Shared ReadOnly Property KeyboardCols() As Integer
        Get
            Return 6
        End Get
    End Property

    ''' <summary>
    ''' Fixed value returned on every call; it does not read the flag cache.
    ''' </summary>
    Public Shared ReadOnly Property FunctionCols() As Integer
        Get
            Return 2
        End Get
    End Property

    ''' <summary>
    ''' True once InitFlags has run, which any constructor does; it says nothing about whether
    ''' stored values have been loaded, which m_bOptionsLoaded tracks.
    ''' </summary>
    Public Shared ReadOnly Property OptionsInitalized() As Boolean
        Get
            If m_CollOptions Is Nothing Then
                Return False
            Else
                Return True
            End If
        End Get
    End Property

    ''' <summary>
    ''' Reloads every cached value from the table, first setting them all False; use this after
    ''' writes that bypass the cache, such as SetFlagBit.
    ''' </summary>
    Public Shared Sub ReCache()
        Dim objCache As New cGlobalFlags()
        objCache.Cache()
    End Sub
    ''' <summary>
    ''' Returns the cached cFlagBit for an option, not a copy-by-value, so setting its Value changes
    ''' the cache without touching the table. Returns Nothing for an enum value with no entry.
    ''' </summary>
    Public Function GetFlag(ByVal eOption As eFlagOptions) As cFlagBit
        Dim szValue As String
        Dim objFlagBit As cFlagBit = Nothing

        szValue = CStr(CInt(eOption))
        ' With m_CollOptions Nothing, Cache may already set m_bOptionsLoaded, in which case the
        ' second check does not reload.
        If m_CollOptions Is Nothing Then
            Dim objCache As New cGlobalFlags()
            objCache.Cache()
        End If
        ' Reloads when the last Cache could not open the table; while the open keeps failing every
        ' call pays for another attempt.
        If Not m_bOptionsLoaded Then
            Dim objCache As New cGlobalFlags()
            objCache.Cache()
        End If
        If Not m_CollOptions Is Nothing Then
            Try
                objFlagBit = m_CollOptions(szValue)
            Catch ex As Exception
                objFlagBit = Nothing
            End Try
        End If

        Return objFlagBit
    End Function

    ''' <summary>
    ''' The usual read path: a Boolean from the cache, with no query once the cache is loaded. An
    ''' enum value with no entry, or a flag with no stored row, reads as False.
    ''' </summary>
    Public Shared ReadOnly Property GetOption(ByVal eOption As eFlagOptions) As Boolean
        Get
            Dim szValue As String
            Dim objFlag As cFlagBit = Nothing

            ' CInt then CStr gives the text key, e.g. ShowKPPreview gives "179", the entry for
            ' group 11 bit 16.
            szValue = CStr(CInt(eOption))
            If m_CollOptions Is Nothing Then
                Dim objCache As New cGlobalFlags()
                objCache.Cache()
            End If
            If Not m_bOptionsLoaded Then
                Dim objCache As New cGlobalFlags()
                objCache.Cache()
            End If
            If Not m_CollOptions Is Nothing Then
                Try
                    objFlag = m_CollOptions(szValue)
                Catch ex As Exception
                    objFlag = Nothing
                End Try
            End If
            If objFlag Is Nothing Then
                Return False
            End If
            Return objFlag.Value
        End Get
    End Property
#End Region

#Region "Functions"
    ''' <summary>
    ''' Called by Cache for each row of the open recordset; copies that row's value into the cache
    ''' entry with the same group and bit.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        If m_CollOptions Is Nothing Then
            InitFlags()
        End If

        Try
            ' Any error reading or converting the row is swallowed, so one bad row does not stop
            ' Cache from reading the rest.
            UpdateCacheSetting(CInt(Me.LongValue("FlagNo")), CInt(Me.LongValue("FlagBit")), Me.BoolValue("FlagValue"))
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Finds the cache entry by scanning for FlagNo and BitNo rather than by key, because table
    ''' rows hold no enum value; e.g. FlagNo 13, FlagBit 5 and True sets the entry keyed "47". A row
    ''' matching no entry is ignored, and only the first match is changed.
    ''' </summary>
    Private Sub UpdateCacheSetting(ByVal iFlagNo As Integer, ByVal iFlagBit As Integer, ByVal bVal As Boolean)
        Dim objFlag As Object
        Dim objOption As cFlagBit

        Try
            If Not m_CollOptions Is Nothing Then
                ' The scan is linear over every definition, so each call costs up to the full list
                ' length.
                For Each objFlag In CType(m_CollOptions, Collection)
                    objOption = CType(objFlag, cFlagBit)
                    If Not objOption Is Nothing Then
                        If objOption.FlagNo = iFlagNo And objOption.BitNo = iFlagBit Then
                            objOption.Value = bVal
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the cached values: every value is set False, then each table row is applied in
    ''' turn, so a flag with no row reads False after loading.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_CollOptions Is Nothing Then
            InitFlags()
        End If
        ' Reset all the flags to false before caching
        If Not m_CollOptions Is Nothing Then
            Try
                ' Resetting first is what makes deleted rows read as False; without it a reload
                ' would keep values from before.
                For Each objFlag As cFlagBit In m_CollOptions
                    objFlag.Value = False
                Next
            Catch ex As Exception
            End Try
        End If

        ' Cleared before the query so a failed open leaves the cache marked not loaded.
        m_bOptionsLoaded = False
        If Me.Open("Select * From " & Me.TableName, True) Then
            Do Until Me.EOF
                Me.UpdateCache()
                Me.MoveNext()
            Loop
            ' Set only after the last row is read.
            m_bOptionsLoaded = True
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' Writes one row by group and bit numbers directly, adding it when none exists; the cache is
    ''' not changed. Returns False when the open or the update fails.
    ''' </summary>
    Public Function SetFlagBit(ByVal iFlagNo As Integer, ByVal iFlagBit As Integer, ByVal bSetVal As Boolean) As Boolean
        Dim bRtn As Boolean = False
        If Me.Open("Select * From GlobalFlags Where FlagNo=" & iFlagNo & " AND FlagBit=" & iFlagBit, False) Then

            If Me.EOF Then
                Me.AddNew()
                Me.Fields("FlagNo") = iFlagNo
                Me.Fields("FlagBit") = iFlagBit
            Else
                Me.Edit()
            End If

            Me.Fields("FlagValue") = bSetVal
            bRtn = Me.Update()
        End If
        Me.Close()
        Return bRtn
    End Function

    ''' <summary>
    ''' Reads one stored value straight from the table, bypassing the cache; a missing row gives
    ''' False.
    ''' </summary>
    Public Function GetFlagFromDataBase(ByVal iFlagNo As Integer, ByVal iFlagBit As Integer) As Boolean
        Dim bRtn As Boolean = False
        If Me.Find("FlagNo=" & iFlagNo & " AND FlagBit=" & iFlagBit, False) Then
            bRtn = Me.BoolValue("FlagValue")
        End If
        Me.Close()
        Return bRtn
    End Function

    ''' <summary>
    ''' Reads the check state of every second-level node of a tree built by BuildTree, where a group
    ''' node's Tag is FlagNo and a bit node's Tag is BitNo. With bCommitToDataBase each bit is
    ''' written to the table and the cache is left as is; otherwise only the cache is changed.
    ''' </summary>
    Public Sub SaveTree(ByVal objTree As CustomControl.TriStateTreeViewEx, bCommitToDataBase As Boolean)
        Dim objChildNode As TreeNode
        Dim objParentNode As TreeNode
        Dim bChecked As Boolean

        For Each objParentNode In objTree.Nodes
            For Each objChildNode In objParentNode.Nodes
                ' Only the Checked state counts as True; any other tri-state value stores False.
                If objTree.GetTreeNodeState(objChildNode) = CustomControl.CheckBoxState.Checked Then
                    bChecked = True
                Else
                    bChecked = False
                End If
                If bCommitToDataBase Then
                    ' Each bit does its own Find, Update and Close, so one call runs a separate
                    ' query per tree node.
                    If Me.Find("FlagNo=" & objParentNode.Tag & " AND FlagBit=" & objChildNode.Tag, False) Then
                        Me.Edit()
                    Else
                        Me.AddNew()
                        Me.Fields("FlagNo") = objParentNode.Tag
                        Me.Fields("FlagBit") = objChildNode.Tag
                    End If
                    Me.Fields("FlagValue") = bChecked
                    Me.Update()
                    Me.Close()
                Else
                    ' The node Tags are passed to Integer parameters and converted on the call.
                    Me.UpdateCacheSetting(objParentNode.Tag, objChildNode.Tag, bChecked)
                End If
            Next
        Next
    End Sub
    ''' <summary>
    ''' Fills the tree with one node per non-hidden group, in m_CollFlags order, with one child per
    ''' bit of that group, checked from the cached value. Clears any nodes already present first.
    ''' </summary>
    Public Shared Sub BuildTree(objTree As CustomControl.TriStateTreeViewEx)
        Dim objFlagGroup As cFlagOption
        Dim objFlagBit As cFlagBit
        Dim objParentNode As TreeNode
        Dim i As Integer
        Dim bFirstChild As Boolean

        If m_CollOptions Is Nothing Then
            InitFlags()
        End If

        ' BeginUpdate and EndUpdate bracket the rebuild so the control does not redraw for each
        ' added node.
        objTree.BeginUpdate()
        objTree.Nodes.Clear()
        If Not m_CollFlags Is Nothing Then
            objParentNode = Nothing

            'Add the flags under the node of their section
            For Each objFlagGroup In m_CollFlags
                If Not objFlagGroup.SectionHidden Then
                    bFirstChild = True
                    ' The Integer loop index gives positional access, so bits appear in the order
                    ' InitFlags added them; every definition is scanned for each group.
                    For i = 1 To m_CollOptions.Count
                        objFlagBit = m_CollOptions(i)
                        If objFlagBit.FlagNo = objFlagGroup.FlagNo Then
                            ' The group node is created only when a first matching bit is found,
                            ' so a group with no bits gets no node.
                            If bFirstChild Then
                                ' The group number is put in the node's Tag, where SaveTree reads
                                ' it back as FlagNo.
                                objParentNode = objTree.AddTreeNode(objTree.Nodes, objFlagGroup.Description, 0, CustomControl.CheckBoxState.None, objFlagGroup.FlagNo)
                                bFirstChild = False
                            End If
                            If Not objParentNode Is Nothing Then
                                ' The bit number is put in the child node's Tag, where SaveTree
                                ' reads it back as FlagBit; the node starts Unchecked and then
                                ' takes the cached value.
                                objTree.AddTreeNode(objParentNode.Nodes, objFlagBit.Description, 0, CustomControl.CheckBoxState.Unchecked, objFlagBit.BitNo).Checked = objFlagBit.Value
                            End If
                        End If
                    Next
                End If
            Next
        End If
        ' Every group is expanded so all bits are visible straight away.
        objTree.ExpandAll()
        objTree.EndUpdate()
    End Sub
#End Region

End Class
