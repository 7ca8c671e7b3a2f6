''' <summary>
''' Records each clerk's biometric consent date and last fingerprint-read date in the BioConsent
''' table, and keeps a shared in-memory copy of those rows keyed by clerk ID. The first instance
''' builds the shared field, program and index descriptions, and later instances reuse them.
''' LogConsent and LogFingerRead open the clerk's row, write dates and save it, while InDate reads
''' the last-read date back to judge whether it is recent. Cache loads every row through UpdateCache
''' into cBioConsentRec objects, and FindCache loads the cache on first lookup.
''' </summary>
Public Class cBioConsent
    Inherits cRecordset
#Region "Properties"
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared by all instances and keyed by the clerk ID as a Long, not as a string.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing
#End Region

    ''' <summary>
    ''' Returns True unless a row exists with a LastFingerRead later than year 2000 that is more
    ''' than iDays old. A missing row or a failed Open counts as in date. With iDays 30, a read 30.5
    ''' days ago gives False, because TotalDays keeps fractions.
    ''' </summary>
    Public Function InDate(ByVal lClerkID As Long, ByVal iDays As Integer) As Boolean
        ' "Purpose to check if the Fingerprint was read in the last xx number of days"
        Dim bInDate As Boolean = True
        If Me.Open("Select * From " & Me.TableName & " Where ClerkID=" & lClerkID, False) Then
            If (Not Me.EOF) Then
                Dim dtLastRead As Date = Me.DateValue("LastFingerRead")
                If dtLastRead.Year > 2000 Then
                    If (Date.Now - dtLastRead).TotalDays > iDays Then
                        bInDate = False
                    End If
                End If
            End If
        End If
        ' Runs whether or not Open succeeded.
        Me.Close()
        Return bInDate
    End Function
#Region "Internal Code"
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If (szKey IsNot Nothing) AndAlso (szKey.Length > 0) AndAlso (m_Cache IsNot Nothing) Then
            Dim lKey As Long
            ' Cache keys are Long, so a Long key is needed for lookup, and a non-numeric string
            ' makes CLng throw.
            lKey = CLng(szKey)
            If m_Cache.Contains(lKey) Then
                m_Cache.Remove(lKey)
            End If
        End If
    End Sub
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return Me.LongValue("ClerkID").ToString
        End Get
    End Property
    Public Overrides Sub DeleteCacheRec()
        Dim lKey As Long = Me.LongValue("ClerkID")
        If (m_Cache IsNot Nothing) AndAlso (m_Cache.ContainsKey(lKey) = True) Then
            m_Cache.Remove(lKey)
        End If
    End Sub
    ''' <summary>
    ''' Updates an existing entry in place, so a record already returned by FindCache shows the new
    ''' values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim lClerkID As Long = Me.LongValue("ClerkID")
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        End If
        If (m_Cache IsNot Nothing) Then
            Dim dbRec As cBioConsentRec
            If m_Cache.ContainsKey(lClerkID) Then
                dbRec = m_Cache(lClerkID)
            Else
                dbRec = New cBioConsentRec
                m_Cache.Add(lClerkID, dbRec)
            End If
            dbRec.InitFromDatabase(Me)
        End If
    End Sub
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
#End Region
#Region "Initialisation"
    Public Sub New()
        MyBase.new()
        Me.TableName = "BioConsent"
        ' Built only once per process, and then shared by every later instance.
        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eBioConsent, "BioConsent", "", 0, True, True, True, True, False, True, False, False, String.Empty, True, String.Empty)
        End If
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection()
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "Clerk")
            Me.AddField("BioConsentDate", cFieldInfo.enumdbFieldType.DateTime, 0, 12, False, "BioConsentDate")
            Me.AddField("LastFingerRead", cFieldInfo.enumdbFieldType.DateTime, 0, 12, False, "LastFingerRead")
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection

            ' The index covers ClerkID alone, which matches the lookups in InDate and the Log
            ' methods.
            Dim m_Fields(0) As String
            m_Fields(0) = "ClerkID"
            Me.AddIndex(1, m_Fields, False)
        End If
    End Sub
