' Maps the KioskOrderVouchers table, where each row is one voucher tied to a kiosk order through
' the indexed KioskOrderID column. The nested cKioskOrderVoucher parses an order's JSON into an
' order id, a device id and an array of voucher records. cKioskOrderVoucherRec fills one record
' from a database row. UpdateCache is empty, so nothing from this table is cached.
Imports EposDatabase.cJobSheet

Public Class cKioskOrderVouchers
  Inherits cRecordset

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

  ''' <summary>
  ''' Left empty on purpose, so cache refreshes from the base class do nothing for this table.
  ''' </summary>
  Public Overrides Sub UpdateCache()
  End Sub

  Public Sub New()
    MyBase.New()

    TableName = "KioskOrderVouchers"

    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField)
      AddField("KioskOrderID", cFieldInfo.enumdbFieldType.BIGINT, , 10)
      AddField("VoucherCode", cFieldInfo.enumdbFieldType.nVarCharField, , 40)
      AddField("VoucherSystem", cFieldInfo.enumdbFieldType.Int, , 15)
      AddField("StatusCode", cFieldInfo.enumdbFieldType.Int, , 40)
      AddField("AdjustmentNo", cFieldInfo.enumdbFieldType.BIGINT, , 10)
      AddField("StringData2", cFieldInfo.enumdbFieldType.nVarCharField, , 240)
      AddField("ReaderType", cFieldInfo.enumdbFieldType.Int, , 15)
      AddField("TransactionRef", cFieldInfo.enumdbFieldType.nVarCharField, , 140)
      AddField("RedeptionID", cFieldInfo.enumdbFieldType.nVarCharField, , 140)
      AddField("DiscountID", cFieldInfo.enumdbFieldType.BIGINT, , 10)
      AddField("TotalValue", cFieldInfo.enumdbFieldType.NumericField, 2, 12)
    End If

    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
      ' Indexing KioskOrderID lets all vouchers of one order be read together.
      AddIndex(1, New String() {"KioskOrderID"})
    End If
  End Sub

  Public Class cKioskOrderVoucher
    ''' <summary>
    ''' Stays Nothing, not an empty array, when the JSON has no voucheritems or the array is empty.
    ''' </summary>
    Public m_arrVouchers() As cKioskOrderVoucherRec
    Public m_szOrderID As String = String.Empty
    Public m_szDeviceID As String = String.Empty

    ''' <summary>
    ''' Reads the top-level "id" and "deviceid", then uses each element name from "voucheritems" as
    ''' the path for that voucher's fields. New records are appended, so a second call on the same
    ''' object adds to the earlier vouchers.
    ''' </summary>
    Public Sub DecodeOrderJSON(ByVal szJSON As String)
      Dim objParse As New cSimpleJSONRead(szJSON)
      Dim objRec As cKioskOrderVoucherRec
      Dim objFld As cSimpleJSONRead.cFieldRec

      m_szOrderID = objParse.Value("id")
      m_szDeviceID = objParse.Value("deviceid")

      objFld = objParse.GetValue("voucheritems")
      If Not objFld Is Nothing Then
        If objFld.ArrayFields.Count > 0 Then
          Dim iNewSize As Integer
          For Each sz As String In objFld.ArrayFields
            objRec = New cKioskOrderVoucherRec
            objRec.m_szVoucherCode = objParse.value(sz, "vouchercode")
            ' The number is read as a Long and then cast to the voucher system enum.
            objRec.m_eVoucherSystem = CType(objParse.GetLong(sz, "vouchersystem"), EposDatabase.FunctionFlags.cRedeemWebVoucher.enumVoucherSystem)
            objRec.m_eStatus = objParse.GetInteger(sz, "status")

            ' Grows the array by one each time: the first voucher goes at index 0, and the next at
            ' UBound + 1 = 1. ReDim Preserve copies the existing items on every step.
            If m_arrVouchers Is Nothing Then
              iNewSize = 0
            Else
              iNewSize = UBound(m_arrVouchers) + 1
            End If

            ReDim Preserve m_arrVouchers(iNewSize)
            m_arrVouchers(iNewSize) = objRec
          Next
        End If
      End If
    End Sub
  End Class

  Public Class cKioskOrderVoucherRec
    Public m_lHeaderID As Long
    Public m_eVoucherSystem As EposDatabase.FunctionFlags.cRedeemWebVoucher.enumVoucherSystem
    Public m_szVoucherCode As String
    Public m_eStatus As eStatusCode
    Public m_lAdjustmentNo As Long

    ''' <summary>
    ''' Reads only the header id, system, code, status and adjustment number. The other columns,
    ''' such as TotalValue, are left unread.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal rst As cRecordset)
      m_lHeaderID = rst.LongValue("KioskOrderID")
      m_eVoucherSystem = rst.IntValue("VoucherSystem")
      m_szVoucherCode = rst.StringValue("VoucherCode")
      m_eStatus = rst.IntValue("StatusCode")
      m_lAdjustmentNo = rst.LongValue("AdjustmentNo")
    End Sub
  End Class

  ''' <summary>
  ''' Numbered 0 to 3, which is the integer stored in StatusCode and read from the JSON "status".
  ''' </summary>
  Public Enum eStatusCode
    eUnknown
    eVerified
    eBurned
    eDeleted
  End Enum
End Class
