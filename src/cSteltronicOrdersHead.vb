''' <summary>
''' Maps the SteltronicOrdersHead table, one row per order keyed by OrderRef with business date,
''' order time and status. The nested cSteltronicOrdersHeadRec is filled either from incoming order
''' JSON by DecodeJson or from the database by InitFromDataBase, which also loads its lines from
''' cSteltronicOrdersDet. AddOrder validates a decoded record, writes its head row, then replaces
''' all its detail rows. SetStatus moves an order between started, imported and paid, and GetOrder
''' returns a filled record. The record can also pack itself into a ChrW(31)-separated text line and
''' read one back.
''' </summary>
Public Class cSteltronicOrdersHead
  Inherits cRecordset
  ' Class access fields info
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  ''' <summary>
  ''' Built once by the first constructor call and shared by all instances.
  ''' </summary>
  Private Shared m_CollIndexes As cCollection
  ' Class access fields info
  Public Overrides ReadOnly Property IndexInfo() As cCollection
    Get
      Return (m_CollIndexes)
    End Get
  End Property

  Public Overrides ReadOnly Property ProgramInfo() As cCollection
    Get
      Return (m_CollProgramInfo)
    End Get
  End Property

  Public Overrides ReadOnly Property FieldInfo() As cCollection
    Get
      Return (m_FieldInfo)
    End Get
  End Property

  ''' <summary>
  ''' Does nothing for this table.
  ''' </summary>
  Public Overrides Sub UpdateCache()

  End Sub

  Public Sub New()
    MyBase.New()
    MyBase.TableName = "SteltronicOrdersHead"

    'This ensures FieldInfo Are only Loaded Once
    If (m_FieldInfo Is Nothing) Then
      'Created Once:For runtime use
      m_FieldInfo = New cCollection

      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
      AddField("OrderRef", cFieldInfo.enumdbFieldType.nVarCharField, 0, 12, False, String.Empty)
      AddField("BusinessDate", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, String.Empty)
      AddField("OrderTime", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False, String.Empty)
      ' Holds eStatusCode values as ints.
      AddField("StatusCode", cFieldInfo.enumdbFieldType.Int, 0, 40, False, String.Empty)

    End If

    ' Index 1 on OrderRef serves the lookups in SetStatus, GetOrder and AddOrder.
    If (m_CollIndexes Is Nothing) Then
      'Program Li Uses This
      m_CollIndexes = New cCollection
      Dim Fieldsc1(0) As String

      Fieldsc1(0) = "OrderRef"
      AddIndex(1, Fieldsc1, False)

    End If
  End Sub

#Region "Start Of Orders Methods - Do Not Modify"
  Private Function AddPLU(ByVal objKioskItem As cSteltronicOrdersDet.cSteltronicOrdersDetRec, _
                          ByVal szAppPath As String, _
                          ByVal szCurrSymbol As String, _
                          ByVal iPosLocation As Integer, _
                          ByVal iPriceLevel As Integer, _
                          ByVal objClerk As cClerkRec, _
                          ByVal objThisEcr As cECRRec, _
                          ByVal objMainSaleItem As cTransItem) As cTransItem

    Dim objPlu As New cPlu

    objPlu.FindCache(objKioskItem.m_lOffset)

    Return (Nothing)

  End Function

  ''' <summary>
  ''' Finds the head row by OrderRef and writes only StatusCode; detail lines are untouched. A
  ''' failed open, no matching row or a failed update each return an error result rather than
  ''' throwing.
  ''' </summary>
  Public Function SetStatus(ByVal szOrderID As String, ByVal eStatus As cSteltronicOrdersHeadRec.eStatusCode) As cAddOrderResult
    Dim objResult As New cAddOrderResult

    objResult.m_bError = False
    objResult.m_szError = String.Empty

    ' Single quotes are doubled, so an OrderRef of O'1 becomes 'O''1' in the SQL literal.
    If Me.Open("Select * From " & Me.TableName & " Where OrderRef='" & Replace(szOrderID, "'", "''") & "'", False) = True Then
      If (Me.EOF = False) Then
        Me.Edit()
        Me.Fields("StatusCode") = eStatus
        If Me.Update() = False Then
          objResult.m_bError = True
          objResult.m_szError = "Failed to update order"
        End If
      Else
        objResult.m_bError = True
        objResult.m_szError = "Order Not Found"
      End If
    Else
      objResult.m_bError = True
      objResult.m_szError = "Failed to open table: " & Me.GetLastError.Description
    End If
    ' Closed on every path so this instance can be reused by the next call.
    Me.Close()


    Return (objResult)

  End Function

  ''' <summary>
  ''' Returns the head row together with its lines, loaded through InitFromDataBase. m_objOrder is
  ''' set only when a row matches; otherwise the result carries "Order Not Found".
  ''' </summary>
  Public Function GetOrder(ByVal szOrderID As String) As cGetOrderResult
    Dim objResult As New cGetOrderResult

    objResult.m_bError = False
    objResult.m_szError = String.Empty
    If Me.Open("Select * From " & Me.TableName & " Where OrderRef='" & Replace(szOrderID, "'", "''") & "'", False) = True Then
      If Me.EOF = False Then
        objResult.m_objOrder = New cSteltronicOrdersHeadRec
        objResult.m_objOrder.InitFromDataBase(Me)
      Else
        objResult.m_bError = True
        objResult.m_szError = "Order Not Found"
      End If
    End If
    Me.Close()
    Return (objResult)
  End Function

  ''' <summary>
  ''' Checks run outermost first: an order exists, OrderRef is not empty, at least one line exists,
  ''' and every item line's PLU is cached. The first failure sets the error, and nothing is written.
  ''' An existing head row is overwritten only while it is still eOrderStarted, so a resent order
  ''' can refresh a started order but not an imported or paid one.
  ''' </summary>
  Public Function AddOrder(ByVal szAppPath As String, ByVal objKioskOrder As cSteltronicOrdersHeadRec) As cAddOrderResult
    Dim objResult As New cAddOrderResult

    If (objKioskOrder Is Nothing = False) Then
      If objKioskOrder.OrderRef.Length > 0 Then
        If (objKioskOrder.m_arrItems Is Nothing = False) Then
          If objKioskOrder.m_arrItems.Length > 0 Then
            Dim objPlu As New cPlu
            ' Only eItem lines carry PLU codes; lane lines skip the check. The loop stops at the
            ' first miss, so an uncached Offset of 123 gives "PLU Number 123 Does Not Exist".
            For Each objKioskItem As cSteltronicOrdersDet.cSteltronicOrdersDetRec In objKioskOrder.m_arrItems
              If objKioskItem.m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eItem Then
                If objPlu.FindCache(objKioskItem.m_lOffset) Is Nothing Then
                  'PLU Not Found
                  objResult.m_bError = True
                  objResult.m_szError = "PLU Number " & objKioskItem.m_lOffset & " Does Not Exist"
                  Exit For
                End If
              End If
            Next
            If objResult.m_bError = False Then
              If Me.Open("Select * From " & Me.TableName & " Where OrderRef='" & Replace(objKioskOrder.OrderRef, "'", "''") & "'", False) = True Then
                ' No row yet, so a new one is inserted and its OrderRef is set. An existing row
                ' already has it.
                If Me.EOF = True Then
                  Me.AddNew()
                  Me.Fields("OrderRef") = objKioskOrder.OrderRef
                Else

                  If Me.IntValue("StatusCode") = cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eOrderStarted Then
                    Me.Edit()
                  Else
                    objResult.m_bError = True
                    objResult.m_szError = "Order " & objKioskOrder.OrderRef & " Already Added"
                  End If
                End If
                If objResult.m_bError = False Then
                  Me.Fields("BusinessDate") = objKioskOrder.m_dtBusinessDate
                  Me.Fields("OrderTime") = objKioskOrder.m_dtOrderTime
                  Me.Fields("StatusCode") = objKioskOrder.m_eStatusCode
                  ' The head row is committed before the lines are touched. A later failure to
                  ' delete or save lines therefore leaves the head updated while an error is
                  ' returned.
                  If Me.Update = True Then
                    Dim objOrderDetTable As New cSteltronicOrdersDet
                    ' Every existing line for the order is deleted first, because each line's Save
                    ' only appends; without this a resent order would duplicate its lines.
                    If objOrderDetTable.Execute("Delete From " & objOrderDetTable.TableName & " Where OrderRef='" & Replace(objKioskOrder.OrderRef, "'", "''") & "'", True) = True Then
                      ' Every line is attempted even after one fails; the result only records that
                      ' some save failed.
                      For Each objOrderDetRec As cSteltronicOrdersDet.cSteltronicOrdersDetRec In objKioskOrder.m_arrItems
                        If objOrderDetRec.Save() = False Then
                          objResult.m_bError = True
                          objResult.m_szError = "Failed To Save Details"
                        End If
                      Next
                    Else
                      objResult.m_bError = True
                      objResult.m_szError = "Failed To Delete Order"
                    End If
                    objOrderDetTable.Close()

                  Else
                    objResult.m_bError = True
                    objResult.m_szError = "Failed To Update Order Table: " & Me.GetLastError.Description
                  End If
                End If
              Else
                objResult.m_bError = True
                objResult.m_szError = "Failed To Open Order Table: " & Me.GetLastError.Description
              End If
              ' Runs for every outcome after validation passed, including open and update
              ' failures.
              Me.Close()
            End If
          Else
            objResult.m_bError = True
            objResult.m_szError = "No Order Items"
          End If
        Else
          objResult.m_bError = True
          objResult.m_szError = "No Order Items"
        End If
      Else
        objResult.m_bError = True
        objResult.m_szError = "No Order Ref"
      End If
    Else
      objResult.m_bError = True
      objResult.m_szError = "No Order"
    End If

    Return objResult
  End Function
