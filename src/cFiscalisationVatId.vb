Imports System.Globalization

Public Class cFiscalisationVatId
  Inherits cRecordset

#Region "Declarations"
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection
#End Region


  Public Class cFiscalisationVatIdRec
    Public m_bError As Boolean
    Public m_szError As String = ""
    Public m_lId As Long
    Public m_dRate As Double


    Public Sub Decode(ByVal szData As String)
      m_lId = cUtilities.StringToLong(szData)
    End Sub
  End Class

  Public Sub New()
    TableName = "FiscalisationVatID"


    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
      AddField("Rate", cFieldInfo.enumdbFieldType.NumericField, 2, 12, True, "")
      AddField("VatId", cFieldInfo.enumdbFieldType.BIGINT, 0, 10, False, "")
    End If

    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
      Dim szFields() As String = {"Rate"}
      AddIndex(1, szFields, False)
    End If
  End Sub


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


  Public Function GetVatId(ByVal dRate As Double) As cFiscalisationVatIdRec
    Dim cRec As New cFiscalisationVatIdRec
    Dim szSQL As String

    szSQL = "Select * From FiscalisationVatID Where Rate=" & dRate.ToString(CultureInfo.InvariantCulture)
    If Open(szSQL) = True Then
      If EOF = False Then
        cRec.m_dRate = dRate
        cRec.m_lId = LongValue("VatId")
        cRec.m_bError = False
        cRec.m_szError = ""
      Else
        cRec.m_bError = True
        cRec.m_szError = "Not Found"
      End If
    Else
      cRec.m_bError = True
      cRec.m_szError = GetLastError.Description
    End If
    Close()

    Return cRec
  End Function

  Public Sub UpdateVatId(ByVal dRate As Double, ByVal lId As Long)
    Dim szSQL As String

    szSQL = "Select * From FiscalisationVatID Where Rate=" & dRate.ToString(CultureInfo.InvariantCulture)
    If Open(szSQL) = True Then
      If EOF = True Then
        AddNew()
        Fields("Rate") = dRate
      Else
        Edit()
      End If
      Fields("VatId") = lId
      If DataHasChanged Then
        Update()
      End If
    End If
    Close()
  End Sub

  Public Overrides Sub UpdateCache()
 
  End Sub

End Class
