' Maps the FiscalisationClientID table through the cRecordset base class, with lookups keyed by
' identification type, search value, location and terminal number. The constructor registers the
' column layout and one four-column index in shared collections, so only the first instance builds
' them. GetClientId runs a lookup on that key and wraps the first matching row in the nested
' record class. The record class holds one row's values, and its Update, GetTssInit and SetTssInit
' each open a fresh recordset on the same key, so the type, search, location and terminal fields
' must be set first, either by InitFromDataBase, by Load or by assignment.
Imports System
Imports System.Data.SqlServerCe
Imports System.Resources
Imports System.ComponentModel
Imports System.Linq
Imports Newtonsoft.Json


Public Class cFiscalisationClientID

#Region "Inherited Methods"
    Inherits cRecordset

#Region "Collections"
    ''' <summary>
    ''' Shared by every instance and handed out through the overridden properties below, so all
    ''' instances use the same field and index definitions.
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

    Public Sub New()

        Me.TableName = "FiscalisationClientID"

        ''Info about Fields to be stored
        '''''''''''''''''''''************************************************'''''''''''''''''''''
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection

            With Me
                .AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
                .AddField("IdTypeUsed", cFieldInfo.enumdbFieldType.Int, 0, 10, True, "")
                .AddField("IdSearchUsed", cFieldInfo.enumdbFieldType.nVarCharField, 0, 150, False, "")
                .AddField("Location", cFieldInfo.enumdbFieldType.nVarCharField, 0, 10, False, "")
                .AddField("EcrNo", cFieldInfo.enumdbFieldType.Int, 0, 10, False, "")
                .AddField("ClientId", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "")
                .AddField("TssInit", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "")
                .AddField("NextDocId", cFieldInfo.enumdbFieldType.BIGINT, 0, 18, False, "")
            End With
        End If

        ''Info about Indexes to be stored
        '''''''''''''''''''''************************************************'''''''''''''''''''''
        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection()

            With Me
                ' The array starts empty (upper bound -1) and grows by one slot per column. It
                ' ends as four names in the same order the lookups use in their WHERE clauses.
                Dim szField(-1) As String

                ReDim Preserve szField(0)
                szField(0) = "IdTypeUsed"
                ReDim Preserve szField(1)
                szField(1) = "IdSearchUsed"
                ReDim Preserve szField(2)
                szField(2) = "Location"
                ReDim Preserve szField(3)
                szField(3) = "EcrNo"

                .AddIndex(1, szField, False)
            End With
        End If
    End Sub

#End Region

#End Region

#Region "Functions"
    ''' <summary>
    ''' Returns Nothing when the query cannot be opened or no row matches, and wraps only the first
    ''' row when several match. Each single quote is doubled so the value stays inside its SQL
    ''' literal: O'Neil becomes O''Neil. The enum is concatenated as its numeric value.
    ''' </summary>
    Public Function GetClientId(eIdType As cInterfaces.cRetailForceInterface.eIdentificationType, szIdSearch As String, szLocationCode As String, iTerminalNo As Long) As cFiscalisationClientIDRec
        Dim rec As cFiscalisationClientIDRec = Nothing
        Dim szSQL As String = "Select * From FiscalisationClientID Where IdTypeUsed = " & eIdType & " AND IdSearchUsed='" & Replace(szIdSearch, "'", "''") & "' AND Location='" & Replace(szLocationCode, "'", "''") & "' AND EcrNo=" & iTerminalNo
        If Me.Open(szSQL) Then
            If Not Me.EOF Then
                rec = New cFiscalisationClientIDRec
                rec.InitFromDataBase(Me)
            End If
        End If
        ' Close runs on every path, including a failed Open.
        Me.Close()
        Return rec
    End Function

    ''' <summary>
    ''' Left empty, so this table keeps no cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()


    End Sub

