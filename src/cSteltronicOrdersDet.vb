''' <summary>
''' Maps the SteltronicOrdersDet table, which holds the lines of each order, linked to the head row
''' by OrderRef. LineType tells item lines apart from lane number lines. The constructor registers
''' field and index definitions once into shared collections, which the cRecordset base reads
''' through the overridden properties. The nested record class moves one line between JSON, a table
''' row and memory. GetLaneOrder uses the lane lines to find which order for a lane is still
''' started, asking cSteltronicOrdersHead for each candidate's status.
''' </summary>
Public Class cSteltronicOrdersDet
  Inherits cRecordset
  ' Class access fields info
  Private Shared m_FieldInfo As cCollection
  ''' <summary>
  ''' These collections are shared, so definitions registered by the first constructor call serve
  ''' every later instance.
  ''' </summary>
  Private Shared m_CollProgramInfo As cCollection
  ''' <summary>
  ''' Filled by the first constructor call: index 1 on OrderRef, and index 2 on Offset plus
  ''' LineType.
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

  Public Class cSteltronicOrdersDetRec
    ''' <summary>
    ''' Values are stored as ints in the LineType column.
    ''' </summary>
    Enum eLineType
      eNONE = 0
      eItem = 1
      eLaneNumber = 2
    End Enum

    Public m_szOrderRef As String
    Public m_iQty As Integer
    Public m_szDescription As String
    Public m_dTotalValue As Double
    ''' <summary>
    ''' Holds the PLU code for eItem lines and the lane number for eLaneNumber lines, which is how
    ''' GetLaneOrder finds lanes.
    ''' </summary>
    Public m_lOffset As Long
    Public m_eLineType As eLineType
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Derives a unit price from the line total: a total of 10 with quantity 4 gives 2.5. A
    ''' quantity of 0 or 1, or a zero total, returns the total unchanged, so a zero quantity never
    ''' divides.
    ''' </summary>
    Public ReadOnly Property PluPrice As Decimal
      Get
        If m_dTotalValue <> 0 AndAlso m_iQty <> 0 AndAlso m_iQty <> 1 Then
          Return m_dTotalValue / m_iQty
        Else
          Return m_dTotalValue
        End If
      End Get
    End Property

    Public Sub InitFromDataBase(ByVal rst As cSteltronicOrdersDet)
      m_szOrderRef = rst.StringValue("OrderRef")
      m_iQty = rst.IntValue("Qty")
      m_szDescription = rst.StringValue("Description")
      m_dTotalValue = rst.DoubleValue("TotalValue")
      m_lOffset = rst.LongValue("Offset")
      m_eLineType = rst.IntValue("LineType")
    End Sub

    Public ReadOnly Property Offset As Long
      Get
        Return m_lOffset
      End Get
    End Property

    ''' <summary>
    ''' Reads element x of the JSON array named szRoot, putting pluCode into Offset. LineType and
    ''' OrderRef are not set here; DecodeJson sets them after this call.
    ''' </summary>
    Public Sub Decode(ByVal szRoot As String, ByVal objReader As EposDatabase.cSimpleJSONRead, x As Integer)
      m_iQty = objReader.GetInteger(szRoot, x, "quantity")
      m_szDescription = objReader(szRoot, x, "name")
      m_dTotalValue = objReader.GetDouble(szRoot, x, "amount")
      m_lOffset = objReader.GetLong(szRoot, x, "pluCode")
    End Sub

    ''' <summary>
    ''' Opens the order's lines only to get a recordset to add to, then always appends a new row and
    ''' never edits existing ones. Callers must therefore delete old lines first, as AddOrder does,
    ''' or lines repeat. Returns False when the open fails.
    ''' </summary>
    Public Function Save() As Boolean
      Dim bResult As Boolean
      Dim rst As New cSteltronicOrdersDet
      If rst.Open("Select * From " & rst.TableName & " Where OrderRef='" & Replace(m_szOrderRef, "'", "''") & "'", False) = True Then
        rst.AddNew()
        rst.Fields("OrderRef") = m_szOrderRef
        rst.Fields("LineType") = m_eLineType
        rst.Fields("Qty") = m_iQty
        rst.Fields("Description") = m_szDescription
        rst.Fields("TotalValue") = m_dTotalValue
        rst.Fields("Offset") = m_lOffset
        bResult = rst.Update()
      Else
        rst.Close()
      End If
      rst.Close()
      Return bResult
    End Function

  End Class

  ''' <summary>
  ''' Collects the distinct OrderRefs that have a lane line for lLaneNo, the query index 2 serves.
  ''' Returns the first of them, in read order, whose head status is eOrderStarted. "Order Not
  ''' Found" means no lane line exists; "Order Already Imported" means every matching order has left
  ''' the started state.
  ''' </summary>
  Public Function GetLaneOrder(ByVal lLaneNo As Long) As cGetOrderResult
    Dim objResult As New cGetOrderResult
    objResult.m_bError = False
    objResult.m_szError = String.Empty
    objResult.m_szOrderNo = String.Empty
    Dim arrOrders As New ArrayList
    If Me.Open("Select * From " & Me.TableName & " Where Offset=" & lLaneNo & " AND LineType=" & cSteltronicOrdersDetRec.eLineType.eLaneNumber, False) = True Then
      While Me.EOF = False
        ' One order can carry several lane lines, so each OrderRef is kept once.
        If arrOrders.Contains(Me.StringValue("OrderRef")) = False Then
          arrOrders.Add(Me.StringValue("OrderRef"))
        End If
        Me.MoveNext()
      End While
      Dim objThisOrder As New cSteltronicOrdersHead()
      If arrOrders.Count = 0 Then
        objResult.m_bError = True
        objResult.m_szError = "Order Not Found"
      Else
        For Each szOrderref As String In arrOrders
          Dim objOrder As cSteltronicOrdersHead.cGetOrderResult = objThisOrder.GetOrder(szOrderref)
          If objOrder.m_objOrder.m_eStatusCode = cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eOrderStarted Then
            objResult.m_szOrderNo = szOrderref
            Exit For
          End If
        Next
        If objResult.m_szOrderNo.Length = 0 Then
          objResult.m_bError = True
          objResult.m_szError = "Order Already Imported"
        End If
      End If
    Else
      objResult.m_bError = True
      objResult.m_szError = "Failed To Open " & TableName
    End If
    ' Closes this instance's recordset on every path, so the instance can be opened again.
    Me.Close()

    Return objResult
  End Function

  Public Class cGetOrderResult
    Public m_bError As Boolean
    Public m_szError As String = String.Empty
    Public m_szOrderNo As String = String.Empty
  End Class

  Public Sub New()
    MyBase.New()
    MyBase.TableName = "SteltronicOrdersDet"

    'This ensures FieldInfo Are only Loaded Once
    If (m_FieldInfo Is Nothing) Then
      'Created Once:For runtime use
      m_FieldInfo = New cCollection

      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
      AddField("OrderRef", cFieldInfo.enumdbFieldType.nVarCharField, 0, 12, False, String.Empty)
      AddField("LineType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
      AddField("Qty", cFieldInfo.enumdbFieldType.Int, 0, 10, False, String.Empty)
      AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, String.Empty)
      AddField("TotalValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
      AddField("Offset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)

    End If

    ' Index 1 serves the OrderRef lookups used by Save, AddOrder's delete and InitFromDataBase.
    If (m_CollIndexes Is Nothing) Then
      'Program Li Uses This
      m_CollIndexes = New cCollection
      Dim Fieldsc1(0) As String
      Fieldsc1(0) = "OrderRef"
      AddIndex(1, Fieldsc1, False)

      ' Composite index matching GetLaneOrder's query on Offset and LineType.
      Dim Fieldsc2(1) As String
      Fieldsc2(0) = "Offset"
      Fieldsc2(1) = "LineType"
      AddIndex(2, Fieldsc2, False)

    End If
  End Sub


End Class
