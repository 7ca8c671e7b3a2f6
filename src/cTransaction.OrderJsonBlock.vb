' Appends a named JSON array of order item objects to a shared builder, adding a leading comma
' when the builder already has content, and exposes an integrator id.
Option Explicit On

Imports Newtonsoft.Json
Imports System.Text
Imports System.Data.SqlServerCe

Partial Public Class cTransaction

  Public Property IntegratorId() As String
    Get
      ' A Nothing value reads back as an empty string.
      Return If(m_szIntegratorId Is Nothing, String.Empty, m_szIntegratorId)
    End Get
    Set(value As String)
      m_szIntegratorId = value
    End Set
  End Property

  Private Sub CreateOrderJsonBlock(szObjectName As String, arrItems As ArrayList, ByRef szSubJSON As StringBuilder, szLF As String, arrAdjustmentKeys As Hashtable, bAllDeleted As Boolean, iOrderType As Integer, iTransPOS As Integer)

    ' An empty list writes nothing, not even an empty array or comma.
    If arrItems.Count = 0 Then

      Return

    End If

    Dim szArrayContents As New StringBuilder("")

    If szSubJSON.Length > 0 Then

      szSubJSON.Append(",")

    End If

    szSubJSON.Append(cUtilities.AddJSONField(szObjectName, "[", False, False) & szLF)

    For Each oItem As cPluConsolidator.cPluConsolidatedRec In arrItems

      ' Commas go only between items, so there is no trailing comma.
      If szArrayContents.Length > 0 Then

        szArrayContents.Append(",")

      End If

      ' Each item's JSON is built with the same shared flags and keys.
      szArrayContents.Append(CreateOrderItemJSON(oItem, szLF, arrAdjustmentKeys, bAllDeleted, iOrderType, iTransPOS))

    Next

    szSubJSON.Append(szArrayContents.ToString)

    szSubJSON.Append(cUtilities.AddJSONField("", "]", False, False) & szLF)

  End Sub

End Class