#End Region


    ''' <summary>
    ''' Holds one row in memory. The four key fields identify the row that Update, GetTssInit and
    ''' SetTssInit address.
    ''' </summary>
    Public Class cFiscalisationClientIDRec
        Public m_eType As cInterfaces.cRetailForceInterface.eIdentificationType
        Private m_szSearchType As String = ""
        Public m_szLocation As String = ""
        Public m_iEcrNo As Integer
        Private m_szClientId As String = ""
        Public m_bTssInit As Boolean
        Public m_lNextDocId As Long

        Public Property ClientId() As String
            Get
                ' Trims on read and maps Nothing to an empty string, so "AB12  " reads as "AB12".
                ' The stored value stays untrimmed, and Update writes that raw value.
                Return If(m_szClientId Is Nothing, String.Empty, Trim(m_szClientId))
            End Get
            Set(value As String)
                m_szClientId = value
            End Set
        End Property

        Public Property SearchType() As String
            Get
                Return If(m_szSearchType Is Nothing, String.Empty, Trim(m_szSearchType))
            End Get
            Set(value As String)
                m_szSearchType = Value
            End Set
        End Property


        ''' <summary>
        ''' Clears everything except m_eType, which keeps its previous value.
        ''' </summary>
        Sub Reset()
            m_szSearchType = ""
            m_szLocation = ""
            m_iEcrNo = 0
            m_szClientId = ""
            m_bTssInit = False
            m_lNextDocId = 0
        End Sub


        ''' <summary>
        ''' Expects rst to be positioned on a row. Unlike Load, this also reads NextDocId.
        ''' </summary>
        Public Sub InitFromDataBase(rst As cRecordset)
            m_eType = rst.IntValue("IdTypeUsed")
            m_szSearchType = rst.StringValue("IdSearchUsed")
            m_szLocation = rst.StringValue("Location")
            m_iEcrNo = rst.IntValue("EcrNo")
            m_szClientId = rst.StringValue("ClientId")
            m_bTssInit = rst.BoolValue("TssInit")
            m_lNextDocId = rst.LongValue("NextDocId")
        End Sub

        ''' <summary>
        ''' Refreshes only the flag. When no row matches, m_bTssInit keeps its current value.
        ''' </summary>
        Public Sub GetTssInit()
            Dim rstData As New cFiscalisationClientID
            Dim szSQL As String = "Select * From FiscalisationClientID Where IdTypeUsed = " & m_eType & " AND IdSearchUsed='" & Replace(m_szSearchType, "'", "''") & "' AND Location='" & Replace(m_szLocation, "'", "''") & "' AND EcrNo=" & m_iEcrNo
            If rstData.Open(szSQL, False) Then
                If Not rstData.EOF Then
                    m_bTssInit = rstData.Fields("TssInit")
                End If
            End If
            rstData.Close()
        End Sub

        ''' <summary>
        ''' The in-memory flag changes only after the database Update reports success, so a failed
        ''' write leaves both copies as they were.
        ''' </summary>
        Public Sub SetTssInit(bInit As Boolean)
            Dim rstData As New cFiscalisationClientID
            Dim szSQL As String = "Select * From FiscalisationClientID Where IdTypeUsed = " & m_eType & " AND IdSearchUsed='" & Replace(m_szSearchType, "'", "''") & "' AND Location='" & Replace(m_szLocation, "'", "''") & "' AND EcrNo=" & m_iEcrNo
            If rstData.Open(szSQL, False) Then
                If Not rstData.EOF Then
                    rstData.Edit()
                    rstData.Fields("TssInit") = bInit
                    If rstData.Update Then
                        m_bTssInit = bInit
                    End If
                End If
            End If

            rstData.Close()
        End Sub

        ''' <summary>
        ''' Edits the matching row or, when none exists, inserts one with the four key columns
        ''' filled from this object. ClientId and TssInit are written in both cases. NextDocId is
        ''' never written here. Returns False when the query cannot be opened or the write fails.
        ''' </summary>
        Public Function Update() As Boolean
            Dim rstData As New cFiscalisationClientID
            Dim bOk As Boolean = False
            Dim szSelect As String = "Select * From FiscalisationClientID Where IdTypeUsed = " & m_eType & " AND IdSearchUsed='" & Replace(m_szSearchType, "'", "''") & "' AND Location='" & Replace(m_szLocation, "'", "''") & "' AND EcrNo=" & m_iEcrNo
            If rstData.Open(szSelect, False) Then
                If Not rstData.EOF Then
                    rstData.Edit()
                Else
                    rstData.AddNew()
                    rstData.Fields("IdTypeUsed") = m_eType
                    rstData.Fields("IdSearchUsed") = m_szSearchType
                    rstData.Fields("Location") = m_szLocation
                    rstData.Fields("EcrNo") = m_iEcrNo
                End If
                rstData.Fields("ClientId") = m_szClientId
                rstData.Fields("TssInit") = m_bTssInit
                bOk = rstData.Update()
            End If
            rstData.Close()
            Return bOk
        End Function

        Public Function Load(szTypeId As String, szSearchType As String, szLocation As String, iEcrNo As Integer) As Boolean
            Dim rstData As New cFiscalisationClientID
            Dim bOk As Boolean = False
            ' Val turns the type text into a number: "3" gives 3 and "abc" gives 0. Formatting it
            ' with the invariant culture keeps the number as plain SQL digits whatever the current
            ' locale.
            Dim szSelect As String = "Select * From FiscalisationClientID Where IdTypeUsed = " & Val(szTypeId).ToString(Globalization.CultureInfo.InvariantCulture) & " AND IdSearchUsed='" & Replace(szSearchType, "'", "''") & "' AND Location='" & Replace(szLocation, "'", "''") & "' AND EcrNo=" & iEcrNo
            If rstData.Open(szSelect) Then
                ' When no row matches, every field keeps its earlier value and the result is
                ' False. NextDocId is not loaded here.
                If Not rstData.EOF Then
                    m_eType = rstData.IntValue("IdTypeUsed")
                    m_szSearchType = rstData.StringValue("IdSearchUsed")
                    m_szLocation = rstData.StringValue("Location")
                    m_iEcrNo = rstData.IntValue("EcrNo")
                    m_szClientId = rstData.StringValue("ClientId")
                    m_bTssInit = rstData.BoolValue("TssInit")
                    bOk = True
                End If
            End If
            ' Closes the recordset on every path before returning the result.
            rstData.Close()
            Return bOk
        End Function

    End Class

End Class
