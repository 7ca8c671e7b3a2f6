Imports System.IO

Public Class cFiscalisationErrors
  Inherits cRecordset

#Region "Declarations"
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection
#End Region


  Public Class cFiscalisationErrorsRec
    Private m_lID As Long
    Private m_dtDateTime As Date
    Private m_szErrorMessage As String
    Private m_szFileName As String
    Private m_iDocType As Integer
    Private m_szClientId As String
    Private m_szDocNo As String
    Private m_lDocRevision As Long
    Private m_lDocStartTime As Long


    Public Property ErrorMessage() As String
      Get
        If m_szErrorMessage Is Nothing Then Return String.Empty
        Return Trim(m_szErrorMessage)
      End Get
      Set(ByVal value As String)
        m_szErrorMessage = value
      End Set
    End Property

    Public Property FileName() As String
      Get
        If m_szFileName Is Nothing Then Return String.Empty
        Return Trim(m_szFileName)
      End Get
      Set(ByVal value As String)
        m_szFileName = value
      End Set
    End Property


    Public Property ClientId() As String
      Get
        If m_szClientId Is Nothing Then Return String.Empty
        Return Trim(m_szClientId)
      End Get
      Set(ByVal value As String)
        m_szClientId = value
      End Set
    End Property

    Public Property DocNo() As String
      Get
        If m_szDocNo Is Nothing Then Return String.Empty
        Return Trim(m_szDocNo)
      End Get
      Set(ByVal value As String)
        m_szDocNo = value
      End Set
    End Property


    Public Property LogDateTime() As Date
      Get
        Return m_dtDateTime
      End Get
      Set(ByVal value As Date)
        m_dtDateTime = value
      End Set
    End Property

    Public Property DocType() As Integer
      Get
        Return m_iDocType
      End Get
      Set(ByVal value As Integer)
        m_iDocType = value
      End Set
    End Property

    Public Property DocRevision() As Long
      Get
        Return m_lDocRevision
      End Get
      Set(ByVal value As Long)
        m_lDocRevision = value
      End Set
    End Property

    Public Property DocStartTime() As Long
      Get
        Return m_lDocStartTime
      End Get
      Set(ByVal value As Long)
        m_lDocStartTime = value
      End Set
    End Property


    Public Sub Delete(ByVal szAppPath As String)
      Dim cRst As New cFiscalisationErrors

      If cRst.Execute("DELETE From FiscalisationErrors Where Id=" & m_lID, True) = True Then
        'Also delete the file
        cUtilities.DeleteFile(szAppPath & "Fiscal\Failed\" & FileName)
      End If


    End Sub

    Public Sub Update()
      Dim cRst As New cFiscalisationErrors

      If cRst.Open("Select * From FiscalisationErrors Where Id=" & m_lID) Then
        If cRst.EOF = False Then
          cRst.Edit()
          cRst.Fields("ErrorMessage") = m_szErrorMessage
          cRst.Fields("LogDateTime") = m_dtDateTime
          cRst.Fields("FileName") = m_szFileName
          cRst.Fields("DocType") = m_iDocType
          cRst.Fields("ClientId") = m_szClientId
          cRst.Fields("DocNo") = m_szDocNo
          cRst.Fields("DocRevision") = m_lDocRevision
          cRst.Fields("DocStartTime") = m_lDocStartTime
          cRst.Update()
        End If
      End If
      cRst.Close()
    End Sub

    Public Sub InitFromDataBase(ByVal rst As cRecordset)
      m_lID = rst.LongValue("Id")
      m_szErrorMessage = rst.StringValue("ErrorMessage")
      m_dtDateTime = rst.DateValue("LogDateTime")
      m_szFileName = rst.StringValue("FileName")
      m_iDocType = rst.IntValue("DocType")
      m_szClientId = rst.StringValue("ClientId")
      m_szDocNo = rst.StringValue("DocNo")
      m_lDocRevision = rst.LongValue("DocRevision")
      m_lDocStartTime = rst.LongValue("DocStartTime")
    End Sub

  End Class

  Public Sub New()
    TableName = "FiscalisationErrors"


    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
      AddField("LogDateTime", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False, "")
      AddField("ErrorMessage", cFieldInfo.enumdbFieldType.nVarCharField, 0, 2000, False, "")
      AddField("FileName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
      AddField("DocType", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
      AddField("ClientId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
      AddField("DocNo", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
      AddField("DocRevision", cFieldInfo.enumdbFieldType.BIGINT, 0, 50, False, "")
      AddField("DocStartTime", cFieldInfo.enumdbFieldType.BIGINT, 0, 50, False, "")
    End If

    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
    End If
  End Sub

  Public Sub AddNoError(ByVal szAppPath As String, ByVal szError As String, ByVal szJson As String, ByVal iDocType As Integer, ByVal szClientId As String,
                        ByVal szDocNo As String, lDocRevision As Long, lDocStartTime As Long, ByVal eDocType As Integer)
    Dim szSentDirectory As String = szAppPath & "Fiscal\Sent"
    Dim szFileName As String

    If cUtilities.DirectoryExists(szSentDirectory) AndAlso szJson.Length > 0 Then
      szFileName = CType(eDocType, String) & "-" & System.Guid.NewGuid.ToString & ".txt"
      cUtilities.WriteToFile(szSentDirectory & "\" & szFileName, szJson, False)
    End If
  End Sub

  Public Sub AddError(ByVal szAppPath As String, ByVal szError As String, ByVal szJson As String, ByVal iDocType As Integer, ByVal szClientId As String,
                      ByVal szDocNo As String, lDocRevision As Long, lDocStartTime As Long, ByVal eDocType As Integer)

    Dim szFailedDirectory As String = szAppPath & "Fiscal\Failed"
    Dim bOk As Boolean
    Dim szFileName As String = ""

    If cUtilities.DirectoryExists(szFailedDirectory) Then
      bOk = True
      If szJson.Length > 0 Then
        szFileName = CType(eDocType, String) & "-" & System.Guid.NewGuid.ToString & ".txt"
        bOk = cUtilities.WriteToFile(szFailedDirectory & "\" & szFileName, szJson, False)
      End If

      If bOk Then
        If Open("Select * From " & TableName & " Where ID=-1") Then
          AddNew()
          Fields("LogDateTime") = Date.Now
          Fields("ErrorMessage") = szError
          Fields("FileName") = szFileName
          Fields("DocType") = iDocType
          Fields("ClientId") = szClientId
          Fields("DocNo") = szDocNo
          Fields("DocRevision") = lDocRevision
          Fields("DocStartTime") = lDocStartTime
          Update()
        End If
        Close()
      End If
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

  Public Overrides Sub UpdateCache()

  End Sub

End Class
