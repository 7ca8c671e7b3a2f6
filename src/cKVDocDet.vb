' Models one detail line of a KV document as cKVDocDetRec, filled field by field from a delimited
' text packet by DecodePacket. A main line holds a list of condiment lines, added through
' AddCondimentItem and matched by line number. Several derived values fold that list in: total
' cooking time, the combined descriptions, the consolidation key and the shared display start
' time. The record is also its own IComparer, so a spare instance with SortOrder set can sort
' lists of records by display start, cooking time or offset, while the formatting flags are
' decoded again from m_lFlags1 on every property read.
Option Explicit On

Imports EposDatabase.cKVDocHead.cKVDocHeadRec
Imports System.Collections
Imports System.Drawing

''' <summary>
''' The outer class declares nothing besides the nested record type, so callers refer to the record
''' as cKVDocDet.cKVDocDetRec.
''' </summary>
Public Class cKVDocDet

    ''' <summary>
    ''' Serves both as the data record, whose public fields DecodePacket and callers write directly,
    ''' and as a comparer whose behaviour depends only on its own SortOrder.
    ''' </summary>
    Public Class cKVDocDetRec
        Implements IComparer

        ''' <summary>
        ''' Read only by Compare on the instance used as the comparer. Its default of 0 matches no
        ''' eSortOrder member, so a comparer whose SortOrder was never set falls through to the Case
        ''' Else offset ordering.
        ''' </summary>
        Private m_eSortOrder As eSortOrder
        Public m_lKVDocID As Long
        Public m_lLineNum As Long
        ''' <summary>
        ''' Line number of the main item this line belongs to; any value greater than 0 makes the
        ''' line a condiment (see CondimentItem and LinkedLineKey).
        ''' </summary>
        Public m_lMainItemLineNo As Long
        Public m_lCourseItemLineNo As Long
        Public m_objForeColor As Drawing.Color
        Public m_objBackColor As Drawing.Color
        Public m_iSeatNo As Integer
        Public m_eLineType As eLineType
        ''' <summary>
        ''' Drives the two offset sort orders and the default ordering in Compare, and forms part of
        ''' ConsolidateKey for both main lines and condiments.
        ''' </summary>
        Public m_lLineOffset As Long    'number order
        Public m_ePacketSource As ePacketSource
        Public m_eCourseStatus As eNumCourseStatus
        Public m_eLastCompletedCourseStatus As eNumCourseStatus
        Public m_lPriceLevel As Long
        Public m_lKPCat As Long
        Public m_lModifier As Long
        Public m_bErrorCorrected As Boolean
        Public m_lTextColour As Long
        Public m_szColText1 As String                   'qty
        Public m_dQty As Double                         'qty
        ''' <summary>
        ''' Sub-position within a quantity group; part of both LineKey and LinkedLineKey, so a main
        ''' line and its condiments line up on line number and sub-position together.
        ''' </summary>
        Public m_iQtySubPos As Integer
        ''' <summary>
        ''' Zero-padded to three digits in DocIDAndLineSeq.
        ''' </summary>
        Public m_iLineSeq As Integer                    'Position within qty group
        Public m_szColText2 As String                   'description
        Public m_szColText3 As String                   'prices
        ''' <summary>
        ''' This line's own minutes only; TotalCookingTimeWithCondiments adds the condiments'
        ''' minutes on top.
        ''' </summary>
        Public m_dCookingTimeMins As Double
        Public m_dWeight As Double                      'weight
        ''' <summary>
        ''' Declared with upper bound 16, so it has 17 elements; DecodePacket fills indexes 1 to 16
        ''' from packet fields 17 to 32 and leaves index 0 untouched.
        ''' </summary>
        Public m_bAppliesToKV(16) As Boolean
        Public m_dtSoldTime As DateTime
        ''' <summary>
        ''' Packed formatting flags, stored as sent; Red, Bold, DoubleWidth and DoubleHeight each
        ''' decode the whole value again on every read.
        ''' </summary>
        Public m_lFlags1 As Long
        ''' <summary>
        ''' Built from six separate packet fields by DecodePacket, or set in one call by
        ''' SetDisplayStartTime; read by CookingStarted and by the display-date sort orders.
        ''' </summary>
        Public m_objDisplayStartTime As New cDateClass
        Public m_objStatus1StartTime As New cDateClass
        Public m_objStatus2StartTime As New cDateClass
        Public m_objStatus3StartTime As New cDateClass
        Public m_objStatus4StartTime As New cDateClass
        Public m_objStatus5StartTime As New cDateClass
        Public m_objLastCompletedCourseTime As New cDateClass
        Public m_bCourseAway As Boolean
        Public m_szPluModGUID As String
        Public m_szLinkedPluModGUID As String
        Public m_dWasteQty As Double
        Public m_bManualMessage As Boolean
        Public m_objDateTimeSold As New cDateClass

        ''' <summary>
        ''' Condiment lines attached to this line. Filled by AddCondimentItem, trimmed by
        ''' RemoveCondiment and handed out live by GetCondiments; reading ConsolidateKey reorders it
        ''' in place.
        ''' </summary>
        Private m_arrCondItems As New ArrayList

#Region "Enums"
        ''' <summary>
        ''' The integer values are what packet field 4 carries and what ConsolidateKey writes, so
        ''' renumbering members changes both the packet meaning and existing keys.
        ''' </summary>
        Public Enum eLineType
            eJournalLine = 0
            eLine
            eBlankLine
            eSmallBlankLine
            eHeading
            eFooter
            eCourseItem
            eManualMessage
        End Enum

        ''' <summary>
        ''' Numbered 0 to 5 in declaration order; packet field 6 is cast straight into this type and
        ''' appears as an integer in ConsolidateKey.
        ''' </summary>
        Public Enum eNumCourseStatus
            eNewItem
            eItemCooking
            eItemCooked
            eCoursePrepared
            eCourseAtTable
            eCourseFinished
        End Enum

        ''' <summary>
        ''' Numbering starts at 1, so the zero default of m_eSortOrder is none of these members and
        ''' Compare uses its Case Else.
        ''' </summary>
        Public Enum eSortOrder
            eSortDisplayDate_Assending = 1
            eSortDisplayDate_Decending
            eSortCookingTime_Assending
            eSortCookingTime_Decending
            eSortOffset_Assending
            eSortOffset_Decending
        End Enum
#End Region

#Region "Properties"
        ''' <summary>
        ''' Journal lines and manual message lines count as item lines; headings, footers, blank
        ''' lines and course items do not. ConsolidateKey uses this to choose which condiments enter
        ''' the key.
        ''' </summary>
        Public ReadOnly Property IsItemLine() As Boolean
            Get
                Select Case m_eLineType
                    Case eLineType.eJournalLine
                        Return True
                    Case eLineType.eManualMessage
                        Return True
                    Case Else
                        Return False
                End Select
            End Get
        End Property

        ''' <summary>
        ''' True exactly when m_lMainItemLineNo is greater than 0, because LinkedLineKey returns an
        ''' empty string in every other case.
        ''' </summary>
        Public ReadOnly Property CondimentItem() As Boolean
            Get
                If LinkedLineKey.Length > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sets how this instance orders other records when it is passed as a comparer; it has no
        ''' effect on where this record itself lands in a sort.
        ''' </summary>
        Public Property SortOrder() As eSortOrder
            Get
                Return m_eSortOrder
            End Get
            Set(ByVal value As eSortOrder)
                m_eSortOrder = value
            End Set
        End Property
