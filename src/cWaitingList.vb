''' <summary>
''' Maps the WaitingList table as a recordset subclass and carries cWaitingListRec, an in-memory
''' entry for one waiting customer. The outer class describes the table's columns and a GUID index
''' once per process in shared collections, and deletes rows whose GUID is empty. A record moves
''' between three forms: InitFromDataBase reads it from the current cWaitingList row; the Save
''' methods open a cWaitingList filtered by ID or GUID, choose AddNew or Edit, and pass it to
''' UpdateRecordSet; TrackInfoReply and DecodeTrackInfoReply turn it into, and back from, a line of
''' ChrW(31)-separated fields in a fixed order. Compare lets record lists be sorted by arrival time.
''' </summary>
Public Class cWaitingList
	Inherits cRecordset

	''' <summary>
	''' Shared by every instance, so the column list is built only by the first constructor call and
	''' reused afterwards.
	''' </summary>
	Private Shared m_FieldInfo As cCollection
	Private Shared m_CollProgramInfo As cCollection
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

	Public Overrides Sub UpdateCache()
	End Sub

	''' <summary>
	''' Sets the table name on each instance, but fills the shared field and index collections only
	''' when they are still Nothing, so later instances do not add the columns a second time.
	''' </summary>
	Public Sub New()
		TableName = "WaitingList"

		If m_FieldInfo Is Nothing Then
			m_FieldInfo = New cCollection
			AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
			AddField("AreaNo", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)
			AddField("ArivalTime", cFieldInfo.enumdbFieldType.DateTime, 0, 40, False, String.Empty)
			AddField("ServingTime", cFieldInfo.enumdbFieldType.DateTime, 0, 40, False, String.Empty)
			AddField("CustomerName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 200, False, String.Empty)
			AddField("Covers", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)
			AddField("PhoneNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, String.Empty)
			AddField("TableNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
			AddField("Notes", cFieldInfo.enumdbFieldType.nVarCharField, 0, 254, False, String.Empty)
			AddField("GUID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, String.Empty)
			AddField("SMSStatus", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
			AddField("PagerID", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("BillNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 12, False, String.Empty)
        End If
		If m_CollIndexes Is Nothing Then
			m_CollIndexes = New cCollection
			' A single non-unique index on GUID, the column that SaveWithGUID and
			' SaveWithGUIDIfNotExist search on.
			AddIndex(1, New String() {"GUID"}, False)
		End If
	End Sub

	''' <summary>
	''' Removes every row whose GUID is empty. The IDs are collected first and deleted only after
	''' the scan is closed, so the deletes never run against the cursor that is still being read.
	''' </summary>
	Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
		Dim collDeleted As New ArrayList

		If Open("Select * from " & TableName & " order by ID", True) Then
			Do While Not EOF
				If StringValue("GUID").Length = 0 Then
					collDeleted.Add(LongValue("ID"))
				End If
				MoveNext()
			Loop
		End If
		Close()

		If collDeleted.Count > 0 Then
			For Each lTaskID As Long In collDeleted
				' Deletes by ID, one row per collected entry; when no rows qualify, this loop does
				' not run at all.
				DeleteALL("ID=" & lTaskID)
			Next
			collDeleted.Clear()
		End If
	End Sub

    ''' <summary>
    ''' One waiting-list entry held in memory. It is filled from a database row or a decoded reply
    ''' string and written back through UpdateRecordSet; its Compare method orders entries by
    ''' arrival time.
    ''' </summary>
    Public Class cWaitingListRec
        Implements System.Collections.IComparer

        Public m_lID As Long
        Public m_szGUID As String

        Public m_iAreaNo As Integer
        Public m_dtArivalTime As DateTime

        ''' <summary>
        ''' Private behind the ServingTime property; a value whose year is 2000 or earlier counts as
        ''' not yet served, which includes the default DateTime of year 1.
        ''' </summary>
        Private m_dtServingTime As DateTime

        Public m_szCustomerName As String
        Public m_iCovers As Integer
        Public m_szPhoneNo As String
        Public m_lTableNo As Long

        Public m_szNotes As String

        Public m_eSMSStatus As eSMSStatus
        Public m_lPagerID As Long

        Public m_szBillNo As String


        ReadOnly Property Elapsed() As String
            Get
                ' Time waited since arrival as two-digit hours and minutes, e.g. arrival 10:05 and
                ' now 11:12 gives "01:07".
                Dim tsElapsed As TimeSpan = Date.Now - m_dtArivalTime
                Return tsElapsed.Hours.ToString.PadLeft(2, "0") & ":" & tsElapsed.Minutes.ToString.PadLeft(2, "0")
            End Get
        End Property

        ReadOnly Property ServingTimeElapsed() As String
            Get
                ' The year test tells a real serving time apart from the default value, so a
                ' customer who has not been served shows "00:00".
                If m_dtServingTime.Year > 2000 Then
                    Dim tsElapsed As TimeSpan = Date.Now - m_dtServingTime
                    Return tsElapsed.Hours.ToString.PadLeft(2, "0") & ":" & tsElapsed.Minutes.ToString.PadLeft(2, "0")

                Else
                    Return "00:00"
                End If

            End Get
        End Property


        Property ServingTime() As DateTime
            Get
                Return m_dtServingTime
            End Get
            Set(ByVal dtTime As DateTime)
                m_dtServingTime = dtTime
            End Set
        End Property

        ReadOnly Property SmsStatusString() As String
            Get
                ' Maps each enum value to display text; any number outside the five defined
                ' values, which can come in through the integer casts in InitFromDataBase or
                ' DecodeTrackInfoReply, returns an empty string.
                Select Case m_eSMSStatus
                    Case eSMSStatus.eNotSent
                        Return "Not Sent"
                    Case eSMSStatus.eSentOK
                        Return "Sent"
                    Case eSMSStatus.eDeliveryOK
                        Return "Delivered"
                    Case eSMSStatus.eSentNotDelivered
                        Return "Not Delivered"
                    Case eSMSStatus.eError
                        Return "Error"
                End Select
                Return ""
            End Get
        End Property


        ''' <summary>
        ''' Copies every field except ID into the current row and commits it with Update. The caller
        ''' must already have called AddNew or Edit on rst; the result is whatever Update returns.
        ''' </summary>
        Public Function UpdateRecordSet(ByVal rst As cWaitingList) As Boolean
            rst.Fields("GUID") = m_szGUID
            rst.Fields("AreaNo") = m_iAreaNo
            rst.Fields("ArivalTime") = m_dtArivalTime
            rst.Fields("ServingTime") = ServingTime

            rst.Fields("CustomerName") = m_szCustomerName
            rst.Fields("Covers") = m_iCovers
            rst.Fields("PhoneNo") = m_szPhoneNo
            rst.Fields("TableNo") = m_lTableNo
            rst.Fields("Notes") = m_szNotes

            rst.Fields("SMSStatus") = m_eSMSStatus
            rst.Fields("PagerID") = m_lPagerID

            rst.Fields("BillNo") = m_szBillNo
            Return rst.Update
        End Function

        ''' <summary>
        ''' Upserts by ID: no matching row means a new row is added, otherwise the existing row is
        ''' edited. Returns False without writing when Open fails, and rst is closed on both paths.
        ''' </summary>
        Public Function Save() As Boolean
            Dim rst As New cWaitingList
            If rst.Open("Select * From WaitingList Where ID=" & m_lID, False) Then
                If rst.EOF Then
                    rst.AddNew()
                Else
                    rst.Edit()
                End If
                Save = UpdateRecordSet(rst)
            End If
            rst.Close()
        End Function

        Public Function SaveWithGUID() As Boolean
            Dim rst As New cWaitingList
            ' Single quotes are doubled before being placed in the SQL literal, so a GUID such as
            ' a'b is searched for as 'a''b'.
            If rst.Open("Select * From WaitingList Where GUID='" & Replace(m_szGUID, "'", "''") & "'", False) Then
                If rst.EOF Then
                    rst.AddNew()
                Else
                    rst.Edit()
                End If
                SaveWithGUID = UpdateRecordSet(rst)
            End If
            rst.Close()
        End Function

        ''' <summary>
        ''' Inserts only when no row with this GUID exists; if one is found nothing is written and
        ''' the result stays False.
        ''' </summary>
        Public Function SaveWithGUIDIfNotExist() As Boolean
            Dim rst As New cWaitingList
            If rst.Open("Select * From WaitingList Where GUID='" & Replace(m_szGUID, "'", "''") & "'", False) Then
                If rst.EOF Then
                    rst.AddNew()
                    SaveWithGUIDIfNotExist = UpdateRecordSet(rst)
                End If
            End If
            rst.Close()
        End Function

        Public Sub InitFromDataBase(ByVal rst As cWaitingList)
            m_lID = rst.LongValue("ID")
            m_szGUID = rst.StringValue("GUID")
            m_iAreaNo = rst.IntValue("AreaNo")
            m_dtArivalTime = rst.DateValue("ArivalTime")
            ServingTime = rst.DateValue("ServingTime")

            m_szCustomerName = rst.StringValue("CustomerName")
            m_iCovers = rst.IntValue("Covers")
            m_szPhoneNo = rst.StringValue("PhoneNo")
            m_lTableNo = rst.LongValue("TableNo")
            m_szNotes = rst.StringValue("Notes")

            ' The stored integer is cast straight to the enum without checking that it is one of
            ' the defined values.
            m_eSMSStatus = rst.IntValue("SMSStatus")
            m_lPagerID = rst.LongValue("PagerID")
            m_szBillNo = rst.StringValue("BillNo")
        End Sub

        ''' <summary>
        ''' Builds one reply line: "H", ID, AreaNo, arrival day, month, year, hour, minute and
        ''' second, the same six parts of ServingTime, then CustomerName, Covers, PhoneNo, TableNo,
        ''' Notes, GUID, SMSStatus, PagerID and BillNo. Every field, including the last, is followed
        ''' by ChrW(31), and the line ends with a line feed; DecodeTrackInfoReply reads the fields
        ''' back by these positions.
        ''' </summary>
        Public Function TrackInfoReply() As String
            Dim szReply As String = String.Empty
            szReply &= "H" & ChrW(31)
            szReply &= m_lID & ChrW(31)
            szReply &= m_iAreaNo & ChrW(31)

            szReply &= m_dtArivalTime.Day & ChrW(31)
            szReply &= m_dtArivalTime.Month & ChrW(31)
            szReply &= m_dtArivalTime.Year & ChrW(31)
            szReply &= m_dtArivalTime.Hour & ChrW(31)
            szReply &= m_dtArivalTime.Minute & ChrW(31)
            szReply &= m_dtArivalTime.Second & ChrW(31)

            szReply &= ServingTime.Day & ChrW(31)
            szReply &= ServingTime.Month & ChrW(31)
            szReply &= ServingTime.Year & ChrW(31)
            szReply &= ServingTime.Hour & ChrW(31)
            szReply &= ServingTime.Minute & ChrW(31)
            szReply &= ServingTime.Second & ChrW(31)

            szReply &= m_szCustomerName & ChrW(31)
            szReply &= m_iCovers & ChrW(31)
            szReply &= m_szPhoneNo & ChrW(31)
            szReply &= m_lTableNo & ChrW(31)
            szReply &= m_szNotes & ChrW(31)
            szReply &= m_szGUID & ChrW(31)

            szReply &= m_eSMSStatus & ChrW(31)

            szReply &= m_lPagerID & ChrW(31)
            szReply &= m_szBillNo & ChrW(31)

            If szReply.Length > 0 Then
                Return szReply & vbLf
            Else
                Return String.Empty
            End If
        End Function

        ''' <summary>
        ''' Hour and minute with no separator, e.g. 9:05 gives "0905".
        ''' </summary>
        ReadOnly Property AriveTimeString() As String
            Get
                Return m_dtArivalTime.Hour.ToString.PadLeft(2, "0") & m_dtArivalTime.Minute.ToString.PadLeft(2, "0")
            End Get
        End Property

        ''' <summary>
        ''' Reverses TrackInfoReply by field position. Empty fields are skipped and leave the member
        ''' as it was. A trailing separator yields one more element, index 24 onward, which matches
        ''' no case and is ignored.
        ''' </summary>
        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim szaData() As String = Split(szData, ChrW(31))
            Dim iDay As Integer
            Dim iMonth As Integer
            Dim iYear As Integer
            Dim iHour As Integer
            Dim iMinute As Integer
            Dim iSecond As Integer
            Dim iYear1 As Integer
            Dim iMonth1 As Integer
            Dim iDay1 As Integer
            Dim iHour1 As Integer
            Dim iMinute1 As Integer
            Dim iSecond1 As Integer

            For iIndex As Integer = 0 To szaData.Length - 1
                ' A missing or empty field keeps the member's current value rather than resetting
                ' it.
                If Not szaData(iIndex) Is Nothing AndAlso szaData(iIndex).Length > 0 Then
                    Select Case iIndex
                        Case 0
                        Case 1 : m_lID = cUtilities.StringToLong(szaData(iIndex))
                        Case 2 : m_iAreaNo = cUtilities.StringToInt(szaData(iIndex))
                        Case 3 : iDay = cUtilities.StringToInt(szaData(iIndex))
                        Case 4 : iMonth = cUtilities.StringToInt(szaData(iIndex))
                        Case 5 : iYear = cUtilities.StringToInt(szaData(iIndex))
                        Case 6 : iHour = cUtilities.StringToInt(szaData(iIndex))
                        Case 7 : iMinute = cUtilities.StringToInt(szaData(iIndex))
                        Case 8
                            iSecond = cUtilities.StringToInt(szaData(iIndex))
                            ' The arrival date is built only when the seconds field at index 8 is
                            ' present. Any of day, month, year, hour or minute that was empty is
                            ' still 0 at that point.
                            m_dtArivalTime = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
                        Case 9 : iDay1 = cUtilities.StringToInt(szaData(iIndex))
                        Case 10 : iMonth1 = cUtilities.StringToInt(szaData(iIndex))
                        Case 11 : iYear1 = cUtilities.StringToInt(szaData(iIndex))
                        Case 12 : iHour1 = cUtilities.StringToInt(szaData(iIndex))
                        Case 13 : iMinute1 = cUtilities.StringToInt(szaData(iIndex))
                        Case 14
                            iSecond1 = cUtilities.StringToInt(szaData(iIndex))
                            ' Same rule for the serving time: it is assembled only when index 14,
                            ' its seconds field, is non-empty.
                            ServingTime = cUtilities.MakeDate(iDay1, iMonth1, iYear1, iHour1, iMinute1, iSecond1)
                        Case 15 : m_szCustomerName = cUtilities.StringtoString(szaData(iIndex))
                        Case 16 : m_iCovers = cUtilities.StringToInt(szaData(iIndex))
                        Case 17 : m_szPhoneNo = cUtilities.StringtoString(szaData(iIndex))
                        Case 18 : m_lTableNo = cUtilities.StringToLong(szaData(iIndex))
                        Case 19 : m_szNotes = cUtilities.StringtoString(szaData(iIndex))
                        Case 20 : m_szGUID = cUtilities.StringtoString(szaData(iIndex))
                        Case 21 : m_eSMSStatus = cUtilities.StringToInt(szaData(iIndex))
                        Case 22 : m_lPagerID = cUtilities.StringToLong(szaData(iIndex))
                        Case 23 : m_szBillNo = cUtilities.StringtoString(szaData(iIndex))

                    End Select
                End If
            Next
        End Sub


        ''' <summary>
        ''' Integer codes stored in the SMSStatus column and sent as field 21 of the reply line.
        ''' </summary>
        Public Enum eSMSStatus
            eNotSent = 0
            eSentOK = 1
            eDeliveryOK = 2
            eSentNotDelivered = 3
            eError = 4
        End Enum

        ''' <summary>
        ''' Keeps the caller's GUID, so the record can be matched against an existing row by
        ''' SaveWithGUID; the arrival time is set to the moment of construction.
        ''' </summary>
        Public Sub New(ByVal szGuid As String)
            m_szGUID = szGuid
            m_dtArivalTime = System.DateTime.Now
        End Sub

        Public Sub New()
            ' Each record made this way gets a fresh GUID, which keeps it out of CleanUpRecords,
            ' since that method deletes only rows whose GUID is empty.
            m_szGUID = System.Guid.NewGuid().ToString
            m_dtArivalTime = System.DateTime.Now
        End Sub

        ''' <summary>
        ''' Orders records by arrival ticks, so an ascending sort puts the longest-waiting customer
        ''' first. If either argument is Nothing or is not a cWaitingListRec, an ArgumentException
        ''' is thrown.
        ''' </summary>
        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements System.Collections.IComparer.Compare
            If (TypeOf x Is cWaitingListRec And TypeOf y Is cWaitingListRec) = False Then
                Throw New System.ArgumentException("Objects to compare must be of type 'cWaitingListRec'")
            End If
            Dim cData1 As cWaitingListRec = CType(x, cWaitingListRec)
            Dim cData2 As cWaitingListRec = CType(y, cWaitingListRec)

            Dim lTime1 As Long = cData1.m_dtArivalTime.Ticks
            Dim lTime2 As Long = cData2.m_dtArivalTime.Ticks
            Return lTime1.CompareTo(lTime2)
        End Function

    End Class

End Class
