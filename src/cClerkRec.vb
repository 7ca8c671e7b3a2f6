' Holds one clerk's settings in memory. InitFromDatabase loads them from a recordset row,
' including a packed string of two-digit job codes and seven job rates, and Update writes most of
' them back to the Clerks table by ClerkID. Read-only properties derive answers from the stored
' values: which cash drawer fires, which security level applies on a given till, and display
' names. Four reserved IDs, 999999996 to 999999999, mark built-in web, app, kiosk and engineer
' clerks; the Init methods set them up, and Description and ClerkNumberAndName recognise them.
' Clone gives a shallow copy.
Imports EposDatabase.FunctionFlags
''' <summary>
''' Most fields match Clerks columns by name. Job codes load from the single TAJobCodes column, and
''' the sign-on type is neither loaded nor saved.
''' </summary>
Public Class cClerkRec
    Implements System.ICloneable

    Private m_ClerkID As Long
    Private m_Description As String = String.Empty
    Private m_SignOnCode As Long
    Private m_SwipeCardCode As String = String.Empty
    Private m_DallasCode As String = String.Empty
    Private m_SecurityLevel As Long
    Private m_SecurityLevelHandHeld As Long
    Private m_bTrainingClerk As Boolean
    ''' <summary>
    ''' Slots 0 to 10. Codes are filled from slot 0 upward, and HasJobCodeWithRate pairs the code in
    ''' slot n with the rate in slot n + 1.
    ''' </summary>
    Public m_arrJobCodes(10) As Integer
    ''' <summary>
    ''' FiresDrawer compares this for equality, so only the exact Drawer1, Drawer2 or BothDrawers
    ''' values make a drawer fire.
    ''' </summary>
    Private m_eCashDrawer As cBaseFunctionFlags.ClerkDrawerFlags
    Public m_bJournalOnRight As Boolean
    Private m_iOnlyAllowedOnEcr As Integer
    Private m_iOnlyAllowedOnPosLocation As Integer
    Public m_bClerkDoesNotOpenDrawer As Boolean
    Public m_bClockOnDisabled As Boolean
    ''' <summary>
    ''' InitFromDatabase fills slots 1 to 7 from JobRate01 to JobRate07 and zeroes slots 8 to 10.
    ''' Slot 0 is never loaded. Update writes neither the rates nor the job codes.
    ''' </summary>
    Public m_arrJobRates(10) As Double
    Public m_bNoClerkOnDisplay As Boolean
    Public Enum eLogonType As Short
        eCode = 1
        eSwipe = 2
        eDallas = 3
        eLogoff = 4
        eClerkID = 5
        eBioMetrics = 6
        eClerkIDRequestPin = 7
    End Enum
    ''' <summary>
    ''' Starts as eLogoff. Only the SignedOnUsing setter changes it.
    ''' </summary>
    Private m_eSignedOnUsing As eLogonType = eLogonType.eLogoff
    Private m_bClerkDisabled As Boolean
    Private m_iPaymentOnlyOnECR As Integer

    Public Property SignOnCode() As Long
        Get
            Return m_SignOnCode
        End Get
        Set(ByVal value As Long)
            m_SignOnCode = value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so clerk(1) reads as FiresDrawer(1). Drawer 1 or 2 fires on its own flag,
    ''' and BothDrawers returns True for any drawer number passed, even one other than 1 or 2.
    ''' Example: Drawer2 with iDrawerNo 1 gives False, while BothDrawers with 1 gives True.
    ''' </summary>
    Default Public ReadOnly Property FiresDrawer(ByVal iDrawerNo As Integer) As Boolean
        Get
            Dim bThisDrawer As Boolean = False
            Select Case iDrawerNo
                Case 1
                    If m_eCashDrawer = cBaseFunctionFlags.ClerkDrawerFlags.Drawer1 Then
                        bThisDrawer = True
                    End If
                Case 2
                    If m_eCashDrawer = cBaseFunctionFlags.ClerkDrawerFlags.Drawer2 Then
                        bThisDrawer = True
                    End If
            End Select
            If bThisDrawer = False Then
                'Finally check for clerk option to open both
                If m_eCashDrawer = cBaseFunctionFlags.ClerkDrawerFlags.BothDrawers Then
                    bThisDrawer = True
                End If
            End If
            Return bThisDrawer
        End Get
    End Property
    ''' <summary>
    ''' The getter trims the value and turns Nothing into an empty string, while the setter stores
    ''' the value as given. Update reads through this property, so it saves the trimmed form.
    ''' </summary>
    Public Property SwipeCardCode() As String
        Get
            If m_SwipeCardCode Is Nothing Then
                Return String.Empty
            Else
                Return Trim(m_SwipeCardCode)
            End If
        End Get
        Set(ByVal value As String)
            m_SwipeCardCode = value
        End Set
    End Property
    ''' <summary>
    ''' Same trimming rule as SwipeCardCode, and Update likewise saves the trimmed form.
    ''' </summary>
    Public Property DallasCode() As String
        Get
            If m_DallasCode Is Nothing Then
                Return String.Empty
            Else
                Return Trim(m_DallasCode)
            End If
        End Get
        Set(ByVal value As String)
            m_DallasCode = value
        End Set
    End Property
    Public Property PaymentOnlyOnECR() As Integer
        Get
            Return m_iPaymentOnlyOnECR
        End Get
        Set(ByVal Value As Integer)
            m_iPaymentOnlyOnECR = Value
        End Set
    End Property
    Public Property OnlyAllowedOnEcr() As Integer
        Get
            Return m_iOnlyAllowedOnEcr
        End Get
        Set(ByVal Value As Integer)
            m_iOnlyAllowedOnEcr = Value
        End Set
    End Property
    Public Property OnlyAllowedOnPosLocation() As Integer
        Get
            Return m_iOnlyAllowedOnPosLocation
        End Get
        Set(ByVal Value As Integer)
            m_iOnlyAllowedOnPosLocation = Value
        End Set
    End Property
    ''' <summary>
    ''' True for ClerkID 999999999, or for a clerk flagged as training whose ClerkID is zero or
    ''' more.
    ''' </summary>
    Public ReadOnly Property NonSaleClerk() As Boolean
        Get
            If EngineerClerk() Then
                Return True
            ElseIf TrainingClerk() Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' Example: code 12 in slot 0 with rate 8.5 in slot 1 gives True. Code 12 with a zero rate in
    ''' slot 1 gives False for that pair. The loop ends at code slot 9, because a rate for slot 10
    ''' would need slot 11.
    ''' </summary>
    Public ReadOnly Property HasJobCodeWithRate() As Boolean
        Get
            Dim lCount As Integer
            For lCount = 0 To m_arrJobRates.Length - 2
                ' True only when a code and its rate (one slot higher) are both above zero.
                If m_arrJobRates(lCount + 1) > 0 And m_arrJobCodes(lCount) > 0 Then
                    Return True
                End If
            Next
            Return False
        End Get
    End Property

    Public Property ClerkID() As Long
        Get
            Return m_ClerkID
        End Get
        Set(ByVal Value As Long)
            m_ClerkID = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds a four-field JSON object. The description comes from the stored name, not from the
    ''' Description property, so an unnamed clerk gives an empty string. CStr writes the disabled
    ''' flag as True or False.
    ''' </summary>
    Public ReadOnly Property JsonString() As String
        Get
            Dim szJson As String = String.Empty
            szJson &= "{"
            szJson &= cUtilities.AddJSONField("clerkid", CStr(m_ClerkID), False, True)
            szJson &= cUtilities.AddJSONField("description", m_Description, True, True)
            szJson &= cUtilities.AddJSONField("securitylevel", CStr(m_SecurityLevel), False, True)
            szJson &= cUtilities.AddJSONField("disabled", CStr(m_bClerkDisabled), False, False)
            szJson &= "}"
            Return szJson
        End Get
    End Property
    ''' <summary>
    ''' Acts only for a ClerkID above zero. An existing row is edited; otherwise a new row is added
    ''' with this ClerkID. The row is written only when DataHasChanged reports a change, and dbRec
    ''' is closed even if Open fails. Description is saved from the stored field, so generated names
    ''' such as "Clerk 5" are never written.
    ''' </summary>
    Public Sub Update()
        Dim dbRec As cClerk
        If m_ClerkID > 0 Then
            dbRec = New cClerk
            If dbRec.Open("Select * From Clerks Where ClerkID = " & m_ClerkID, False) Then
                If Not dbRec.EOF Then
                    dbRec.Edit()
                Else
                    dbRec.AddNew()
                    dbRec.Fields("ClerkID", Nothing) = m_ClerkID
                End If
                dbRec.Fields("Description", Nothing) = m_Description
                dbRec.Fields("SignOnCode", Nothing) = m_SignOnCode
                dbRec.Fields("SwipeCardCode", Nothing) = Me.SwipeCardCode
                dbRec.Fields("DallasCode", Nothing) = Me.DallasCode
                dbRec.Fields("SecurityLevel", Nothing) = m_SecurityLevel
                dbRec.Fields("SecurityLevelHandHeld", Nothing) = m_SecurityLevelHandHeld
                dbRec.Fields("TrainingClerk", Nothing) = m_bTrainingClerk
                dbRec.Fields("CashDrawer", Nothing) = m_eCashDrawer
                dbRec.Fields("JournalOnRight", Nothing) = m_bJournalOnRight
                dbRec.Fields("OnlyAllowedOnEcr", Nothing) = OnlyAllowedOnEcr
                dbRec.Fields("OnlyAllowedOnPosLocation", Nothing) = OnlyAllowedOnPosLocation
                dbRec.Fields("ClerkDoesNotOpenDrawer", Nothing) = m_bClerkDoesNotOpenDrawer
                dbRec.Fields("ClockOnDisabled", Nothing) = m_bClockOnDisabled
                dbRec.Fields("NoClerkOnDisplay", Nothing) = m_bNoClerkOnDisplay
                dbRec.Fields("ClerkDisabled", Nothing) = Me.ClerkDisabled
                dbRec.Fields("PaymentOnlyOnECR", Nothing) = Me.PaymentOnlyOnECR
                If dbRec.DataHasChanged Then dbRec.Update()
            End If
            dbRec.Close()
        End If
    End Sub
    ''' <summary>
    ''' With no stored name and a positive ClerkID, returns the reserved name or "Clerk" plus the
    ''' number; for example, ClerkID 42 gives "Clerk 42". With ClerkID zero or below, it returns the
    ''' empty name. Reading replaces a Nothing name with an empty string.
    ''' </summary>
    Public Property Description() As String
        Get
            If m_Description Is Nothing Then m_Description = String.Empty
            If m_Description.Length = 0 AndAlso Me.ClerkID > 0 Then
                If Me.ClerkID = 999999999 Then
                    Return "Engineer"
                ElseIf Me.ClerkID = 999999998 Then
                    Return "Kiosk"
                ElseIf Me.ClerkID = 999999996 Then
                    Return "Web"
                ElseIf Me.ClerkID = 999999997 Then
                    Return "App"
                Else
                    Return ("Clerk " & Me.ClerkID)
                End If
            Else
                Return m_Description
            End If
        End Get
        Set(ByVal Value As String)
            m_Description = Value
        End Set
    End Property
    Public Property ClerkDisabled() As Boolean
        Get
            Return m_bClerkDisabled
        End Get
        Set(ByVal value As Boolean)
            m_bClerkDisabled = value
        End Set
    End Property
    Public Property SignedOnUsing() As eLogonType
        Get
            Return m_eSignedOnUsing
        End Get
        Set(ByVal value As eLogonType)
            m_eSignedOnUsing = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the stored level for the chosen device, without the fallback that SecurityLevel
    ''' applies.
    ''' </summary>
    Public Function GetSecurityLevel(ByVal bHandHeld As Boolean) As Long
        If bHandHeld Then
            Return m_SecurityLevelHandHeld
        Else
            Return m_SecurityLevel
        End If
    End Function
    ''' <summary>
    ''' Treats the till as hand-held only when its model is eTabletPC, and a Nothing till counts as
    ''' not hand-held. A hand-held level below 1 falls back to the PC level. Example: on a tablet,
    ''' PC level 5 with hand-held 0 gives 5, and with hand-held 3 gives 3.
    ''' </summary>
    Public ReadOnly Property SecurityLevel(ByVal objEcrRec As cECRRec) As Long
        Get
            Dim bHandHeld As Boolean = False
            If Not objEcrRec Is Nothing Then
                If objEcrRec.EcrModel = cECRRec.eTillModels.eTabletPC Then
                    bHandHeld = True
                End If
            End If
            If bHandHeld Then
                'Need to tell if never configured and should default to the PC Value
                If m_SecurityLevelHandHeld < 1 Then
                    Return m_SecurityLevel
                Else
                    Return m_SecurityLevelHandHeld
                End If
            Else
                Return m_SecurityLevel
            End If
        End Get
    End Property
    ''' <summary>
    ''' The app, kiosk and web set-ups share one pattern: a reserved ClerkID, a SignOnCode equal to
    ''' that ID, and both security levels at -98. Description and ClerkNumberAndName map these IDs
    ''' back to their names.
    ''' </summary>
    Public Sub InitExternalAppClerk()
        m_Description = "App"
        Me.ClerkID = 999999997
        m_SignOnCode = 999999997
        m_SecurityLevel = -98
        m_SecurityLevelHandHeld = -98
    End Sub
    Public Sub InitKioskClerk()
        m_Description = "Kiosk"
        Me.ClerkID = 999999998
        m_SignOnCode = 999999998
        m_SecurityLevel = -98
        m_SecurityLevelHandHeld = -98
    End Sub
    Public Sub InitWebOrderClerk()
        m_Description = "Web"
        Me.ClerkID = 999999996
        m_SignOnCode = 999999996
        m_SecurityLevel = -98
        m_SecurityLevelHandHeld = -98
    End Sub
    ''' <summary>
    ''' Unlike the other reserved clerks, the sign-on code comes from cClerk.EngineerCode rather
    ''' than from the ID. EngineerClerk, and through it NonSaleClerk, match this ID.
    ''' </summary>
    Public Sub InitEngineerClerk()
        m_Description = "Engineer"
        Me.ClerkID = 999999999
        m_SignOnCode = cClerk.EngineerCode()
        m_SecurityLevel = -99 'This is for comparison with a long
        m_SecurityLevelHandHeld = -99 'This is for comparison with a long
    End Sub

    ''' <summary>
    ''' Reserved IDs and IDs below 1 map to fixed text. Any other ID gives the number and stored
    ''' name: 12 with "Bar" gives "12 - Bar", and an empty stored name gives "12 - ".
    ''' </summary>
    Public ReadOnly Property ClerkNumberAndName() As String
        Get
            If 999999999 = ClerkID Then
                Return "Engineer"
            ElseIf 999999998 = ClerkID Then
                Return "Kiosk"
            ElseIf 999999996 = ClerkID Then
                Return "Web"
            ElseIf 999999997 = ClerkID Then
                Return "App"
            ElseIf ClerkID < 1 Then
                Return "No Clerk"
            Else
                Return (ClerkID & " - " & m_Description)
            End If
        End Get
    End Property
    ''' <summary>
    ''' MemberwiseClone is shallow, so the copy shares m_arrJobCodes and m_arrJobRates with the
    ''' original, and changing an element in one shows in the other.
    ''' </summary>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return Me.MemberwiseClone
    End Function
    ''' <summary>
    ''' A negative ClerkID, such as the -1 set by New, always reads as not training. An ID of zero
    ''' still returns the stored flag.
    ''' </summary>
    Public ReadOnly Property TrainingClerk() As Boolean
        Get
            If Me.ClerkID < 0 Then Return False
            Return m_bTrainingClerk
        End Get
    End Property

    Public ReadOnly Property EngineerClerk() As Boolean
        Get
            If Me.ClerkID = 999999999 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property


    Public Property CashDrawer() As EposDatabase.FunctionFlags.cBaseFunctionFlags.ClerkDrawerFlags
        Get
            Return m_eCashDrawer
        End Get
        Set(ByVal value As FunctionFlags.cBaseFunctionFlags.ClerkDrawerFlags)
            m_eCashDrawer = value
        End Set
    End Property
    ''' <summary>
    ''' Loads every setting from dbRec's current row. CashDrawer is read as an integer and converted
    ''' to the drawer enum without a check.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Dim szJobCodes As String = String.Empty
        Dim szJobCodeHolder As String = String.Empty
        Dim I As Integer
        Dim lJobCodeCount As Integer


        m_ClerkID = dbRec.LongValue("ClerkID")
        m_Description = dbRec.StringValue("Description")
        m_SignOnCode = dbRec.LongValue("SignOnCode")
        m_SwipeCardCode = dbRec.StringValue("SwipeCardCode")
        m_DallasCode = dbRec.StringValue("DallasCode")
        m_SecurityLevel = dbRec.LongValue("SecurityLevel")
        m_SecurityLevelHandHeld = dbRec.LongValue("SecurityLevelHandHeld")
        m_bTrainingClerk = dbRec.BoolValue("TrainingClerk")
        m_eCashDrawer = dbRec.IntValue("CashDrawer")
        m_bJournalOnRight = dbRec.BoolValue("JournalOnRight")
        Me.OnlyAllowedOnEcr = dbRec.IntValue("OnlyAllowedOnEcr")
        Me.PaymentOnlyOnECR = dbRec.IntValue("PaymentOnlyOnECR")
        Me.OnlyAllowedOnPosLocation = dbRec.IntValue("OnlyAllowedOnPosLocation")
        szJobCodes = dbRec.StringValue("TAJobCodes")
        m_bClerkDoesNotOpenDrawer = dbRec.BoolValue("ClerkDoesNotOpenDrawer")
        m_bClockOnDisabled = dbRec.BoolValue("ClockOnDisabled")
        m_arrJobRates(1) = dbRec.DoubleValue("JobRate01")
        m_arrJobRates(2) = dbRec.DoubleValue("JobRate02")
        m_arrJobRates(3) = dbRec.DoubleValue("JobRate03")
        m_arrJobRates(4) = dbRec.DoubleValue("JobRate04")
        m_arrJobRates(5) = dbRec.DoubleValue("JobRate05")
        m_arrJobRates(6) = dbRec.DoubleValue("JobRate06")
        m_arrJobRates(7) = dbRec.DoubleValue("JobRate07")
        m_arrJobRates(8) = 0
        m_arrJobRates(9) = 0
        m_arrJobRates(10) = 0
        m_bNoClerkOnDisplay = dbRec.BoolValue("NoClerkOnDisplay")
        ClerkDisabled = dbRec.BoolValue("ClerkDisabled")
        'Split the Job Codes string into two digit codes
        szJobCodeHolder = ""
        ' Every two characters become one code, placed from slot 0 upward and converted with Val,
        ' so non-numeric pairs give 0. Example: "0312" gives 3 in slot 0 and 12 in slot 1, and a
        ' lone last character is dropped. More than 22 characters run past slot 10 and throw.
        ' Slots after the last pair keep their old values when an object is reloaded.
        If szJobCodes IsNot Nothing AndAlso szJobCodes.Length > 0 Then
            For I = 1 To szJobCodes.Length
                szJobCodeHolder = szJobCodeHolder & szJobCodes.Substring(I - 1, 1)
                If szJobCodeHolder.Length = 2 Then
                    m_arrJobCodes(lJobCodeCount) = Val(szJobCodeHolder)
                    lJobCodeCount = lJobCodeCount + 1
                    szJobCodeHolder = ""
                End If
            Next
        End If
    End Sub
    ''' <summary>
    ''' Starts at ClerkID -1, so Update skips the object and ClerkNumberAndName shows "No Clerk"
    ''' until a row is loaded.
    ''' </summary>
    Public Sub New()
        ClerkID = -1
    End Sub
End Class
