''' <summary>
''' Table class for the Clerks table, one row per clerk. The columns are the ones that
''' cClerkRec.InitFromDatabase reads and cClerkRec.Update writes. Rows are cached in a Shared
''' Hashtable keyed by ClerkID as a Long.
''' </summary>
Public Class cClerk
    Inherits cRecordset

    ''' <summary>
    ''' ClerkID of the reserved engineer clerk (see cClerkRec.InitEngineerClerk).
    ''' </summary>
    Private Const ENGINEER_CLERKID As Long = 999999999

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Keyed by ClerkID as a boxed Long, so every lookup must pass a Long. Nothing until first use.
    ''' </summary>
    Private Shared m_Cache As Hashtable = Nothing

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
    ''' The sign-on code of the engineer clerk. Like the other reserved clerks, its code is its
    ''' ClerkID.
    ''' </summary>
    Public Shared Function EngineerCode() As Long
        Return ENGINEER_CLERKID
    End Function

    Public Sub New()
        TableName = "Clerks"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eClerks, "Clerks", "frmClerks", 0, True, False, True, True, False, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' These column names must match cClerkRec.InitFromDatabase and cClerkRec.Update.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, "ClerkID")
            AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "Description")
            AddField("SignOnCode", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "SignOnCode")
            AddField("SwipeCardCode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "SwipeCardCode")
            AddField("DallasCode", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "DallasCode")
            AddField("SecurityLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SecurityLevel")
            AddField("SecurityLevelHandHeld", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SecurityLevelHandHeld")
            AddField("TrainingClerk", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "TrainingClerk")
            AddField("CashDrawer", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CashDrawer")
            AddField("JournalOnRight", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "JournalOnRight")
            AddField("OnlyAllowedOnEcr", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "OnlyAllowedOnEcr")
            AddField("OnlyAllowedOnPosLocation", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "OnlyAllowedOnPosLocation")
            AddField("PaymentOnlyOnECR", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PaymentOnlyOnECR")
            ' Two digits per job code, up to the 11 slots of cClerkRec.m_arrJobCodes.
            AddField("TAJobCodes", cFieldInfo.enumdbFieldType.nVarCharField, 0, 22, False, "TAJobCodes")
            AddField("ClerkDoesNotOpenDrawer", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ClerkDoesNotOpenDrawer")
            AddField("ClockOnDisabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ClockOnDisabled")
            AddField("JobRate01", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate01")
            AddField("JobRate02", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate02")
            AddField("JobRate03", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate03")
            AddField("JobRate04", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate04")
            AddField("JobRate05", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate05")
            AddField("JobRate06", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate06")
            AddField("JobRate07", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, "JobRate07")
            AddField("NoClerkOnDisplay", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "NoClerkOnDisplay")
            AddField("ClerkDisabled", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ClerkDisabled")
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            Dim szFields(0) As String
            szFields(0) = "ClerkID"
            AddIndex(1, szFields, False)
        End If
    End Sub

#Region "Cacheing"

    ''' <summary>
    ''' The ClerkID as text; RemoveCacheRec turns it back into the Long key.
    ''' </summary>
    Public Overrides ReadOnly Property CacheKey() As String
        Get
            Return CStr(LongValue("ClerkID"))
        End Get
    End Property

    Public Overrides Sub RemoveCacheRec(ByVal szKey As String)
        If szKey IsNot Nothing AndAlso szKey.Length > 0 AndAlso m_Cache IsNot Nothing Then
            Dim lClerkID As Long = CLng(szKey)
            If m_Cache.ContainsKey(lClerkID) Then
                m_Cache.Remove(lClerkID)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refreshes the cached record of the current row in place, so records already handed out
    ''' see the new values.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Dim objRec As cClerkRec
        Dim lClerkID As Long = LongValue("ClerkID")

        If m_Cache Is Nothing Then m_Cache = New Hashtable

        If m_Cache.ContainsKey(lClerkID) Then
            objRec = CType(m_Cache(lClerkID), cClerkRec)
        Else
            objRec = New cClerkRec
            m_Cache.Add(lClerkID, objRec)
        End If
        objRec.InitFromDatabase(Me)
    End Sub

    ''' <summary>
    ''' Rebuilds the cache from the table. The cache is empty, not Nothing, when Open fails.
    ''' </summary>
    Public Overrides Sub Cache()
        If m_Cache Is Nothing Then
            m_Cache = New Hashtable
        Else
            m_Cache.Clear()
        End If

        If Open("Select * From " & TableName & " Order By ClerkID", True) Then
            Do While Not EOF
                UpdateCache()
                MoveNext()
            Loop
        End If
        Close()
    End Sub

    ''' <summary>
    ''' Returns the cached clerk, or Nothing when the ClerkID is not in the table. The cache is
    ''' loaded on first use.
    ''' </summary>
    Public Function FindCache(ByVal lClerkID As Long) As cClerkRec
        If m_Cache Is Nothing Then Cache()

        If m_Cache.ContainsKey(lClerkID) Then
            Return CType(m_Cache(lClerkID), cClerkRec)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The cached clerk whose swipe card code equals szCode (both trimmed), or Nothing.
    ''' </summary>
    Public Function FindClerkBySwipeCardCode(ByVal szCode As String) As cClerkRec
        Return FindClerkByCode(szCode, False)
    End Function

    ''' <summary>
    ''' The cached clerk whose Dallas key code equals szCode (both trimmed), or Nothing.
    ''' </summary>
    Public Function FindClerkByDallasCode(ByVal szCode As String) As cClerkRec
        Return FindClerkByCode(szCode, True)
    End Function

    ''' <summary>
    ''' An empty code never matches, so clerks without a card or key are not found by one. When two
    ''' clerks share a code, which one is returned is not defined.
    ''' </summary>
    Private Function FindClerkByCode(ByVal szCode As String, ByVal bDallas As Boolean) As cClerkRec
        If szCode Is Nothing OrElse szCode.Trim.Length = 0 Then Return Nothing
        If m_Cache Is Nothing Then Cache()

        For Each objEntry As DictionaryEntry In m_Cache
            Dim objRec As cClerkRec = CType(objEntry.Value, cClerkRec)
            Dim szRecCode As String = If(bDallas, objRec.DallasCode, objRec.SwipeCardCode)
            If szRecCode = szCode.Trim Then
                Return objRec
            End If
        Next
        Return Nothing
    End Function

#End Region

End Class
