' Defines setup records for several external interfaces as classes nested in cInterfaces. Each
' class derives from cBaseInterfaceRec and wraps one cInterface record held in m_objRec. Every
' typed property maps to a numbered slot of that record (StringField, LongField, IntField or
' DoubleField). When no record is attached, a read falls back to an empty or zero value and a
' write does nothing. Each constructor registers the same slot numbers through AddFieldDef, giving
' a caption, sizes and a control type, and turns on WantTestButton. Combo lists are built once
' from ComboBoxExItem objects whose ItemData is the number kept in the slot, and flag words are
' read one flag at a time through BitSelected.
Imports System.Windows.Forms
Imports EposDatabase.cRecordset
Imports CustomControl
Imports System.Collections.Generic
Imports System.Web
Imports Newtonsoft.Json

Partial Public Class cInterfaces
    Inherits cRecordset

#Region "Pepper"
    ''' <summary>
    ''' Wraps eleven record slots. Slot 5 holds a flag word, and slot 10 holds an auto-apply choice
    ''' offered through AutoApplyArray.
    ''' </summary>
    Public Class cPepperInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Each value is passed as the position argument to BitSelected against Flags1. The
        ''' constructor lists the flag captions in this same order, so a new flag needs its caption
        ''' appended at the matching place in that list.
        ''' </summary>
        Enum eNumPepperFlags
            ePollCheckins = 1
            eDisableConfirmation = 2
            eUserMustBeCheckedInForPayment = 3
            eDontAllowTrackMergeIfCustomerExists = 4
            eEnableManualCheckin = 5
            eNotUsed = 6
            eDisplayCheckedInUsersWithoutPhoto = 7
            eDisplayCheckedInUsersWithoutPhotoForRefunds = 8
        End Enum

        ''' <summary>
        ''' These numbers are stored as a Long in slot 10 and used as ItemData in AutoApplyArray, so
        ''' they must stay in step with values already saved in records.
        ''' </summary>
        Enum eNumAutoApplyMetods
            eNone = 0
            eOnItem = 1
            eOnSubTotal = 2
        End Enum

        ''' <summary>
        ''' Cache behind AutoApplyArray. It is filled on the first read and then reused for the life
        ''' of the instance.
        ''' </summary>
        Private m_arrAutoApplyMethods As New ArrayList

        Public Overrides Sub InitSetupScreen(objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Read-only default indexer, so obj(eNumPepperFlags.ePollCheckins) tests one flag in
        ''' Flags1. It has no setter, so flags change only by writing Flags1 as a whole.
        ''' </summary>
        Default Public ReadOnly Property PepperFlag(eFlag As cPepperInterface.eNumPepperFlags) As Boolean
            Get
                Return BitSelected(Flags1, CInt(eFlag))
            End Get
        End Property

        ''' <summary>
        ''' Slot 1. Reads and writes are both guarded by the m_objRec check, so a value set on a
        ''' detached instance is silently dropped.
        ''' </summary>
        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 2 is read as a LongField and narrowed with CInt, so a stored value beyond Integer
        ''' range makes CInt throw OverflowException. When detached, Nothing converts to 0.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return CInt(m_objRec.LongField(2))
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        Public Property ApplicationID As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        Public Property APIToken As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Flag word in slot 5, read by the PepperFlag indexer. When detached, Nothing comes back
        ''' as 0.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(5)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 6. The constructor registers this field with an enquiry control rather than an
        ''' input box.
        ''' </summary>
        Public Property LocationID As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(6)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' Returns slot 7 with a trailing slash so a path can be appended directly. For example,
        ''' stored "abc" returns "abc/", "abc/" is returned unchanged, and an empty value stays
        ''' empty. Only the returned text is changed; the stored field keeps what was entered.
        ''' </summary>
        Public Property NotificationURL As String
            Get
                If m_objRec IsNot Nothing Then
                    Dim strURL As String, cLastChar As Char
                    strURL = m_objRec.StringField(7)
                    If strURL.Length > 0 Then
                        cLastChar = "/"c
                        If Not strURL.EndsWith(cLastChar) Then
                            Return strURL & cLastChar
                        Else
                            Return strURL
                        End If
                    Else
                        Return strURL
                    End If
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(7) = value
            End Set
        End Property

        Public Property NotificationApplicationID As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(8)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(8) = value
            End Set
        End Property

        Public Property NotificationAPIToken As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(9)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 10 is cast to the enum. CType to an enum does not check the range, so a stored 7
        ''' comes back as an undefined value 7 rather than eNone.
        ''' </summary>
        Public Property AutoApplyMethod As eNumAutoApplyMetods
            Get
                If m_objRec IsNot Nothing Then
                    Return CType(m_objRec.LongField(10), eNumAutoApplyMetods)
                Else
                    Return eNumAutoApplyMetods.eNone
                End If
            End Get
            Set(value As eNumAutoApplyMetods)
                If m_objRec IsNot Nothing Then m_objRec.LongField(10) = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the same slash rule as NotificationURL, to slot 11. An empty slot yields a fixed
        ''' default address instead of an empty string, and that default is never written back to
        ''' the record.
        ''' </summary>
        Public Property MenuURL As String
            Get
                If m_objRec IsNot Nothing Then
                    Dim strURL As String, cLastChar As Char
                    strURL = m_objRec.StringField(11)
                    If strURL.Length > 0 Then
                        cLastChar = "/"c
                        If Not strURL.EndsWith(cLastChar) Then
                            Return strURL & cLastChar
                        Else
                            Return strURL
                        End If
                    Else
                        Return "https://menu.pepperhq.com/"
                    End If
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(11) = value
            End Set
        End Property


        ''' <summary>
        ''' Builds the three choices only while the cache is empty. Each item carries its caption in
        ''' column 1 and its enum value in ItemData, which matches the number AutoApplyMethod reads
        ''' from slot 10. The constructor reads this property, so the list is already filled when
        ''' construction ends.
        ''' </summary>
        Public ReadOnly Property AutoApplyArray As ArrayList
            Get
                If m_arrAutoApplyMethods.Count = 0 Then
                    Dim objCBI As ComboBoxExItem


                    objCBI = New ComboBoxExItem()
                    objCBI(1) = "NONE"
                    objCBI.ItemData = eNumAutoApplyMetods.eNone
                    m_arrAutoApplyMethods.Add(objCBI)

                    objCBI = New ComboBoxExItem()
                    objCBI(1) = "On Item"
                    objCBI.ItemData = eNumAutoApplyMetods.eOnItem
                    m_arrAutoApplyMethods.Add(objCBI)

                    objCBI = New ComboBoxExItem()
                    objCBI(1) = "On SubTotal"
                    objCBI.ItemData = eNumAutoApplyMetods.eOnSubTotal
                    m_arrAutoApplyMethods.Add(objCBI)

                End If

                Return m_arrAutoApplyMethods

            End Get
        End Property

        ''' <summary>
        ''' Registers the setup fields in slot order 1 to 11. Each first argument is the slot number
        ''' the matching property reads, so moving a property to another slot means changing both
        ''' places.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' Captions for the flags control of slot 5, ordered to match eNumPepperFlags values 1
            ' to 8.
            Dim arr As New ArrayList

            arr.Add("Poll Checkins")
            arr.Add("Disable Confirmation")
            arr.Add("User Must Be Checked In For Payment")
            arr.Add("Dont Allow Track Merge If Customer Exists")
            arr.Add("Enable Manual Checkin")
            arr.Add("Not Used")
            arr.Add("Display checked in users without a photo")
            arr.Add("Display checked in users without a photo for refunds")

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eText, "Application ID", 270, 120, True, eNumControlType.eInputBox)
            AddFieldDef(4, eNumFieldType.eText, "API Token", 270, 120, False, eNumControlType.eInputBox)
            ' Flag word field, with arr supplying one caption per flag.
            AddFieldDef(5, eNumFieldType.eLong, "Flag", 600, 10, False, eNumControlType.eFlagsControl, arr)
            AddFieldDef(6, eNumFieldType.eText, "Location ID", 270, 120, False, eNumControlType.eEnquiry)
            AddFieldDef(7, eNumFieldType.eText, "Notification URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(8, eNumFieldType.eText, "Notification AppID", 270, 120, True, eNumControlType.eInputBox)
            AddFieldDef(9, eNumFieldType.eText, "Notification Token", 270, 120, False, eNumControlType.eInputBox)
            ' Evaluating AutoApplyArray here fills m_arrAutoApplyMethods during construction.
            AddFieldDef(10, eNumFieldType.eLong, "Auto Apply Method", 270, 120, False, eNumControlType.eComboBox, AutoApplyArray)
            AddFieldDef(11, eNumFieldType.eText, "Menu URL", 500, 254, False, eNumControlType.eInputBox)

            WantTestButton = True
        End Sub

    End Class
#End Region

#Region "Fishbowl Interface"
    ''' <summary>
    ''' Wraps thirteen record slots. Slots 5 to 7 hold seating-area numbers chosen from
    ''' SeatAreaArray.
    ''' </summary>
    Public Class cFishBowlInterface
        Inherits cBaseInterfaceRec

        Enum eNumFlags
            eNone = 1
        End Enum


        ''' <summary>
        ''' Cache behind SeatAreaArray. The same ArrayList instance is handed to all three area
        ''' combo fields.
        ''' </summary>
        Private m_arrSeatingAreas As New ArrayList

        Public Overrides Sub InitSetupScreen(objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub


        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' The read enforces a floor of 30 seconds. Stored 10 gives 30, 45 gives 45, and a detached
        ''' instance keeps the initial 0 from Nothing and so gives 30. The setter stores the raw
        ''' value, so a saved 10 stays 10 in the record and only the read raises it.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim intTimeOut As Integer = Nothing

                If m_objRec IsNot Nothing Then
                    intTimeOut = m_objRec.IntField(2)
                End If

                If intTimeOut < 30 Then 'minimum of 30 seconds
                    intTimeOut = 30
                End If

                Return intTimeOut
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        Public Property StoreID As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        Public Property Password As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 5 area number. A value of 0 matches the NONE entry of SeatAreaArray.
        ''' </summary>
        Public Property TakeOutArea As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.IntField(5)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.IntField(5) = value
            End Set
        End Property

        Public Property DeliveryArea As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.IntField(6)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.IntField(6) = value
            End Set
        End Property

        Public Property OnLineOrderArea As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.IntField(7)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.IntField(7) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 8, read as a Double. It returns 0 when detached.
        ''' </summary>
        Public Property MaxOverrideValue As Double
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.DoubleField(8)
                Else
                    Return 0
                End If
            End Get
            Set(value As Double)
                If m_objRec IsNot Nothing Then m_objRec.DoubleField(8) = value
            End Set
        End Property

        ''' <summary>
        ''' Builds a NONE entry with ItemData 0 first. It then adds one entry per cached seating
        ''' area, in SortedCache key order, with Description as the caption and AreaNo as ItemData.
        ''' If SortedCache is Nothing, only NONE is offered. The list is built once per instance, so
        ''' areas added later appear only in a newly created interface object.
        ''' </summary>
        Public ReadOnly Property SeatAreaArray As ArrayList
            Get
                If m_arrSeatingAreas.Count = 0 Then
                    Dim objCBI As ComboBoxExItem

                    objCBI = New ComboBoxExItem()
                    objCBI(1) = "NONE"
                    objCBI.ItemData = 0
                    m_arrSeatingAreas.Add(objCBI)

                    ' The With New block creates a temporary cSeatingAreas used only to read its
                    ' SortedCache.
                    With New cSeatingAreas
                        Dim objSortedCache As SortedList = .SortedCache
                        If objSortedCache IsNot Nothing Then
                            For Each objEntry As DictionaryEntry In objSortedCache
                                ' Each cache value is cast to cSeatingAreasRec, so an entry of any
                                ' other type would make CType throw InvalidCastException.
                                With CType(objEntry.Value, cSeatingAreasRec)
                                    objCBI = New ComboBoxExItem()
                                    objCBI(1) = .Description
                                    objCBI.ItemData = .AreaNo
                                    m_arrSeatingAreas.Add(objCBI)
                                End With
                            Next
                        End If
                    End With

                End If

                Return m_arrSeatingAreas

            End Get
        End Property

        ''' <summary>
        ''' Slot 9, read as a Long. Nothing comes back as 0 when detached.
        ''' </summary>
        Public Property BrandID As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(9)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(9) = value
            End Set
        End Property


        Public Property UtilityUserName As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(10)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(10) = value
            End Set
        End Property

        Public Property UtilityPassword As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(11)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(11) = value
            End Set
        End Property


        Public Property UtilityAppKey As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(12)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(12) = value
            End Set
        End Property


        Public Property UtilityAppSecret As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(13)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(13) = value
            End Set
        End Property

        ''' <summary>
        ''' Registers slots 1 to 13. Fields 5, 6 and 7 all receive the single SeatAreaArray list,
        ''' which is built on the first of those three calls.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eText, "Store ID", 270, 120, False, eNumControlType.eInputBox)
            AddFieldDef(4, eNumFieldType.eText, "Password", 270, 120, True, eNumControlType.eInputBox)
            AddFieldDef(5, eNumFieldType.eLong, "TakeOut Area", 140, 230, False, eNumControlType.eComboBox, SeatAreaArray)
            AddFieldDef(6, eNumFieldType.eLong, "Delivery Area", 140, 230, False, eNumControlType.eComboBox, SeatAreaArray)
            AddFieldDef(7, eNumFieldType.eLong, "OnLine Order Area", 140, 230, False, eNumControlType.eComboBox, SeatAreaArray)
            ' Registered as eDouble to match the DoubleField that MaxOverrideValue reads.
            AddFieldDef(8, eNumFieldType.eDouble, "Max Override Value", 100, 10, False, eNumControlType.eInputBox)
            AddFieldDef(9, eNumFieldType.eLong, "Utility Brand ID", 270, 120, False, eNumControlType.eInputBox)
            AddFieldDef(10, eNumFieldType.eText, "Utility UserName", 270, 120, False, eNumControlType.eInputBox)
            AddFieldDef(11, eNumFieldType.eText, "Utility Password", 270, 120, True, eNumControlType.eInputBox)
            AddFieldDef(12, eNumFieldType.eText, "Utility Application Key", 270, 120, False, eNumControlType.eInputBox)
            AddFieldDef(13, eNumFieldType.eText, "Utility Application Secret", 270, 120, True, eNumControlType.eInputBox)

            WantTestButton = True
        End Sub

    End Class

#End Region

#Region "CoupIT Interface"
    Partial Public Class ciCouponInterface
        Inherits cBaseInterfaceRec

        Enum eNumFlags
            eNone = 1
        End Enum


        Private m_arrAdjustmentGroup As New ArrayList
        Private m_arrMedias As New ArrayList
        Private m_arrAdjustments As New ArrayList

        Public Overrides Sub InitSetupScreen(objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub


        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the same 30-second floor as cFishBowlInterface.TimeOut, so a stored 0 or 20
        ''' reads back as 30 while the record keeps the raw value.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim intTimeOut As Integer = Nothing

                If m_objRec IsNot Nothing Then
                    intTimeOut = m_objRec.IntField(2)
                End If

                If intTimeOut < 30 Then 'minimum of 30 seconds
                    intTimeOut = 30
                End If

                Return intTimeOut
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 3 text. It is empty when detached.
        ''' </summary>
        Public Property ClientID As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        Public Property APIKey As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

        Public Property LocationRef As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(5)
                Else
                    Return 0
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(5) = value
            End Set
        End Property

        Public Property ServiceProviderRef As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(6)
                Else
                    Return 0
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        Public Property TradingOutletRef As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(7)
                Else
                    Return 0
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(7) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 8 number, chosen through the AdjustmentGroupArray combo registered in the
        ''' constructor. It reads 0 when detached.
        ''' </summary>
        Public Property AdjustmentGroup As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(8)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(8) = value
            End Set
        End Property


        ''' <summary>
        ''' Slot 9 number, chosen through the MediaArray combo. It reads 0 when detached.
        ''' </summary>
        Public Property MediaNo As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(9)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 10 number, chosen through the AdjustmentArray combo. It reads 0 when detached.
        ''' </summary>
        Public Property AdjustmentNo As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(10)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(10) = value
            End Set
        End Property


        ''' <summary>
        ''' Registers slots 1 to 10. The three combo fields in slots 8 to 10 take their choice lists
        ''' from AdjustmentGroupArray, MediaArray and AdjustmentArray, which are read during
        ''' construction.
        ''' </summary>
        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eText, "Client ID", 270, 230, False, eNumControlType.eInputBox)
            AddFieldDef(4, eNumFieldType.eText, "API Key", 360, 230, True, eNumControlType.eInputBox)
            AddFieldDef(5, eNumFieldType.eText, "Location", 200, 230, False, eNumControlType.eInputBox)
            AddFieldDef(6, eNumFieldType.eText, "Service Provider", 200, 230, False, eNumControlType.eInputBox)
            AddFieldDef(7, eNumFieldType.eText, "Trading Outlet", 200, 230, False, eNumControlType.eInputBox)
            AddFieldDef(8, eNumFieldType.eLong, "Adjustment Group", 200, 10, False, eNumControlType.eComboBox, AdjustmentGroupArray)
            AddFieldDef(9, eNumFieldType.eLong, "Media Number", 200, 10, False, eNumControlType.eComboBox, MediaArray)
            AddFieldDef(10, eNumFieldType.eLong, "Adjustment Number", 200, 10, False, eNumControlType.eComboBox, AdjustmentArray)

            WantTestButton = True
        End Sub

    End Class