#End Region
#Region "Logging and Dates"
    ''' <summary>
    ''' Adds a row for the clerk if there is none, otherwise edits the existing row. Returns True
    ''' when nothing changed and no save was needed.
    ''' </summary>
    Public Function LogConsent(ByVal lClerkID As Long, ByVal dtDate As Date) As Boolean
        ' "Purpose to log consent to the Fingerprint was read "
        Dim bOK As Boolean = False
        If Me.Open("Select * From " & Me.TableName & " Where ClerkID=" & lClerkID, False) Then
            If (Me.EOF = True) Then
                Me.AddNew()
                Me.Fields("ClerkID") = lClerkID
            Else
                Me.Edit()
            End If
            Me.Fields("BioConsentDate") = dtDate
            ' A date of year 2000 or earlier sets only the consent date and leaves LastFingerRead
            ' as it was, which matches InDate ignoring such dates.
            If dtDate.Year > 2000 Then
                Me.Fields("LastFingerRead") = dtDate
            End If
            If Me.DataHasChanged Then
                bOK = Me.Update()
            Else
                bOK = True
            End If
        End If
        Me.Close()
        Return bOK
    End Function
    ''' <summary>
    ''' Only edits an existing row. For a clerk with no row it returns False, so LogConsent must
    ''' have created the row first.
    ''' </summary>
    Public Function LogFingerRead(ByVal lClerkID As Long, ByVal dtDate As Date) As Boolean
        ' "Purpose to log that the Fingerprint was read "
        Dim bOK As Boolean = False
        If Me.Open("Select * From " & Me.TableName & " Where ClerkID=" & lClerkID, False) Then
            If (Me.EOF = False) Then
                Me.Edit()
                Me.Fields("LastFingerRead") = dtDate
                If Me.DataHasChanged Then
                    bOK = Me.Update()
                Else
                    bOK = True
                End If
            End If
        End If
        Me.Close()
        Return bOK
    End Function

#End Region
#Region "Caching"
    ''' <summary>
    ''' Clears and refills the existing table on each call, so entries for deleted rows do not
    ''' survive a reload.
    ''' </summary>
    Public Overrides Sub Cache()
        ' "Purpose To cache the files"
        If (m_Cache Is Nothing) Then
            m_Cache = New Hashtable()
        Else
            m_Cache.Clear()
        End If

        If Me.Open("Select * from " & Me.TableName & " Order By ClerkID", True) Then
            Do While Not Me.EOF
                Me.UpdateCache()
                Me.MoveNext()
            Loop
        End If
        Me.Close()
    End Sub

    ''' <summary>
    ''' lOffset is a clerk ID. Returns Nothing when that clerk has no row, and loads the whole table
    ''' on the first call.
    ''' </summary>
    Public Function FindCache(ByVal lOffset As Long) As cBioConsentRec
        If (m_Cache Is Nothing) Then
            Me.Cache()
        End If
        Dim dbRec As cBioConsentRec
        If (m_Cache.ContainsKey(lOffset)) Then
            dbRec = m_Cache(lOffset)
        Else
            dbRec = Nothing
        End If
        Return dbRec
    End Function

#End Region

    ''' <summary>
    ''' Holds one row's values, copied from the current record by InitFromDatabase.
    ''' </summary>
    Public Class cBioConsentRec
        Public m_lClerkID As Long
        Public m_dtConsentDate As Date
        Public m_dtLastFingerRead As Date

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lClerkID = dbRec.LongValue("ClerkID")
            m_dtConsentDate = dbRec.DateValue("BioConsentDate")
            m_dtLastFingerRead = dbRec.DateValue("LastFingerRead")
        End Sub
    End Class
End Class