#End Region

  Public Class cGetOrderResult
    Public m_bError As Boolean
    Public m_szError As String = String.Empty
    Public m_objOrder As cSteltronicOrdersHeadRec
  End Class

  ''' <summary>
  ''' m_bError False with an empty m_szError means success.
  ''' </summary>
  Public Class cAddOrderResult
    Public m_bError As Boolean
    Public m_szError As String = String.Empty
  End Class

  ''' <summary>
  ''' Implements IComparer so a list of records can be sorted by time of day through Compare.
  ''' </summary>
  Public Class cSteltronicOrdersHeadRec
    Implements IComparer
    Public m_lID As Long
    Private m_szOrderRef As String
    Public m_dtBusinessDate As DateTime
    Public m_dtOrderTime As DateTime
    Public m_eStatusCode As eStatusCode
    ''' <summary>
    ''' Holds item lines and lane lines together, grown one slot per AddItem. It stays Nothing until
    ''' the first line is added.
    ''' </summary>
    Public m_arrItems() As cSteltronicOrdersDet.cSteltronicOrdersDetRec
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Builds one line with each field followed by ChrW(31): "H", ID, OrderRef, business day, month
    ''' and year, order day, month, year, hour, minute and second, then status as an int. It ends
    ''' with a line feed. Numbers are not padded, so 5 March gives "5" then "3".
    ''' </summary>
    Public Function TrackInfoReply() As String
      Dim szData As String = String.Empty
      szData &= "H" & ChrW(31)

      szData &= m_lID & ChrW(31)
      szData &= m_szOrderRef & ChrW(31)
      szData &= m_dtBusinessDate.Day & ChrW(31)
      szData &= m_dtBusinessDate.Month & ChrW(31)
      szData &= m_dtBusinessDate.Year & ChrW(31)
      szData &= m_dtOrderTime.Day & ChrW(31)
      szData &= m_dtOrderTime.Month & ChrW(31)
      szData &= m_dtOrderTime.Year & ChrW(31)
      szData &= m_dtOrderTime.Hour & ChrW(31)
      szData &= m_dtOrderTime.Minute & ChrW(31)
      szData &= m_dtOrderTime.Second & ChrW(31)
      szData &= CInt(m_eStatusCode) & ChrW(31)

      If (szData.Length > 0) Then
        Return (szData & vbLf)
      Else
        Return (String.Empty)
      End If
    End Function

    ''' <summary>
    ''' Splits on ChrW(31) and assigns by position in TrackInfoReply's layout. Only positions 1
    ''' (ID), 2 (OrderRef) and 12 (status) set members. Empty fields leave the member unchanged, and
    ''' the text after the last separator, index 13, matches no case.
    ''' </summary>
    Public Sub DecodeTrackInfoReply(ByVal szData As String)
      Dim arr() As String = Split(szData, ChrW(31))

      For x As Integer = 0 To arr.Length - 1
        If Not arr(x) Is Nothing Then
          If arr(x).Length > 0 Then
            Select Case x
              Case 0
              Case 1
                m_lID = cUtilities.StringToLong(arr(x))

              Case 2
                m_szOrderRef = cUtilities.StringtoString(arr(x))
              Case 3
                cUtilities.StringToInt(arr(x))
              Case 4
                cUtilities.StringToInt(arr(x))
              Case 5
                cUtilities.StringToInt(arr(x))
              Case 6
                cUtilities.StringToInt(arr(x))
              Case 7
                cUtilities.StringToInt(arr(x))
              Case 8
                cUtilities.StringToInt(arr(x))
              Case 9
                cUtilities.StringToInt(arr(x))
              Case 10
                cUtilities.StringToInt(arr(x))
              Case 11
                cUtilities.StringToInt(arr(x))
              Case 12
                m_eStatusCode = cUtilities.StringToInt(arr(x))
            End Select
          End If
        End If
      Next
    End Sub

    ''' <summary>
    ''' Grows the array by one slot with ReDim Preserve on each call, starting at index 0 when the
    ''' array is Nothing. The new line always goes last.
    ''' </summary>
    Public Sub AddItem(objItem As cSteltronicOrdersDet.cSteltronicOrdersDetRec)
      Dim iIndex As Integer
      If m_arrItems Is Nothing Then
        iIndex = 0
      Else
        iIndex = m_arrItems.Length
      End If
      ReDim Preserve m_arrItems(iIndex)
      m_arrItems(iIndex) = objItem

    End Sub

    ''' <summary>
    ''' Expects year/month/day with the year first. "24/3/15" gives year 2024, month 3, day 15,
    ''' because years under 2000 get 2000 added. Hour, minute and second stay 0. Any count of parts
    ''' other than three passes zeros for all of day, month and year to MakeDate.
    ''' </summary>
    Public Function decodeDate(szDate As String) As Date
      Dim arrDate() As String = szDate.Split(New Char() {"/"c})
      Dim iDay As Integer
      Dim iMonth As Integer
      Dim iYear As Integer
      Dim iHour As Integer
      Dim iMinute As Integer
      Dim iSecond As Integer

      If arrDate.Length = 3 Then
        iYear = cUtilities.StringToInt(arrDate(0))
        iMonth = cUtilities.StringToInt(arrDate(1))
        iDay = cUtilities.StringToInt(arrDate(2))
        If iYear < 2000 Then
          iYear += 2000
        End If
      End If
      Return cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)

    End Function

    ''' <summary>
    ''' Expects hour:minute:second and takes day, month and year from dtDate. "14:05:30" on the
    ''' business date gives that day at 14:05:30. Any count of parts other than three gives dtDate
    ''' at hour 0. The under-2000 adjustment here applies to dtDate's year.
    ''' </summary>
    Public Function decodeTime(szTime As String, dtDate As Date) As Date
      Dim arrDate() As String = szTime.Split(New Char() {":"c})
      Dim iDay As Integer = dtDate.Day
      Dim iMonth As Integer = dtDate.Month
      Dim iYear As Integer = dtDate.Year
      Dim iHour As Integer
      Dim iMinute As Integer
      Dim iSecond As Integer

      If arrDate.Length = 3 Then
        iHour = cUtilities.StringToInt(arrDate(0))
        iMinute = cUtilities.StringToInt(arrDate(1))
        iSecond = cUtilities.StringToInt(arrDate(2))
        If iYear < 2000 Then
          iYear += 2000
        End If
      End If
      Return cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)

    End Function

    ''' <summary>
    ''' Reads senderRef, orderDate, orderHour, the lanenumbers array and the items array. It adds
    ''' one eItem line per items element, then one eLaneNumber line per non-empty lane number, so
    ''' items always precede lanes in m_arrItems. Lane lines are added only when the items array has
    ''' at least one element.
    ''' </summary>
    Public Sub DecodeJson(ByVal szJson As String)
      Dim objReader As New cSimpleJSONRead(szJson)
      Dim objField As cSimpleJSONRead.cFieldRec
      Dim objItem As cSteltronicOrdersDet.cSteltronicOrdersDetRec
      Dim arrLaneNos As New ArrayList

      m_szOrderRef = objReader("senderRef")
      m_dtBusinessDate = decodeDate(objReader("orderDate"))
      ' Must follow the date decode, because the time borrows its day, month and year from
      ' m_dtBusinessDate.
      m_dtOrderTime = decodeTime(objReader("orderHour"), m_dtBusinessDate)
      arrLaneNos = objReader.GetArray("lanenumbers")
      objField = objReader.GetValue("items")
      If (objField Is Nothing = False) AndAlso objField.m_iMaxArray > -1 Then
        For x As Integer = 0 To objField.m_iMaxArray
          objItem = New cSteltronicOrdersDet.cSteltronicOrdersDetRec
          objItem.Decode(objField.m_szField, objReader, x)
          objItem.m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eItem
          ' Each line gets the order's OrderRef so its own Save links it to this head row.
          objItem.m_szOrderRef = m_szOrderRef
          AddItem(objItem)
        Next
        If (arrLaneNos Is Nothing = False) Then
          For Each szLaneNo As String In arrLaneNos
            If (szLaneNo Is Nothing = False) AndAlso szLaneNo.Length > 0 Then
              objItem = New cSteltronicOrdersDet.cSteltronicOrdersDetRec
              ' The lane number goes into Offset, where GetLaneOrder queries it, and into
              ' Description as the original text.
              objItem.m_lOffset = cUtilities.StringToLong(szLaneNo)
              objItem.m_szDescription = szLaneNo
              objItem.m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eLaneNumber
              objItem.m_szOrderRef = m_szOrderRef
              AddItem(objItem)
            End If
          Next
        End If
      End If
    End Sub

    ''' <summary>
    ''' Stored as ints in StatusCode and written by TrackInfoReply, so changing these numbers
    ''' changes the meaning of stored rows.
    ''' </summary>
    Enum eStatusCode
      eOrderStarted = 0
      eOrderImported = 1
      eOrderPaid = 2
    End Enum

    ''' <summary>
    ''' eOrderImported shows as "Refresh". Any value outside the enum gives an empty string.
    ''' </summary>
    Public ReadOnly Property StatusString As String
      Get
        Select Case m_eStatusCode
          Case = eStatusCode.eOrderStarted
            Return "Started"
          Case = eStatusCode.eOrderImported
            Return "Refresh"
          Case = eStatusCode.eOrderPaid
            Return "Paid"
        End Select
        Return String.Empty
      End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when m_szOrderRef is Nothing, so Length checks in AddOrder and Save
    ''' do not fail on a record never given a ref.
    ''' </summary>
    Public Property OrderRef As String
      Get
        If m_szOrderRef Is Nothing Then
          Return String.Empty
        Else
          Return m_szOrderRef
        End If
      End Get
      Set(value As String)
        m_szOrderRef = value
      End Set
    End Property

    ''' <summary>
    ''' The caller must already have positioned rst with AddNew or Edit. The result is Update's
    ''' success flag.
    ''' </summary>
    Public Function UpdateRecordSet(ByVal rst As cKioskOrders) As Boolean
      rst.Fields("OrderRef") = m_szOrderRef
      rst.Fields("BusinessDate") = m_dtBusinessDate
      rst.Fields("OrderTime") = m_dtOrderTime
      rst.Fields("StatusCode") = m_eStatusCode
      Return rst.Update
    End Function

    ''' <summary>
    ''' Writes the head fields to the KioskOrders table through cKioskOrders, inserting when no row
    ''' has this OrderRef and editing otherwise; lines are not saved. An empty OrderRef or a failed
    ''' open returns False.
    ''' </summary>
    Public Function Save() As Boolean
      Dim rst As New cKioskOrders
      Dim bResult As Boolean
      If OrderRef.Length > 0 Then
        If rst.Open("Select * From KioskOrders Where OrderRef='" & Replace(OrderRef, "'", "''") & "'", False) Then
          If rst.EOF = True Then
            rst.AddNew()
            rst.Fields("OrderRef") = OrderRef
          Else
            rst.Edit()
          End If
          bResult = UpdateRecordSet(rst)
        End If
        rst.Close()
      End If
      Return bResult
    End Function

    ''' <summary>
    ''' Copies the current row of rst, then opens a separate cSteltronicOrdersDet and appends each
    ''' of the order's lines through AddItem. The new lines are added after any already in
    ''' m_arrItems, so it is meant for a fresh record, as GetOrder uses it.
    ''' </summary>
    Public Sub InitFromDataBase(ByVal rst As cSteltronicOrdersHead)

      m_lID = rst.LongValue("ID")
      m_szOrderRef = rst.StringValue("OrderRef")
      m_dtBusinessDate = rst.DateValue("BusinessDate")
      m_dtOrderTime = rst.DateValue("OrderTime")
      m_eStatusCode = rst.IntValue("StatusCode")

      'Load Items
      Dim rstDETs As New cSteltronicOrdersDet
      If rstDETs.Open("Select * From " & rstDETs.TableName & " Where OrderRef='" & Replace(m_szOrderRef, "'", "''") & "'", False) = True Then
        If rstDETs.EOF = False Then
          While rstDETs.EOF = False
            Dim objThisDet As New cSteltronicOrdersDet.cSteltronicOrdersDetRec
            objThisDet.InitFromDataBase(rstDETs)
            AddItem(objThisDet)
            rstDETs.MoveNext()
          End While
        End If
      End If
      rstDETs.Close()

    End Sub

    ''' <summary>
    ''' Joins the Offset of each lane line with ", ", so lanes 3 and 7 give "3, 7". Item lines are
    ''' ignored, and the result is empty when there are no lane lines.
    ''' </summary>
    Public ReadOnly Property LaneNos As String
      Get
        Dim szArrivalOrDeparture As String = String.Empty
        If (m_arrItems Is Nothing = False) Then
          For Each objItem As cSteltronicOrdersDet.cSteltronicOrdersDetRec In m_arrItems
            If objItem.m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eLaneNumber Then
              If szArrivalOrDeparture.Length > 0 Then
                szArrivalOrDeparture &= ", "
              End If
              szArrivalOrDeparture &= objItem.m_lOffset
            End If
          Next
        End If
        Return szArrivalOrDeparture
      End Get

    End Property

    ''' <summary>
    ''' Hour and minute padded to two digits with no separator, so 9:05 gives "0905". This makes
    ''' string order match time-of-day order.
    ''' </summary>
    Public ReadOnly Property OrderTimeString As String
      Get
        Return m_dtOrderTime.Hour.ToString.PadLeft(2, "0"c) & m_dtOrderTime.Minute.ToString.PadLeft(2, "0"c)
      End Get
    End Property

    ''' <summary>
    ''' Orders records by OrderTimeString only, ignoring the date and seconds. It throws
    ''' ArgumentException when either argument is not a cSteltronicOrdersHeadRec. No fields of Me
    ''' are read, so any instance can serve as the comparer.
    ''' </summary>
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
      If (TypeOf x Is cSteltronicOrdersHeadRec) = False Or (TypeOf y Is cSteltronicOrdersHeadRec) = False Then
        Throw New ArgumentException("Objects to compare must be of type 'cOrderRec'")
      Else
        Dim objOrder1 As cSteltronicOrdersHeadRec = CType(x, cSteltronicOrdersHeadRec)
        Dim objOrder2 As cSteltronicOrdersHeadRec = CType(y, cSteltronicOrdersHeadRec)
        Dim szTime1 As String = objOrder1.OrderTimeString
        Dim szTime2 As String = objOrder2.OrderTimeString
        Return szTime1.CompareTo(szTime2)
      End If

    End Function

  End Class


End Class