#End Region

#Region "5 Loyalty Interface"
    ''' <summary>
    ''' Wraps six record slots. Slot 5 is a flag word, exposed whole through Flags1 and one flag at
    ''' a time through the Flag1 default indexer.
    ''' </summary>
    Public Class c5LoyaltyInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' These values are passed as positions to BitSelected and SetBit. The captions in the
        ''' constructor follow this same order.
        ''' </summary>
        Enum eNumFlags1
            eCustomerMustBeLinkedToPay = 1
            eCreateTransactionCodeOnTable = 2
            ePreventSplitBill = 3
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Applies the same 30-second floor: a stored 10 reads as 30, and a detached instance reads
        ''' as 30.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim intTimeOut As Integer = Nothing

                If m_objRec IsNot Nothing Then
                    intTimeOut = m_objRec.IntField(2)
                End If

                If intTimeOut < 30 Then 'minimum of 30 seconds
                    intTimeOut = 30
                End If

                Return intTimeOut
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property

        Public Property UserName As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property

        Public Property Password As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Slot 5 flag word, which Flag1 reads and rewrites. It reads 0 when detached.
        ''' </summary>
        Public Property Flags1 As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(5)
                Else
                    Return Nothing
                End If
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' On read, tests one flag. On write, it copies Flags1 into lngVal, lets SetBit change the
        ''' chosen flag in that copy, and writes the whole word back, so the other flags keep their
        ''' values. On a detached instance, the write-back is dropped by the Flags1 setter.
        ''' </summary>
        Default Public Property Flag1(eFlag As eNumFlags1) As Boolean
            Get
                Return BitSelected(Flags1, CInt(eFlag))
            End Get
            Set(value As Boolean)
                Dim lngVal As Long

                lngVal = Flags1
                SetBit(lngVal, CInt(eFlag), value)
                Flags1 = lngVal
            End Set
        End Property

        ''' <summary>
        ''' Slot 6 text, registered with the same sizes as URL.
        ''' </summary>
        Public Property QRCodeFormat As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(6)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' Captions for the flags control of slot 5, in eNumFlags1 order 1 to 3.
            Dim arr As New ArrayList

            arr.Add("Customer Must Be Linked To Pay")
            arr.Add("Create Transaction Code On Table")
            arr.Add("Prevent Split Bill")

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eText, "UserName", 270, 120, False, eNumControlType.eInputBox)
            AddFieldDef(4, eNumFieldType.eText, "Password", 270, 120, True, eNumControlType.eInputBox)
            ' Flag word field, with arr supplying the three captions.
            AddFieldDef(5, eNumFieldType.eLong, "Flag", 800, 10, False, eNumControlType.eFlagsControl, arr)
            AddFieldDef(6, eNumFieldType.eText, "QRCode Format", 500, 254, False, eNumControlType.eInputBox)

            WantTestButton = True
        End Sub

    End Class
