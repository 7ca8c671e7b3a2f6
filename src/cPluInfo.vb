''' <summary>
''' Caches the PluInfo table, which holds notes and an image name per PLU, in a shared hashtable
''' keyed by PLU number with one cPluInfoRec per entry. Cache reloads every row through UpdateCache,
''' FindCache loads on first use, and RemoveCacheRec drops one PLU. CleanUpRecords deletes rows that
''' carry neither notes nor an image. Field, index and program metadata are shared collections
''' filled by the first constructor.
''' </summary>
Public Class cPluInfo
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
    ''' Maps PLU number to cPluInfoRec. It stays Nothing until first loaded.
    ''' </summary>
    Private Shared m_Cache As System.Collections.Hashtable = Nothing

    Sub New()
        MyBase.New()

        Me.TableName = "PluInfo"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            Me.AddProg(cProgramItems.enumProgramOptions.ePlus, "Plu Info", "frmPlus", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "PLU")
            Me.AddField("PluNotes", cFieldInfo.enumdbFieldType.nVarCharField, 0, 4000, False, "PluNotes")
            Me.AddField("PluImage", cFieldInfo.enumdbFieldType.StringField, 0, 50, False, "PluImage")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim arrFields(0) As String

            arrFields(0) = "PluNo"
            Me.AddIndex(1, arrFields, False)
        End If
    End Sub

    ''' <summary>
    ''' The key text must be numeric because it is converted to Long to match the cache keys. Empty
    ''' or Nothing keys are ignored.
    ''' </summary>
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 Then
            If m_Cache IsNot Nothing Then
                Dim key As Long = CType(szKey, Long)
                If m_Cache.Contains(key) Then
                    m_Cache.Remove(key)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives the PLU number as text, which RemoveCacheRec converts back to the Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.Fields("PluNo")
        End Get
    End Property

    ''' <summary>
    ''' Adds or refreshes the current row's entry. A second row with the same PLU overwrites the
    ''' first record's values rather than adding another.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cPluInfoRec
        Dim lPluNo As Long = CType(Me.Fields("PluNo"), Long)

        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        End If

        If m_Cache IsNot Nothing Then
            If m_Cache.ContainsKey(lPluNo) Then
                objRec = m_Cache(lPluNo)
            Else
                objRec = New cPluInfoRec
                m_Cache.Add(lPluNo, objRec)
            End If

            objRec.InitFromDatabase(Me)

        End If
    End Sub

    ''' <summary>
    ''' When Open fails, the cache is left empty but not Nothing, so FindCache won't reload it.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New System.Collections.Hashtable
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & Me.TableName & " Order By PluNo", True) Then
            Do Until EOF()
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' The argument is matched against the PLU number keys.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cPluInfoRec
        If m_Cache Is Nothing Then
            Me.Cache()
        End If

        If m_Cache.ContainsKey(lOffset) Then
            Return m_Cache(lOffset)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' A row is removed only when both PluNotes and PluImage are empty strings.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        ' Remove any blank images etc.
        Dim arrDel As New System.Collections.ArrayList
        Dim lID As Long
        Dim szNotes, szImage As String
        szNotes = String.Empty
        szImage = String.Empty

        If Me.Open("Select * From PluInfo", True) Then
            Do Until EOF()
                szNotes = Me.Fields("PluNotes")
                szImage = Me.Fields("PluImage")

                If szNotes.Length = 0 And szImage.Length = 0 Then
                    lID = CType(Me.Fields("ID"), Long)
                    arrDel.Add(lID)
                End If

                Me.MoveNext()
            Loop
        End If
        Me.Close()

        ' IDs are gathered during the scan and deleted only after Close, one DeleteALL per ID.
        ' This way the recordset isn't reused while it is still open on the scan.
        If arrDel.Count > 0 Then
            For Each lID In arrDel
                Me.DeleteALL("ID=" & lID.ToString)
            Next

            arrDel.Clear()
        End If
    End Sub
End Class