#End Region

#Region "Functions"
        ''' <summary>
        ''' The order is chosen by the comparer instance's own m_eSortOrder, not by x or y. The
        ''' _Assending cases compare y with x and the _Decending cases x with y, so sorting with
        ''' eSortOffset_Assending and offsets 5 and 9 yields 9 then 5. Nothing or any other type in
        ''' either argument raises ArgumentException.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim lResult As Integer
            If Not (TypeOf x Is cKVDocDetRec And TypeOf y Is cKVDocDetRec) Then Throw New ArgumentException("Objects to compare must be of type 'cTransItem'")
            Dim objSource As cKVDocDetRec = CType(x, cKVDocDetRec)
            Dim objTarget As cKVDocDetRec = CType(y, cKVDocDetRec)
            ' The display-date cases call MakeDate on both records on every comparison, and the
            ' cooking-time cases re-sum each record's condiments each time, so large sorts repeat
            ' that work per comparison.
            Select Case m_eSortOrder
                Case eSortOrder.eSortDisplayDate_Assending
                    lResult = objTarget.m_objDisplayStartTime.MakeDate.CompareTo(objSource.m_objDisplayStartTime.MakeDate)
                Case eSortOrder.eSortDisplayDate_Decending
                    lResult = objSource.m_objDisplayStartTime.MakeDate.CompareTo(objTarget.m_objDisplayStartTime.MakeDate)
                Case eSortOrder.eSortCookingTime_Assending
                    lResult = objTarget.TotalCookingTimeWithCondiments.CompareTo(objSource.TotalCookingTimeWithCondiments)
                Case eSortOrder.eSortCookingTime_Decending
                    lResult = objSource.TotalCookingTimeWithCondiments.CompareTo(objTarget.TotalCookingTimeWithCondiments)
                Case eSortOrder.eSortOffset_Assending
                    lResult = objTarget.m_lLineOffset.CompareTo(objSource.m_lLineOffset)
                Case eSortOrder.eSortOffset_Decending
                    lResult = objSource.m_lLineOffset.CompareTo(objTarget.m_lLineOffset)
                ' Reached for an unset (0) or unknown sort order: x's offset against y's, which
                ' puts smaller offsets first.
                Case Else
                    lResult = objSource.m_lLineOffset.CompareTo(objTarget.m_lLineOffset)
            End Select
            Return lResult
        End Function

        ''' <summary>
        ''' Red, Bold, DoubleWidth and DoubleHeight share one pattern: copy m_lFlags1, let
        ''' cRecordset.ConvertDecimalToFlag fill sixteen flag variables in a fixed argument order,
        ''' and return one of them. The argument order must match in all four, or they would report
        ''' each other's flags.
        ''' </summary>
        Public ReadOnly Property Red() As Boolean
            Get
                Dim lFlags As Long = m_lFlags1
                Dim bDoubleWidth As Boolean
                Dim bDoubleHeight As Boolean
                Dim bBold As Boolean
                Dim bRed As Boolean
                Dim bIsNegative As Boolean
                Dim bFlag6 As Boolean
                Dim bFlag7 As Boolean = False
                Dim bFlag8 As Boolean = False
                Dim bFlag9 As Boolean = False
                Dim bFlag10 As Boolean = False
                Dim bFlag11 As Boolean = False
                Dim bFlag12 As Boolean = False
                Dim bFlag13 As Boolean = False
                Dim bFlag14 As Boolean = False
                Dim bFlag15 As Boolean = False
                Dim bFlag16 As Boolean = False
                cRecordset.ConvertDecimalToFlag(lFlags, bDoubleWidth, bDoubleHeight, bBold, bRed, bIsNegative, bFlag6, _
                                   bFlag7, bFlag8, bFlag9, bFlag10, bFlag11, bFlag12, bFlag13, bFlag14, bFlag15, bFlag16)
                ' Thread.Sleep(0) only gives up the rest of the current time slice; the returned
                ' value is the same either way.
                If bRed Then Threading.Thread.Sleep(0)
                Return bRed
            End Get
        End Property

        Public ReadOnly Property Bold() As Boolean
            Get
                Dim lFlags As Long = m_lFlags1
                Dim bDoubleWidth As Boolean
                Dim bDoubleHeight As Boolean
                Dim bBold As Boolean
                Dim bRed As Boolean
                Dim bIsNegative As Boolean
                Dim bFlag6 As Boolean
                Dim bFlag7 As Boolean = False
                Dim bFlag8 As Boolean = False
                Dim bFlag9 As Boolean = False
                Dim bFlag10 As Boolean = False
                Dim bFlag11 As Boolean = False
                Dim bFlag12 As Boolean = False
                Dim bFlag13 As Boolean = False
                Dim bFlag14 As Boolean = False
                Dim bFlag15 As Boolean = False
                Dim bFlag16 As Boolean = False
                cRecordset.ConvertDecimalToFlag(lFlags, bDoubleWidth, bDoubleHeight, bBold, bRed, bIsNegative, bFlag6, _
                                   bFlag7, bFlag8, bFlag9, bFlag10, bFlag11, bFlag12, bFlag13, bFlag14, bFlag15, bFlag16)
                Return bBold
            End Get
        End Property

        Public ReadOnly Property DoubleWidth() As Boolean
            Get
                Dim lFlags As Long = m_lFlags1
                Dim bDoubleWidth As Boolean
                Dim bDoubleHeight As Boolean
                Dim bBold As Boolean
                Dim bRed As Boolean
                Dim bIsNegative As Boolean
                Dim bFlag6 As Boolean
                Dim bFlag7 As Boolean = False
                Dim bFlag8 As Boolean = False
                Dim bFlag9 As Boolean = False
                Dim bFlag10 As Boolean = False
                Dim bFlag11 As Boolean = False
                Dim bFlag12 As Boolean = False
                Dim bFlag13 As Boolean = False
                Dim bFlag14 As Boolean = False
                Dim bFlag15 As Boolean = False
                Dim bFlag16 As Boolean = False
                cRecordset.ConvertDecimalToFlag(lFlags, bDoubleWidth, bDoubleHeight, bBold, bRed, bIsNegative, bFlag6, _
                                   bFlag7, bFlag8, bFlag9, bFlag10, bFlag11, bFlag12, bFlag13, bFlag14, bFlag15, bFlag16)
                Return bDoubleWidth
            End Get
        End Property

        Public ReadOnly Property DoubleHeight() As Boolean
            Get
                Dim lFlags As Long = m_lFlags1
                Dim bDoubleWidth As Boolean
                Dim bDoubleHeight As Boolean
                Dim bBold As Boolean
                Dim bRed As Boolean
                Dim bIsNegative As Boolean
                Dim bFlag6 As Boolean
                Dim bFlag7 As Boolean = False
                Dim bFlag8 As Boolean = False
                Dim bFlag9 As Boolean = False
                Dim bFlag10 As Boolean = False
                Dim bFlag11 As Boolean = False
                Dim bFlag12 As Boolean = False
                Dim bFlag13 As Boolean = False
                Dim bFlag14 As Boolean = False
                Dim bFlag15 As Boolean = False
                Dim bFlag16 As Boolean = False
                cRecordset.ConvertDecimalToFlag(lFlags, bDoubleWidth, bDoubleHeight, bBold, bRed, bIsNegative, bFlag6, _
                                   bFlag7, bFlag8, bFlag9, bFlag10, bFlag11, bFlag12, bFlag13, bFlag14, bFlag15, bFlag16)
                Return bDoubleHeight
            End Get
        End Property

        ''' <summary>
        ''' A line with no category (m_lKPCat = 0) reports the fixed text "Unassigned"; any other
        ''' category returns ColText2, which is never Nothing.
        ''' </summary>
        Public ReadOnly Property KPDescription() As String
            Get
                If m_lKPCat = 0 Then
                    Return "Unassigned"
                Else
                    Return ColText2
                End If
            End Get
        End Property

        ''' <summary>
        ''' ArrayList.Remove takes out the first element equal to objLine; with no Equals override
        ''' in this class that means the same instance. A line not in the list is ignored.
        ''' </summary>
        Public Sub RemoveCondiment(ByVal objLine As cKVDocDetRec)
            m_arrCondItems.Remove(objLine)
        End Sub

        ''' <summary>
        ''' Returns the internal list itself, so adding or removing through it changes this record's
        ''' condiments and every total, description and key derived from them.
        ''' </summary>
        Public ReadOnly Property GetCondiments() As ArrayList
            Get
                Return m_arrCondItems
            End Get
        End Property

        ''' <summary>
        ''' Maps Nothing to an empty string so callers can test Length and concatenate without a
        ''' null check.
        ''' </summary>
        Public ReadOnly Property ColText2() As String
            Get
                If m_szColText2 Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szColText2
                End If
            End Get
        End Property

        ''' <summary>
        ''' Adds the minutes of each direct condiment to this line's own; the condiments' own
        ''' condiment lists are not included. A negative total is clamped, e.g. 4 + 1.5 + (-10) =
        ''' -4.5 returns 0. The cooking-time sort orders compare this value.
        ''' </summary>
        Public ReadOnly Property TotalCookingTimeWithCondiments() As Double
            Get
                Dim dMinutes As Double = m_dCookingTimeMins
                For Each objDetRec As cKVDocDetRec In m_arrCondItems
                    dMinutes += objDetRec.m_dCookingTimeMins
                Next
                If dMinutes < 0 Then
                    Threading.Thread.Sleep(0)
                    dMinutes = 0
                End If
                Return dMinutes
            End Get
        End Property

        ''' <summary>
        ''' Starts as True and becomes False only when a start time has been set with a year after
        ''' 1900 and that time is still in the future. A start time with year 1900 or earlier counts
        ''' as started.
        ''' </summary>
        Public ReadOnly Property CookingStarted() As Boolean
            Get
                ' Assigning to the property name sets the value returned when the Get ends without
                ' an explicit Return.
                CookingStarted = True
                If m_objDisplayStartTime.Year > 1900 Then
                    If Date.Now < m_objDisplayStartTime.MakeDate Then
                        Return False
                    End If
                End If
            End Get
        End Property

        ''' <summary>
        ''' Joins this line's text with each condiment's non-empty text, in the list's current
        ''' order, using " &gt; "; e.g. "Steak" with condiments "Rare" and "" gives "Steak &gt;
        ''' Rare".
        ''' </summary>
        Public ReadOnly Property DescriptionWithCondiments() As String
            Get
                Dim szNewDesc As String = ColText2

                For Each objDetRec As cKVDocDetRec In m_arrCondItems
                    If objDetRec.ColText2.Length > 0 Then
                        szNewDesc &= " > " & objDetRec.ColText2
                    End If
                Next

                Return szNewDesc
            End Get
        End Property

        ''' <summary>
        ''' As DescriptionWithCondiments, but prefixed by the quantity when it exceeds 1: quantity 2
        ''' gives "2 x Steak &gt; Rare", while 1 or 0.5 gives no prefix. The quantity is turned into
        ''' text with the current culture's number format.
        ''' </summary>
        Public ReadOnly Property DescriptionWithQtyAndCondiments() As String
            Get
                Dim szNewDesc As String = String.Empty

                If m_dQty > 1 Then
                    szNewDesc = m_dQty & " x " & ColText2
                Else
                    szNewDesc = ColText2
                End If

                For Each objDetRec As cKVDocDetRec In m_arrCondItems
                    If objDetRec.ColText2.Length > 0 Then
                        szNewDesc &= " > " & objDetRec.ColText2
                    End If
                Next

                Return szNewDesc
            End Get
        End Property

        ''' <summary>
        ''' Gives each condiment the same start time as its main line, so CookingStarted and the
        ''' display-date sorts agree across a line and its condiments.
        ''' </summary>
        Public Sub SetDisplayStartTime(ByVal dtStartTime As DateTime)
            m_objDisplayStartTime.InitFromDate(dtStartTime)

            For Each objDetRec As cKVDocDetRec In m_arrCondItems
                objDetRec.m_objDisplayStartTime.InitFromDate(dtStartTime)
            Next

        End Sub

        ''' <summary>
        ''' Builds "type:offset:status" for this line, then appends "|type:offset" for each
        ''' condiment that is an item line. A journal line at offset 3 with status 1 and no
        ''' condiments gives "0:3:1"; with journal condiments at offsets 5 and 9 it gives
        ''' "0:3:1|0:9|0:5".
        ''' </summary>
        Public ReadOnly Property ConsolidateKey() As String
            Get
                Dim szKey As String = CInt(m_eLineType) & ":" & m_lLineOffset & ":" & CInt(m_eCourseStatus)

                If m_arrCondItems.Count > 0 Then
                    Dim objDocLine As New cKVDocDetRec
                    ' The condiments are sorted first so the key does not depend on the order they
                    ' were added. The sort rewrites m_arrCondItems in place, which also changes
                    ' the order DescriptionWithCondiments later uses; with eSortOffset_Assending,
                    ' Compare puts higher offsets first.
                    objDocLine.SortOrder = eSortOrder.eSortOffset_Assending
                    m_arrCondItems.Sort(objDocLine)
                    For Each objDetRec As cKVDocDetRec In m_arrCondItems
                        If objDetRec.IsItemLine Then
                            ' szKey already holds the main line part at this point, so the
                            ' separator is written before every condiment part.
                            If szKey.Length > 0 Then
                                szKey &= "|"
                            End If
                            ' Condiment parts carry line type and offset only; their course status
                            ' is left out of the key.
                            szKey &= CInt(objDetRec.m_eLineType) & ":" & objDetRec.m_lLineOffset
                        End If
                    Next
                End If

                Return szKey
            End Get
        End Property

        ''' <summary>
        ''' A condiment with the same m_lLineNum as one already held replaces it at the same
        ''' position; otherwise it is appended. Lines added only through this method therefore stay
        ''' unique by line number.
        ''' </summary>
        Public Sub AddCondimentItem(ByVal objDetRec As cKVDocDetRec)
            Dim lPos As Integer = -1
            For lCount As Integer = 0 To m_arrCondItems.Count - 1
                If CType(m_arrCondItems.Item(lCount), cKVDocDetRec).m_lLineNum = objDetRec.m_lLineNum Then
                    Threading.Thread.Sleep(0)
                    lPos = lCount
                    Exit For
                End If
            Next
            If lPos <> -1 Then
                m_arrCondItems.Item(lPos) = objDetRec
            Else
                m_arrCondItems.Add(objDetRec)
            End If
        End Sub

        Public ReadOnly Property LineKey() As String
            Get
                Return m_lLineNum & ":" & m_iQtySubPos
            End Get
        End Property

        ''' <summary>
        ''' Document ID plus the sequence padded to three digits: document 5, sequence 7 gives
        ''' "5:007". With the padding, text comparison of keys for one document follows sequence
        ''' order up to 999; 1000 and above are not truncated.
        ''' </summary>
        Public ReadOnly Property DocIDAndLineSeq() As String
            Get
                Return m_lKVDocID & ":" & m_iLineSeq.ToString.PadLeft(3, "0"c)
            End Get
        End Property

        Public ReadOnly Property DocIDAndLineNo() As String
            Get
                Return m_lKVDocID & ":" & m_lLineNum
            End Get
        End Property

        Public ReadOnly Property LinkedLineKey() As String
            Get
                If m_lMainItemLineNo > 0 Then
                    Return m_lMainItemLineNo & ":" & m_iQtySubPos
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property CourseItemLineNo() As Long
            Get
                Return m_lCourseItemLineNo
            End Get
        End Property

#End Region

        ''' <summary>
        ''' Splits the packet on ASCII.US and assigns each field by its position; field 0 and any
        ''' field equal to ASCII.STX are skipped. Each field converts inside its own Try, so a field
        ''' that fails (e.g. "abc" for a number) leaves that member at its previous value and
        ''' decoding carries on. Fields past position 94 are ignored, and a short packet leaves the
        ''' later members untouched.
        ''' </summary>
        Public Sub DecodePacket(ByVal szData As String)
            Dim szDataArray() As String = szData.Split(ASCII.US)
            If Not szDataArray Is Nothing Then
                If szDataArray.Length > 0 Then
                    For lCount As Integer = 0 To szDataArray.Length - 1
                        Try
                            ' The STX test comes before the position test, so a field holding STX
                            ' is skipped at any position, not only at the start.
                            Select Case szDataArray(lCount)
                                Case ASCII.STX
                                Case Else
                                    Select Case lCount
                                        Case 0
                                        Case 1
                                            ' Fields 1 to 3 carry the document ID, the line number
                                            ' and the main item line number that marks a line as a
                                            ' condiment.
                                            m_lKVDocID = CLng(szDataArray(lCount))
                                        Case 2
                                            m_lLineNum = CLng(szDataArray(lCount))
                                        Case 3
                                            m_lMainItemLineNo = CLng(szDataArray(lCount))
                                        Case 4
                                            ' Enum fields (4, 6 and 47) store the integer as sent;
                                            ' a value outside the enum is kept without any check.
                                            m_eLineType = CInt(szDataArray(lCount))
                                        Case 5
                                            m_lLineOffset = CLng(szDataArray(lCount))
                                        Case 6
                                            m_eCourseStatus = CInt(szDataArray(lCount))
                                        Case 7
                                            m_lPriceLevel = CLng(szDataArray(lCount))
                                        Case 8
                                            m_lKPCat = CLng(szDataArray(lCount))
                                        Case 9
                                            m_lModifier = CLng(szDataArray(lCount))
                                        Case 10
                                            m_bErrorCorrected = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 11
                                            m_lTextColour = CLng(szDataArray(lCount))
                                        Case 12
                                            m_szColText1 = szDataArray(lCount)
                                        Case 13
                                            m_szColText2 = szDataArray(lCount)
                                        Case 14
                                            m_szColText3 = szDataArray(lCount)
                                        Case 15
                                            m_dCookingTimeMins = CDbl(szDataArray(lCount))
                                        Case 16
                                            m_dWeight = CDbl(szDataArray(lCount))
                                        Case 17
                                            ' Packet fields 17 to 32 map to m_bAppliesToKV indexes
                                            ' 1 to 16, so index = field - 16.
                                            m_bAppliesToKV(1) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 18
                                            m_bAppliesToKV(2) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 19
                                            m_bAppliesToKV(3) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 20
                                            m_bAppliesToKV(4) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 21
                                            m_bAppliesToKV(5) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 22
                                            m_bAppliesToKV(6) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 23
                                            m_bAppliesToKV(7) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 24
                                            m_bAppliesToKV(8) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 25
                                            m_bAppliesToKV(9) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 26
                                            m_bAppliesToKV(10) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 27
                                            m_bAppliesToKV(11) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 28
                                            m_bAppliesToKV(12) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 29
                                            m_bAppliesToKV(13) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 30
                                            m_bAppliesToKV(14) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 31
                                            m_bAppliesToKV(15) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 32
                                            m_bAppliesToKV(16) = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 33
                                            ' Only the packed number is kept; Red, Bold,
                                            ' DoubleWidth and DoubleHeight decode it when read.
                                            m_lFlags1 = CLng(szDataArray(lCount))
                                        Case 34
                                            'lSold as date
                                            m_objDateTimeSold.Day = CInt(szDataArray(lCount))
                                        Case 35
                                            'lSold as date
                                            m_objDateTimeSold.Month = CInt(szDataArray(lCount))
                                        Case 36
                                            'lSold as date
                                            m_objDateTimeSold.Year = CInt(szDataArray(lCount))
                                        Case 37
                                            'lSold as date
                                            m_objDateTimeSold.Hour = CInt(szDataArray(lCount))
                                        Case 38
                                            'lSold as date
                                            m_objDateTimeSold.Minute = CInt(szDataArray(lCount))
                                        Case 39
                                            'lSold as date
                                            m_objDateTimeSold.Second = CInt(szDataArray(lCount))
                                        Case 40
                                            m_iSeatNo = CInt(szDataArray(lCount))
                                        Case 41
                                            'lStarttime as date
                                            m_objDisplayStartTime.Day = CInt(szDataArray(lCount))
                                        Case 42
                                            'lStarttime as date
                                            m_objDisplayStartTime.Month = CInt(szDataArray(lCount))
                                        Case 43
                                            'lStarttime as date
                                            m_objDisplayStartTime.Year = CInt(szDataArray(lCount))
                                        Case 44
                                            'lStarttime as date
                                            m_objDisplayStartTime.Hour = CInt(szDataArray(lCount))
                                        Case 45
                                            'lStarttime as date
                                            m_objDisplayStartTime.Minute = CInt(szDataArray(lCount))
                                        Case 46
                                            'lStarttime as date
                                            m_objDisplayStartTime.Second = CInt(szDataArray(lCount))
                                        Case 47
                                            m_ePacketSource = CInt(szDataArray(lCount))
                                        Case 48
                                            m_dQty = CDbl(szDataArray(lCount))
                                        Case 49
                                            m_iQtySubPos = CInt(szDataArray(lCount))
                                        Case 50
                                            m_iLineSeq = CInt(szDataArray(lCount))
                                        Case 51
                                            m_lCourseItemLineNo = CLng(szDataArray(lCount))
                                        Case 52
                                            ' Fields 52 and 53 hold the fore and back colours as
                                            ' text, decoded by cUtilities.ColourFromString.
                                            m_objForeColor = cUtilities.ColourFromString(szDataArray(lCount))
                                        Case 53
                                            m_objBackColor = cUtilities.ColourFromString(szDataArray(lCount))

                                        Case 54
                                            'lStarttime as date
                                            m_objStatus1StartTime.Day = CInt(szDataArray(lCount))
                                        Case 55
                                            'lStarttime as date
                                            m_objStatus1StartTime.Month = CInt(szDataArray(lCount))
                                        Case 56
                                            'lStarttime as date
                                            m_objStatus1StartTime.Year = CInt(szDataArray(lCount))
                                        Case 57
                                            'lStarttime as date
                                            m_objStatus1StartTime.Hour = CInt(szDataArray(lCount))
                                        Case 58
                                            'lStarttime as date
                                            m_objStatus1StartTime.Minute = CInt(szDataArray(lCount))
                                        Case 59
                                            'lStarttime as date
                                            m_objStatus1StartTime.Second = CInt(szDataArray(lCount))

                                        Case 60
                                            'lStarttime as date
                                            m_objStatus2StartTime.Day = CInt(szDataArray(lCount))
                                        Case 61
                                            'lStarttime as date
                                            m_objStatus2StartTime.Month = CInt(szDataArray(lCount))
                                        Case 62
                                            'lStarttime as date
                                            m_objStatus2StartTime.Year = CInt(szDataArray(lCount))
                                        Case 63
                                            'lStarttime as date
                                            m_objStatus2StartTime.Hour = CInt(szDataArray(lCount))
                                        Case 64
                                            'lStarttime as date
                                            m_objStatus2StartTime.Minute = CInt(szDataArray(lCount))
                                        Case 65
                                            'lStarttime as date
                                            m_objStatus2StartTime.Second = CInt(szDataArray(lCount))

                                        Case 66
                                            'lStarttime as date
                                            m_objStatus3StartTime.Day = CInt(szDataArray(lCount))
                                        Case 67
                                            'lStarttime as date
                                            m_objStatus3StartTime.Month = CInt(szDataArray(lCount))
                                        Case 68
                                            'lStarttime as date
                                            m_objStatus3StartTime.Year = CInt(szDataArray(lCount))
                                        Case 69
                                            'lStarttime as date
                                            m_objStatus3StartTime.Hour = CInt(szDataArray(lCount))
                                        Case 70
                                            'lStarttime as date
                                            m_objStatus3StartTime.Minute = CInt(szDataArray(lCount))
                                        Case 71
                                            'lStarttime as date
                                            m_objStatus3StartTime.Second = CInt(szDataArray(lCount))

                                        Case 72
                                            'lStarttime as date
                                            m_objStatus4StartTime.Day = CInt(szDataArray(lCount))
                                        Case 73
                                            'lStarttime as date
                                            m_objStatus4StartTime.Month = CInt(szDataArray(lCount))
                                        Case 74
                                            'lStarttime as date
                                            m_objStatus4StartTime.Year = CInt(szDataArray(lCount))
                                        Case 75
                                            'lStarttime as date
                                            m_objStatus4StartTime.Hour = CInt(szDataArray(lCount))
                                        Case 76
                                            'lStarttime as date
                                            m_objStatus4StartTime.Minute = CInt(szDataArray(lCount))
                                        Case 77
                                            'lStarttime as date
                                            m_objStatus4StartTime.Second = CInt(szDataArray(lCount))

                                        Case 78
                                            'lStarttime as date
                                            m_objStatus5StartTime.Day = CInt(szDataArray(lCount))
                                        Case 79
                                            'lStarttime as date
                                            m_objStatus5StartTime.Month = CInt(szDataArray(lCount))
                                        Case 80
                                            'lStarttime as date
                                            m_objStatus5StartTime.Year = CInt(szDataArray(lCount))
                                        Case 81
                                            'lStarttime as date
                                            m_objStatus5StartTime.Hour = CInt(szDataArray(lCount))
                                        Case 82
                                            'lStarttime as date
                                            m_objStatus5StartTime.Minute = CInt(szDataArray(lCount))
                                        Case 83
                                            'lStarttime as date
                                            m_objStatus5StartTime.Second = CInt(szDataArray(lCount))

                                        Case 84
                                            'lStarttime as date
                                            m_objLastCompletedCourseTime.Day = CInt(szDataArray(lCount))
                                        Case 85
                                            'lStarttime as date
                                            m_objLastCompletedCourseTime.Month = CInt(szDataArray(lCount))
                                        Case 86
                                            'lStarttime as date
                                            m_objLastCompletedCourseTime.Year = CInt(szDataArray(lCount))
                                        Case 87
                                            'lStarttime as date
                                            m_objLastCompletedCourseTime.Hour = CInt(szDataArray(lCount))
                                        Case 88
                                            'lStarttime as date
                                            m_objLastCompletedCourseTime.Minute = CInt(szDataArray(lCount))
                                        Case 89
                                            'lStarttime as date
                                            m_objLastCompletedCourseTime.Second = CInt(szDataArray(lCount))

                                        Case 90
                                            m_bCourseAway = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 91
                                            m_szPluModGUID = szDataArray(lCount)
                                        Case 92
                                            m_szLinkedPluModGUID = szDataArray(lCount)
                                        Case 93
                                            m_bManualMessage = cUtilities.StringToBool(szDataArray(lCount))
                                        Case 94
                                            ' Unlike the other numeric fields, the waste quantity
                                            ' goes through cUtilities.StringToDouble rather than
                                            ' CDbl.
                                            m_dWasteQty = cUtilities.StringToDouble(szDataArray(lCount))

                                        Case Else
                                            ' Both branches do nothing, so trailing fields beyond
                                            ' position 94 are ignored whatever they hold.
                                            If szDataArray(lCount) = String.Empty Then
                                                'Do nothing
                                            Else
                                                'Do nothing
                                            End If
                                    End Select
                            End Select
                        Catch ex As Exception
                            'Do nothing
                        End Try
                    Next
                End If
            End If

        End Sub
    End Class

End Class
