Imports Microsoft.SqlServer.Server
Public Class cLoyaltyCard
    Inherits cRecordset

    ''' <summary>
    ''' Metadata lives in Shared fields, so only the first instance builds the program, field and
    ''' index descriptions. Later instances reuse them through the overridden ProgramInfo, FieldInfo
    ''' and IndexInfo properties.
    ''' </summary>
    Public Sub New()
        TableName = "LoyaltyCard"
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eLoyaltyCards, "Loyalty Cards", "", 0, True, False, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' ID is the key field, CardNo is a string 30 wide, and SchemeNo and Customer are
            ' numerics 10 wide.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("CardNo", cFieldInfo.enumdbFieldType.StringField, 0, 30, True, String.Empty)
            AddField("SchemeNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("Customer", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' A one-element array gives index 1 a single part, CardNo, which is the same column
            ' FindCard filters on.
            Dim szIndexParts(0) As String
            szIndexParts(0) = "CardNo"
            AddIndex(1, szIndexParts, False)
        End If
    End Sub
    Public Function FindCard(ByVal szCardNo As String) As Boolean
        ' The card number is appended to "CardNo=" exactly as given, with no quoting or escaping
        ' added here.
        Return Find("CardNo=" & szCardNo, True)
    End Function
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

    ' ******************************************************************************
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property
    Public Overrides Sub UpdateCache()
    End Sub
    ' ******************************************************************************
End Class
