' Defines the setup records for several interfaces, one nested class each, all built on
' cBaseInterfaceRec around a shared cInterface record. Each constructor passes the record to the
' base class, then calls AddFieldDef once per numbered field, giving its data type, label, two
' sizes, a boolean, a control type and, for combos and flag sets, a list of items. Each typed
' property reads or writes the record slot with the same number as its field definition, so a
' property's index and its AddFieldDef number must stay in step. When m_objRec is Nothing, getters
' fall back to vbNullString, zero, eNone or a timeout of 30, and setters do nothing. Every TimeOut
' getter raises a stored value below 30 to 30 without rewriting the record.
Partial Public Class cInterfaces
    Inherits cRecordset
  Partial Public Class cLokeInterface
    Inherits cBaseInterfaceRec

    Public Enum eNumFlags1
      eFLAG1 = 1
    End Enum
    ''' <summary>
    ''' Field 4 takes its choices from AdjustmentArray through a combo box. Field 2 uses the short
    ''' AddFieldDef form with no control type or list, as every Timeout field in this file does.
    ''' </summary>
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "APIKey", 270, 120, True)
      AddFieldDef(4, eNumFieldType.eLong, "Adjustment Number", 200, 10, False, eNumControlType.eComboBox, AdjustmentArray)
      ' True here. cTableCodeInterface is the only class in this file that assigns False, and
      ' cTimeAttendanceInterface assigns nothing.
      WantTestButton = True
    End Sub
  End Class

  ''' <summary>
  ''' Holds a notification URL, a timeout, QR code format text and a QR print choice in record slots
  ''' 1 to 4.
  ''' </summary>
  Public Class cTableCodeInterface
    Inherits cBaseInterfaceRec

    ''' <summary>
    ''' The body only calls MyBase.InitSetupScreen, so the form gets exactly the base class's setup.
    ''' Each class below that overrides this method follows the same pass-through pattern.
    ''' </summary>
    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    ''' <summary>
    ''' Uses slot 1, which the constructor defines as the Notification URL text field. With no
    ''' record, reads return vbNullString and writes are dropped.
    ''' </summary>
    Public Property NotificationURL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        ' Starting at 0 means a missing record also falls through to the 30 floor below, so this
        ' getter never returns less than 30.
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        ' Worked values: a stored 0 or 15 reads back as 30, while 45 reads back unchanged. Only
        ' the returned value is adjusted.
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    Public Property QRCodeFormat() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    Public Property QRCodePrint() As enumQRCode
      Get
        Dim objVal As enumQRCode = enumQRCode.eNone

        If m_objRec IsNot Nothing Then
          ' The Integer from slot 4 converts implicitly to enumQRCode, so 0 gives eNone and 1
          ' gives ePrintQRCode. These match the ItemData of the two combo items built in the
          ' constructor.
          objVal = m_objRec.IntField(4)
        End If
        Return objVal
      End Get
      Set(ByVal value As enumQRCode)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(4) = value
        End If
      End Set
    End Property
    Public Enum eNumFlags1
      eNONE = &H0
    End Enum
    ''' <summary>
    ''' The members take the default numbers 0 and 1, and slot 4 stores those numbers. Reordering
    ''' the members would change what existing saved records mean.
    ''' </summary>
    Public Enum enumQRCode
      eNone
      ePrintQRCode
    End Enum

    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)

      ' Each ComboBoxExItem pairs display text in column 1 with an ItemData that holds the enum
      ' value to store. A new item object is created for every entry before it is added to the
      ' list.
      Dim objComboList As New ArrayList
      Dim objComboItem As CustomControl.ComboBoxExItem


      objComboItem = New CustomControl.ComboBoxExItem
      objComboItem(1) = "NONE"
      objComboItem.ItemData = enumQRCode.eNone
      objComboList.Add(objComboItem)

      objComboItem = New CustomControl.ComboBoxExItem
      objComboItem(1) = "Print QR Code"
      objComboItem.ItemData = enumQRCode.ePrintQRCode
      objComboList.Add(objComboItem)


      ' The field numbers match the property slots above: 1 NotificationURL, 2 TimeOut, 3
      ' QRCodeFormat and 4 QRCodePrint. Field 4 is a combo filled from objComboList.
      AddFieldDef(1, eNumFieldType.eText, "Notification URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "QRCode Format", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(4, eNumFieldType.eLong, "QRCode Print", 220, 50, False, eNumControlType.eComboBox, objComboList)

      ' False here, unlike every other constructor in this file that assigns the flag.
      WantTestButton = False

    End Sub

  End Class

  ''' <summary>
  ''' Stores a URL, a timeout and an API key in slots 1 to 3. This is the same layout cLokeInterface
  ''' defines for its first three fields.
  ''' </summary>
  Public Class cFLYPayInterface
    Inherits cBaseInterfaceRec

    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 3 is defined in the constructor with the boolean argument True, like the APIKey field
    ''' of cLokeInterface.
    ''' </summary>
    Public Property APIKey() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    Public Enum eNumFlags1
      eNone = &H1
    End Enum

    ''' <summary>
    ''' VB requires MyBase.New to be the first statement, so the base class holds the record before
    ''' any field is defined. Fields 1 to 3 then match URL, TimeOut and APIKey.
    ''' </summary>
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "APIKey", 270, 120, True)
      WantTestButton = True
    End Sub
  End Class

  ''' <summary>
  ''' The smallest layout in the file: only a URL in slot 1 and a timeout in slot 2.
  ''' </summary>
  Public Class cPassBookInterface
    Inherits cBaseInterfaceRec

    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    Public Enum eNumFlags1
      eNone = &H1
    End Enum

    ''' <summary>
    ''' Defines only fields 1 and 2, which match the URL and TimeOut properties above.
    ''' </summary>
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      WantTestButton = True
    End Sub
  End Class

  ''' <summary>
  ''' Uses five fields: a URL, a timeout, two token strings and a supplier code. All except the
  ''' timeout are entered through input boxes.
  ''' </summary>
  Public Class cTescoCubcardInterface
    Inherits cBaseInterfaceRec

    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        ' Unlike the other TimeOut setters in this file, this one writes through IntField rather
        ' than LongField. The getter reads IntField(2), as all the others do.
        If m_objRec IsNot Nothing Then
          m_objRec.IntField(2) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 3 is labelled AppkeyToken and is defined, like slot 4, with the boolean argument True
    ''' and a maximum length of 250.
    ''' </summary>
    Public Property AppkeyToken() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 4 is labelled AppKey on the setup screen, although callers reach it through the
    ''' property name APIKey.
    ''' </summary>
    Public Property APIKey() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(4)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(4) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Kept as text in slot 5, so a code with letters or leading zeros is returned exactly as it
    ''' was entered.
    ''' </summary>
    Public Property SupplierCode() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(5)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(5) = value
        End If
      End Set
    End Property
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "AppkeyToken", 520, 250, True, eNumControlType.eInputBox)
      AddFieldDef(4, eNumFieldType.eText, "AppKey", 520, 250, True, eNumControlType.eInputBox)
      AddFieldDef(5, eNumFieldType.eText, "Supplier Code", 520, 250, False, eNumControlType.eInputBox)
      WantTestButton = True
    End Sub
  End Class

  ''' <summary>
  ''' Stores a URL, a timeout and a secret in slots 1 to 3.
  ''' </summary>
  Public Class cMenuManagerInterface
    Inherits cBaseInterfaceRec

    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 3 is defined in the constructor as an input box with the boolean argument True.
    ''' </summary>
    Public Property Secret() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "Secret", 520, 250, True, eNumControlType.eInputBox)
      WantTestButton = True
    End Sub
  End Class

  ''' <summary>
  ''' Has the largest layout in the file, with thirteen fields. They hold connection details, the
  ''' chosen system, a flag set, an hours tolerance, an arguments string and break settings.
  ''' </summary>
  Public Class cTimeAttendanceInterface
    Inherits cBaseInterfaceRec

    ''' <summary>
    ''' The members are numbered 0 to 5 in declaration order, and slot 5 stores that number.
    ''' Inserting a member in the middle would re-map saved choices. The Interface combo lists all
    ''' six in this same order.
    ''' </summary>
    Public Enum enumTimeAttendanceSystem
      eNone
      ePelviVio
      ePosLink
      eExternalWeb
      eQuinyx
      eExternalApplication
    End Enum
    ''' <summary>
    ''' Values 0 and 1, stored in slot 9 through the Break System combo.
    ''' </summary>
    Public Enum enumBreakSystem
      eNone
      ePromptAtEnd
    End Enum
    ''' <summary>
    ''' Numbering starts at 1 and counts up, so eCompulsoryTALogon is 2, eBioMetricOnly is 3 and
    ''' eDontAllowClockOffIfOpenTracks is 4. Flag1 passes these values to cRecordset.BitSelected and
    ''' SetBit. The four labels in objFlagList are added in the same order.
    ''' </summary>
    Public Enum eTAFlags
      ePrintConfirmation = 1
      eCompulsoryTALogon
      eBioMetricOnly
      eDontAllowClockOffIfOpenTracks
    End Enum

    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 3 appears on the setup screen with the shorter label User.
    ''' </summary>
    Public Property APIUser() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 4 appears on screen as Key. Unlike the key fields in most classes here, it is defined
    ''' with the boolean argument False.
    ''' </summary>
    Public Property APIKey() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(4)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(4) = value
        End If
      End Set
    End Property
    Public Property TimeAttendanceSystem() As enumTimeAttendanceSystem
      Get
        If m_objRec IsNot Nothing Then
          ' The Long in slot 5 converts implicitly to the enum, so a stored 3 reads as
          ' eExternalWeb and a stored 5 as eExternalApplication. A number with no matching member
          ' still comes back as that number.
          Return m_objRec.LongField(5)
        Else
          Return enumTimeAttendanceSystem.eNone
        End If
      End Get
      Set(ByVal value As enumTimeAttendanceSystem)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(5) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' The raw flag word in slot 6, which Flag1 works through one eTAFlags value at a time. With no
    ''' record it reads as 0.
    ''' </summary>
    Public Property Flags1() As Long
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.LongField(6)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Long)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(6) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' The only Double field in the file, read and written through DoubleField(7). It returns 0
    ''' when there is no record.
    ''' </summary>
    Public Property HoursTolerance() As Double
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.DoubleField(7)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Double)
        If m_objRec IsNot Nothing Then
          m_objRec.DoubleField(7) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 8 holds free text, defined as an input box of up to 254 characters.
    ''' </summary>
    Public Property Arguments() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(8)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(8) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Declared Default, so an instance can be indexed directly with an eTAFlags value. The getter
    ''' tests that flag in Flags1. The setter hands Flags1, the flag and the new Boolean to
    ''' cRecordset.SetBit.
    ''' </summary>
    Default Public Property Flag1(ByVal eFlag As eTAFlags) As Boolean
      Get
        Return cRecordset.BitSelected(Flags1, eFlag)
      End Get
      Set(ByVal bValue As Boolean)
        Call cRecordset.SetBit(Flags1, eFlag, bValue)
      End Set
    End Property
    ''' <summary>
    ''' Slot 9: 0 means NONE and 1 means Prompt At End, matching the Break System combo. With no
    ''' record this returns eNone.
    ''' </summary>
    Public Property BreakSystem() As enumBreakSystem
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.LongField(9)
        Else
          Return enumBreakSystem.eNone
        End If
      End Get
      Set(ByVal value As enumBreakSystem)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(9) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 10 is defined as eLong with the label Show Break After Mins, and this property reads
    ''' and writes it through IntField.
    ''' </summary>
    Public Property ShowBreakAfterMins() As Integer
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.IntField(10)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.IntField(10) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 11 appears on screen as +- Break Interval. It is accessed through IntField and returns
    ''' 0 with no record.
    ''' </summary>
    Public Property BreakInterval() As Integer
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.IntField(11)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.IntField(11) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 12 is labelled Default Break Time and returns 0 when there is no record.
    ''' </summary>
    Public Property DefaultBreakTime() As Integer
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.IntField(12)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.IntField(12) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 13 is the last field, a text input of up to 254 characters.
    ''' </summary>
    Public Property ClockOffPrompt() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(13)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(13) = value
        End If
      End Set
    End Property

    ''' <summary>
    ''' The three lists are built before the field definitions because AddFieldDef takes them as
    ''' arguments. objFlagList holds plain strings for the flags control. objComboList and
    ''' objBreakList hold ComboBoxExItem entries whose ItemData is the stored enum value.
    ''' </summary>
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)

      Dim objFlagList As New ArrayList

      objFlagList.Add("Print Confirmation")
      objFlagList.Add("Compulsory TA Logon")
      objFlagList.Add("BioMetric Only")
      objFlagList.Add("Dont Allow ClockOff If Open Tracks")

      Dim objCombo As CustomControl.ComboBoxExItem
      Dim objComboList As New ArrayList
      Dim objBreakList As New ArrayList

      ' The two break entries, 0 and 1, go into their own list so that field 9 gets a separate
      ' combo.
      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "NONE"
      objCombo.ItemData = enumBreakSystem.eNone
      objBreakList.Add(objCombo)

      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "Prompt At End"
      objCombo.ItemData = enumBreakSystem.ePromptAtEnd
      objBreakList.Add(objCombo)

      ' Six system entries follow in enum order 0 to 5. Each ItemData is the value that slot 5
      ' will hold.
      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "NONE"
      objCombo.ItemData = enumTimeAttendanceSystem.eNone
      objComboList.Add(objCombo)

      objCombo = New CustomControl.ComboBoxExItem
      ' The label differs from the member name: the entry shown as "EPoS Manager" saves
      ' ePelviVio, which is 1.
      objCombo(1) = "EPoS Manager"
      objCombo.ItemData = enumTimeAttendanceSystem.ePelviVio
      objComboList.Add(objCombo)

      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "PosLink"
      objCombo.ItemData = enumTimeAttendanceSystem.ePosLink
      objComboList.Add(objCombo)

      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "External WebSite"
      objCombo.ItemData = enumTimeAttendanceSystem.eExternalWeb
      objComboList.Add(objCombo)

      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "Quinyx"
      objCombo.ItemData = enumTimeAttendanceSystem.eQuinyx
      objComboList.Add(objCombo)

      objCombo = New CustomControl.ComboBoxExItem
      objCombo(1) = "External Application"
      objCombo.ItemData = enumTimeAttendanceSystem.eExternalApplication
      objComboList.Add(objCombo)

      ' Field numbers 1 to 13 line up with the slots the properties above use.
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "User", 420, 150, False, eNumControlType.eInputBox)
      AddFieldDef(4, eNumFieldType.eText, "Key", 520, 250, False, eNumControlType.eInputBox)
      AddFieldDef(5, eNumFieldType.eLong, "Interface", 220, 50, False, eNumControlType.eComboBox, objComboList)
      ' The flags control gets the widest width in the file, 800, and takes its labels from
      ' objFlagList.
      AddFieldDef(6, eNumFieldType.eLong, "Flag", 800, 10, False, eNumControlType.eFlagsControl, objFlagList)
      AddFieldDef(7, eNumFieldType.eDouble, "Hours Tolerance", 80, 10, False, eNumControlType.eInputBox)
      AddFieldDef(8, eNumFieldType.eText, "Arguments", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(9, eNumFieldType.eLong, "Break System", 220, 50, False, eNumControlType.eComboBox, objBreakList)
      AddFieldDef(10, eNumFieldType.eLong, "Show Break After Mins", 80, 10, False, eNumControlType.eInputBox)
      AddFieldDef(11, eNumFieldType.eLong, "+- Break Interval", 80, 10, False, eNumControlType.eInputBox)
      AddFieldDef(12, eNumFieldType.eLong, "Default Break Time", 80, 10, False, eNumControlType.eInputBox)
      AddFieldDef(13, eNumFieldType.eText, "Clock Off Prompt", 500, 254, False, eNumControlType.eInputBox)


    End Sub
  End Class

  ''' <summary>
  ''' Stores seven settings: a URL, a timeout, a client id and secret, a location id, and a user
  ''' name and password.
  ''' </summary>
  Public Class cHugggInterface
    Inherits cBaseInterfaceRec

    Public Enum eNumFlags As Integer
      eNone = 1
    End Enum
    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)
    End Sub

    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 3 is an input box defined with the boolean argument False, unlike slots 4 and 7.
    ''' </summary>
    Public Property ClientID() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 4 appears on the setup screen as Secret.
    ''' </summary>
    Public Property ClientSecret() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(4)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(4) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 5 is the only field in the file that uses an eEnquiry control instead of an input box.
    ''' </summary>
    Public Property LocationID() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(5)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(5) = value
        End If
      End Set
    End Property
    Public Property UserName() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(6)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(6) = value
        End If
      End Set
    End Property
    Public Property Password() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(7)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(7) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Fields 4 and 7 are the two defined here with the boolean argument True.
    ''' </summary>
    Public Sub New(ByVal objrec As cInterface)
      MyBase.New(objrec)
      AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
      AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10)
      AddFieldDef(3, eNumFieldType.eText, "ClientID", 270, 120, False, eNumControlType.eInputBox)
      AddFieldDef(4, eNumFieldType.eText, "Secret", 270, 120, True, eNumControlType.eInputBox)
      AddFieldDef(5, eNumFieldType.eText, "Location ID", 270, 120, False, eNumControlType.eEnquiry)
      AddFieldDef(6, eNumFieldType.eText, "UserName", 270, 120, False, eNumControlType.eInputBox)
      AddFieldDef(7, eNumFieldType.eText, "Password", 270, 120, True, eNumControlType.eInputBox)
      WantTestButton = True
    End Sub
  End Class

  Partial Public Class cAtreeMoInterface
    Inherits cBaseInterfaceRec

    Public Overrides Sub InitSetupScreen(ByVal objForm As System.Windows.Forms.Form)

      MyBase.InitSetupScreen(objForm)

    End Sub
    ''' <summary>
    ''' Slots 1 to 5 follow the same URL, timeout and text pattern as the classes above, with the
    ''' user name in 3, the password in 4 and the location id in 5.
    ''' </summary>
    Public Property URL() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(1)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(1) = value
        End If
      End Set
    End Property
    Public Property TimeOut() As Integer
      Get
        Dim nVal As Integer = 0

        If m_objRec IsNot Nothing Then
          nVal = m_objRec.IntField(2)
        End If
        If nVal < 30 Then
          nVal = 30
        End If
        Return nVal
      End Get
      Set(ByVal value As Integer)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(2) = value
        End If
      End Set
    End Property
    Public Property UserName() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(3)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(3) = value
        End If
      End Set
    End Property
    Public Property Password() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(4)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(4) = value
        End If
      End Set
    End Property
    Public Property LocationID() As String
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.StringField(5)
        Else
          Return vbNullString
        End If
      End Get
      Set(ByVal value As String)
        If m_objRec IsNot Nothing Then
          m_objRec.StringField(5) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' The raw flag word in slot 6. Flag1 reads individual eNumFlags values from it.
    ''' </summary>
    Public Property Flags1() As Long
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.LongField(6)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Long)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(6) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Read-only and Default: indexing an instance with an eNumFlags value tests that flag in
    ''' Flags1. With no setter, flags change only when Flags1 is assigned as a whole.
    ''' </summary>
    Default Public ReadOnly Property Flag1(ByVal eFlag As eNumFlags) As Boolean
      Get
        Return cRecordset.BitSelected(Flags1, eFlag)
      End Get
    End Property
    ''' <summary>
    ''' Stored as a Long in slot 7, unlike cTescoCubcardInterface's text SupplierCode. With no
    ''' record it returns 0.
    ''' </summary>
    Public Property ReservationSupplierCode() As Long
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.LongField(7)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Long)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(7) = value
        End If
      End Set
    End Property
    ''' <summary>
    ''' Slot 8 holds a Long. With no record it returns 0, and writes are dropped.
    ''' </summary>
    Public Property BrandId() As Long
      Get
        If m_objRec IsNot Nothing Then
          Return m_objRec.LongField(8)
        Else
          Return 0
        End If
      End Get
      Set(ByVal value As Long)
        If m_objRec IsNot Nothing Then
          m_objRec.LongField(8) = value
        End If
      End Set
    End Property
  End Class

End Class