#End Region

    Partial Public Class cLokeInterface
        Inherits cBaseInterfaceRec

        Public Overrides Sub InitSetupScreen(objForm As System.Windows.Forms.Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' When slot 1 is empty, the getter writes a fixed default address into the record before
        ''' returning it, so the field is no longer empty after the first read. The setter can still
        ''' replace it. A detached instance returns empty text.
        ''' </summary>
        Public Property URL As String
            Get
                If m_objRec IsNot Nothing Then
                    If m_objRec.StringField(1).Length = 0 Then m_objRec.StringField(1) = "https://pos-api.sbox.loke.global/v4"
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        ''' <summary>
        ''' Applies a default rather than a floor. A value of 0 or below reads as 60, while any
        ''' positive value, even 5, is returned as stored. Unlike the other TimeOut properties, the
        ''' setter writes IntField, the same kind of slot the getter reads.
        ''' </summary>
        Public Property TimeOut As Integer
            Get
                Dim intTimeOut As Integer = Nothing

                If m_objRec IsNot Nothing Then
                    intTimeOut = m_objRec.IntField(2)
                End If

                If intTimeOut < 1 Then 'default of 60 when not set
                    intTimeOut = 60
                End If

                Return intTimeOut
            End Get
            Set(value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.IntField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' An empty slot 3 yields a fixed string instead of empty text. Unlike URL, this fallback
        ''' is not written into the record, so the slot stays empty until set.
        ''' </summary>
        Public Property APIKey As String
            Get
                If m_objRec IsNot Nothing Then
                    If m_objRec.StringField(3).Length = 0 Then
                        Return "<LOKE_API_KEY>"
                    Else
                        Return m_objRec.StringField(3)
                    End If
                Else
                    Return String.Empty
                End If
            End Get
            Set(value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = value
            End Set
        End Property


        ''' <summary>
        ''' Slot 4. The local starts at 0, so a detached instance reads 0.
        ''' </summary>
        Public Property AdjustmentNo As Long
            Get
                Dim lngAdjustment As Long = 0

                If m_objRec IsNot Nothing Then
                    lngAdjustment = m_objRec.LongField(4)
                End If

                Return lngAdjustment
            End Get
            Set(value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(4) = value
            End Set
        End Property

    End Class
End Class
