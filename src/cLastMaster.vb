Option Strict On
Option Explicit On
Imports System.Data.Odbc

''' <summary>
''' Last master ECR record
''' </summary>
Public Class cLastMaster
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Separates the index info from add index to avoid script errors
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    ''' <summary>
    ''' Separates the ampfiled info from addfields to avoid script errors
    ''' </summary>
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
    ''' Update the cache of fields, indexes etc
    ''' </summary>
    Public Overrides Sub UpdateCache()
    End Sub

    ''' <summary>
    ''' Init object
    ''' </summary>
    Public Sub New()

        TableName = "LastMaster"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("EcrNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("EcrDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, String.Empty)
            AddField("IPAddress", cFieldInfo.enumdbFieldType.StringField, 0, 15, False, String.Empty)
            AddField("Location", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("HostName", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, String.Empty)
            AddField("LastComms", cFieldInfo.enumdbFieldType.DateTime, 0, 40, False, String.Empty)
            AddField("VLanNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection

            Dim arrfields(1) As String
            arrfields(0) = "EcrNo"
            arrfields(1) = "Location"
            AddIndex(1, arrfields, False)

        End If

    End Sub

    ''' <summary>
    ''' Update the last master table
    ''' </summary>
    ''' <param name="objEcr">The ECR object to save in the last master table</param>
    Public Shared Function UpdateLastMaster(ByVal objEcr As cECRRec) As Boolean

        Dim LastMaster As cLastMaster
        LastMaster = New cLastMaster
        UpdateLastMaster = False

        If LastMaster.Find(vbNullString, False) Then
            LastMaster.Edit()
        Else
            LastMaster.AddNew()
        End If

        LastMaster.Fields("EcrNo") = objEcr.EcrNo
        LastMaster.Fields("EcrDescription") = objEcr.Description
        LastMaster.Fields("IPAddress") = objEcr.IPAddress
        LastMaster.Fields("Location") = objEcr.EcrLocation
        LastMaster.Fields("HostName") = objEcr.HostName
        LastMaster.Fields("VLanNo") = objEcr.VLan

        If LastMaster.DataHasChanged Then
            UpdateLastMaster = LastMaster.Update()
        Else
            UpdateLastMaster = True
        End If

        LastMaster.Close()
    End Function

    ''' <summary>
    ''' Delete an ECR from the last master table
    ''' </summary>
    ''' <param name="iEcrNo">The EcrNo to delete</param>
    Public Shared Function RemoveLastMaster(ByVal iEcrNo As Integer) As Boolean

        Dim LastMaster As New cLastMaster()
        Return LastMaster.DeleteALL("EcrNo=" & CStr(iEcrNo))

    End Function

    ''' <summary>
    ''' Init last master record
    ''' </summary>
    ''' <param name="objEcr">ECR object to populate with last known values</param>
    Public Shared Function InitLastMaster(ByRef objEcr As cECRRec) As Boolean

        Dim Lastmaster As cLastMaster

        InitLastMaster = False
        If objEcr Is Nothing Then objEcr = New cECRRec

        objEcr.EcrNo = 0
        Lastmaster = New cLastMaster

        If Lastmaster.Find(vbNullString, False) = True Then

            objEcr.EcrNo = CInt(Lastmaster.Fields("EcrNo"))
            objEcr.Description = CStr(Lastmaster.Fields("EcrDescription"))
            objEcr.IPAddress = CStr(Lastmaster.Fields("IPAddress"))
            objEcr.EcrLocation = CInt(Lastmaster.Fields("Location"))
            objEcr.HostName = CStr(Lastmaster.Fields("HostName"))
            objEcr.VLan = CInt(Lastmaster.Fields("VLanNo"))
            InitLastMaster = True
        End If

        Lastmaster.Close()
    End Function


End Class
