''' <summary>
''' Looks up stock-production history for a PLU and defines the metadata for the PluStockQtyHead
''' table. The constructor fills the shared field, program and index collections once, on the first
''' instance, and later instances reuse them. Each of the two shared query functions builds a
''' throwaway instance only to run a single-row SQL query through the inherited recordset. It reads
''' the row if there is one and closes the recordset before returning.
''' </summary>
Public Class cPluStockQtyHead
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    Private Shared m_Cache As Hashtable = Nothing


    Public Overrides ReadOnly Property IndexInfo As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides Sub UpdateCache()
    End Sub

    Public Overrides ReadOnly Property ProgramInfo As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    ''' <summary>
    ''' TableName is set on every instance, but the shared collections are only built while still
    ''' Nothing, so the field and index definitions are added once.
    ''' </summary>
    Public Sub New()
        TableName = "PluStockQtyHead"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("ProductionDateTime", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False)
            AddField("BusinessDate", cFieldInfo.enumdbFieldType.DateTime, 0, 15, False)
        End If

        If m_CollIndexes Is Nothing Then
            ' -------------------------------------------
            ' Setup sorted index on production date
            ' -------------------------------------------
            m_CollIndexes = New cCollection()
            Dim strFields(0) As String
            strFields(0) = "ProductionDateTime"
            AddIndex(1, strFields, False)
        End If
    End Sub


    ''' <summary>
    ''' Joins each header to its detail rows and keeps those for the PLU. Ordering by production
    ''' time descending makes TOP(1) yield the latest run that made it. With no matching row the
    ''' result keeps its defaults: zero ID and quantity, default Date and no error. Only a failed
    ''' Open sets the error flag and text.
    ''' </summary>
    Public Shared Function GetProductionDate(lPluNo As Long) As cGetProductionDateResult
        Dim objResult As New cGetProductionDateResult
        Dim szSQL As String = ""

        szSQL &= "SELECT TOP(1) PluStockQtyHead.ID, PluStockQtyHead.ProductionDateTime, PluStockQtyDet.PluNo, PluStockQtyDet.QuantityMade FROM PluStockQtyHead "
        szSQL &= "INNER JOIN PluStockQtyDet ON PluStockQtyHead.ID = PluStockQtyDet.HeaderId WHERE (PluStockQtyDet.PluNo = " & lPluNo & ") "
        szSQL &= "ORDER BY PluStockQtyHead.ProductionDateTime DESC"
        Dim objRec As New cPluStockQtyHead
        If objRec.Open(szSQL) Then
            If Not objRec.EOF Then
                objResult.m_dtLastProductionDate = objRec.DateValue("ProductionDateTime")
                objResult.m_lLastProductionID = objRec.LongValue("ID")
                objResult.m_dLastProductionQty = objRec.DoubleValue("QuantityMade")
            End If
        Else
            objResult.m_bError = True
            objResult.m_szError = objRec.GetLastError().Description
        End If
        objRec.Close()
        Return objResult
    End Function

    ''' <summary>
    ''' Returns the default Date value, not a null, when the PLU is zero, when no adjustment row
    ''' exists or when the query fails, so callers cannot tell those cases apart.
    ''' </summary>
    Public Shared Function GetMostRecentAdjustmentDate(lPluNo As Long) As Date
        If lPluNo = 0 Then
            Return Nothing
        End If

        Dim dtResult As DateTime = Nothing

        Dim objRec As New cPluStockQtyHead

        If objRec.Open("SELECT TOP (1) DateTimeChanged FROM PluStockQtyAdjustments WHERE PluNo=" & lPluNo & " ORDER BY DateTimeChanged DESC") Then
            If Not objRec.EOF Then
                dtResult = objRec.DateValue("DateTimeChanged")
            End If
        End If
        objRec.Close()

        Return dtResult
    End Function

    Public Class cGetProductionDateResult
        Public m_bError As Boolean
        Public m_szError As String = ""
        Public m_dtLastProductionDate As Date
        Public m_lLastProductionID As Long
        Public m_dLastProductionQty As Double
    End Class

End Class
