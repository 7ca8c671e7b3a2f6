' Each class here describes one configurable till function and wraps a cFunctionsRec through the
' cBaseFunctionFlags base class. The constructor copies the record's generic slots
' (m_dDoubleVal1/2, m_szStringVal1, m_lDropDownVal1/2) into typed public fields, and does so only
' when the record is present. The default GetFlag indexer reads the base m_arrFlag1 array, using a
' Flags enum value as the index. InitSetupScreen prepares the editor: it labels flag checkboxes,
' enables value inputs and fills combos. Every override calls MyBase.InitSetupScreen as its final
' step, after the labels, inputs and combo items it configures are in place.
Imports CustomControl

Namespace FunctionFlags

Public Class cBrightNess
  Inherits cBaseFunctionFlags

  Public Enum Flags
    NONE = 0
  End Enum

  Public m_iLevel As Integer

  Public Sub New(ByVal objrec As cFunctionsRec)
    ' m_objRec is read only after MyBase.New has run, and each constructor here leaves its fields
    ' at their defaults when the record is Nothing.
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      ' CInt rounds half to even, so a stored 50.5 gives level 50 and 51.5 gives 52. Nothing here
      ' holds the value to the 1-100 range shown in the label.
      m_iLevel = CInt(m_objRec.m_dDoubleVal1)
    End If
  End Sub

  ''' <summary>
  ''' The enum value is the array index, so NONE here reads element 0. Most other classes here start
  ''' their flags at 1.
  ''' </summary>
  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    ' Clearing first stops labels left by a previously edited function type from showing on this
    ' one.
    m_objFlagsControl.ClearFlagDescriptions()

    DoubleValue1Enabled(0, "Level (1-100):")

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cNutritionInfo
  Inherits cBaseFunctionFlags

  Public Enum Flags
    ShowDietaryRequirements = 1
    ShowNutritionInfo = 2
    ShowIngredientsInfo = 3
    DisablePrint = 4
    PrintHeaderAndFooter = 5
    ShowProductNutrition = 6
    ShowPLUAllergens = 7
    ShowPLUDietarySuitability = 8
  End Enum

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()
    ' The Dietary Requirements checkbox gets a label only when the global method is 0. The two PLU
    ' checkboxes get labels only under the standardised method, so which extra flags appear
    ' depends on that one global option.
    If cGlobalOptions.GetOption.m_eAllergenAndDietarySuitabilityMethod = 0 Then
      m_objFlagsControl.FlagText(Flags.ShowDietaryRequirements) = "Dietary Requirements"
    End If
    m_objFlagsControl.FlagText(Flags.ShowNutritionInfo) = "Show Nutrition Info"
    m_objFlagsControl.FlagText(Flags.ShowIngredientsInfo) = "Show Ingredients Info"
    m_objFlagsControl.FlagText(Flags.DisablePrint) = "Disable Print"
    m_objFlagsControl.FlagText(Flags.PrintHeaderAndFooter) = "Print Receipt Header/Footer"
    m_objFlagsControl.FlagText(Flags.ShowProductNutrition) = "Show Product Nutrition"
    If cGlobalOptions.GetOption.m_eAllergenAndDietarySuitabilityMethod = cOptionsRec.eAllergenAndDietarySuitabilityMethod.eStandardisedAllergenDietarySuitability Then
      m_objFlagsControl.FlagText(Flags.ShowPLUAllergens) = "Show PLU Allergens"
      m_objFlagsControl.FlagText(Flags.ShowPLUDietarySuitability) = "Show PLU Dietary Suitability"
    End If

    ' Flags1Enabled is called after all labels are set, so the checkbox panel is shown with the
    ' texts chosen above.
    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cPrintVoucher
  Inherits cBaseFunctionFlags

  Public Enum Flags
    None = 1
  End Enum

  Public m_lVoucherNo As Long

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      ' A Double is assigned to a Long without an explicit conversion. VB rounds half to even
      ' here, so 12.5 becomes voucher 12 and 13.5 becomes 14.
      m_lVoucherNo = m_objRec.m_dDoubleVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()

    DoubleValue1Enabled(0, "Voucher No:")

    MyBase.InitSetupScreen(objrec)
  End Sub

End Class

Public Class cPreFixPLU
  Inherits cBaseFunctionFlags

  Public Enum Flags
    'no flags needed, key press designates flag
    NONE = 1
  End Enum

  Public m_szPrefix As String = String.Empty

  Public ReadOnly Property Prefix() As String
    Get
      ' The constructor may copy Nothing from the record, so this getter turns Nothing into an
      ' empty string. Callers can then concatenate without a null check.
      If m_szPrefix Is Nothing Then
        Prefix = String.Empty
      Else
        Prefix = m_szPrefix
      End If
    End Get
  End Property

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)
    If Not m_objRec Is Nothing Then
      ' This overwrites the String.Empty initializer, possibly with Nothing, which is why callers
      ' should use Prefix rather than the field.
      m_szPrefix = m_objRec.m_szStringVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    StringValue1Enabled("Prefix:", InputBox.MaskOptions.Characters, 40, 0)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cSuffixPLU
  Inherits cBaseFunctionFlags

  Public Enum Flags
    'no flags needed, key press designates flag
    NONE = 1
  End Enum

  Public m_szSuffix As String = String.Empty

  Public ReadOnly Property Suffix() As String
    Get
      ' This applies the same Nothing-to-empty rule as Prefix, because the constructor may store
      ' Nothing in m_szSuffix.
      If m_szSuffix Is Nothing Then
        Suffix = String.Empty
      Else
        Suffix = m_szSuffix
      End If
    End Get
  End Property

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)
    If Not m_objRec Is Nothing Then
      m_szSuffix = m_objRec.m_szStringVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    StringValue1Enabled("Suffix:", InputBox.MaskOptions.Characters, 40, 0)
    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cRenvaDexEOD
  Inherits cBaseFunctionFlags

  Public Enum Flags
    ''' <summary>
    ''' These enum numbers 1-4 are what GetFlag uses as positions in m_arrFlag1; the trailing
    ''' comments do not change them.
    ''' </summary>
    WarnIfClerksClockedOn = 1   '0001
    CompulsoryCashDeclaration = 2 '0002
    WarnIfopenTracks = 3          '0004
    DontAllowIfOpenTracks = 4    '0008
  End Enum

  Public m_lBatchReportNo As Long = 0
  Public m_iHoursTolarence As Integer = 0

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_lBatchReportNo = m_objRec.m_lDropDownVal1
      ' The hours tolerance is stored as text. CInt("3") gives 3, while an empty or non-numeric
      ' string throws and the catch falls back to 0.
      Try
        m_iHoursTolarence = CInt(m_objRec.m_szStringVal1)
      Catch ex As Exception
        m_iHoursTolarence = 0
      End Try
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    Dim objBatchreports As New cBatchReportsHead
    ' The batch report list is loaded with a "No Report" entry before Combo1Enabled shows the
    ' combo, so the first choice means nothing runs.
    objBatchreports.InitCombo(m_objCombo1, "No Report")
    Combo1Enabled("Report To Run:")
    ' The input uses a numeric mask, so the text read back in the constructor is normally
    ' convertible. The Try block still covers a blank value.
    StringValue1Enabled("Hours Tolerance:", InputBox.MaskOptions.Number, 2, 0)

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.WarnIfClerksClockedOn) = "Warn If Clerks Clocked On"
    m_objFlagsControl.FlagText(Flags.CompulsoryCashDeclaration) = "Compulsory Cash Declaration"
    m_objFlagsControl.FlagText(Flags.WarnIfopenTracks) = "Warn If Open Tracks"                '0004
    m_objFlagsControl.FlagText(Flags.DontAllowIfOpenTracks) = "Dont Allow If Open Tracks"

    Flags1Enabled(True)
    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cRenvaDexEOS
  Inherits cBaseFunctionFlags

  Public Enum Flags
    WarnIfClerksClockedOn = 1   '0001
    CompulsoryCashDeclaration = 2 '0002
    WarnIfopenTracks = 3          '0004
    DontAllowIfOpenTracks = 4    '0008
    WarnIfOpenWastageBook = 5     '0010
  End Enum

  Public Enum eTerminalSelection
    ePromptForTerminal = 0
    eAllTerminalsNoSelection = 1
    eThisTerminalOnly = 2
    ePromptForTerminalAllLocations = 3
    eAllTerminalsNoSelectionAllLocations = 4
  End Enum

  Public m_lBatchReportNo As Long = 0
  Public m_eTerminalSelection As eTerminalSelection

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_lBatchReportNo = m_objRec.m_lDropDownVal1
      ' CType does not check that the number names a member, so a stored value outside 0-4 is kept
      ' as an unnamed eTerminalSelection value.
      m_eTerminalSelection = CType(m_objRec.m_lDropDownVal2, eTerminalSelection)
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    Dim objBatchreports As New cBatchReportsHead
    objBatchreports.InitCombo(m_objCombo1, "No Report")
    Combo1Enabled("Report To Run:")
    Combo2Enabled("Terminal Selection:")

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.WarnIfClerksClockedOn) = "Warn If Clerks Clocked On"
    m_objFlagsControl.FlagText(Flags.CompulsoryCashDeclaration) = "Compulsory Cash Declaration"
    m_objFlagsControl.FlagText(Flags.WarnIfopenTracks) = "Warn If Open Tracks"                '0004
    m_objFlagsControl.FlagText(Flags.DontAllowIfOpenTracks) = "Dont Allow If Open Tracks"
    m_objFlagsControl.FlagText(Flags.WarnIfOpenWastageBook) = "Warn If Open Wastage Book"

    ' The terminal choices are rebuilt from scratch each time the screen opens, in a single
    ' 400-wide column.
    m_objCombo2.Items.Clear()
    m_objCombo2.AddCol(1, 400)

    Dim objItem As ComboBoxExItem
    objItem = New ComboBoxExItem
    objItem.Item(1) = "Prompt For Terminal"
    ' Each item's ItemData is the enum number, 0 to 4 in the order added. This matches the value
    ' the constructor casts back from m_lDropDownVal2.
    objItem.ItemData = eTerminalSelection.ePromptForTerminal
    m_objCombo2.Items.Add(objItem)

    objItem = New ComboBoxExItem
    objItem.Item(1) = "All Terminals - No Selection"
    objItem.ItemData = eTerminalSelection.eAllTerminalsNoSelection
    m_objCombo2.Items.Add(objItem)

    objItem = New ComboBoxExItem
    objItem.Item(1) = "This Terminal - No Selection"
    objItem.ItemData = eTerminalSelection.eThisTerminalOnly
    m_objCombo2.Items.Add(objItem)

    objItem = New ComboBoxExItem
    objItem.Item(1) = "Prompt For Terminal - All Locations"
    objItem.ItemData = eTerminalSelection.ePromptForTerminalAllLocations
    m_objCombo2.Items.Add(objItem)

    objItem = New ComboBoxExItem
    objItem.Item(1) = "All Terminals - No Selection - All Locations"
    objItem.ItemData = eTerminalSelection.eAllTerminalsNoSelectionAllLocations
    m_objCombo2.Items.Add(objItem)

    Flags1Enabled(True)
    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cCaptureCreditCardDetails
  Inherits cBaseFunctionFlags

  Public Enum Flags
    UseEFT = 1
    AccountVerificationOnly = 2
  End Enum

  Public m_dPreAuthValue As Double = 0
  Public m_dPreAuthIncrement As Decimal = 0

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      ' The pre-auth value stays a Double, while the increment is converted with CDec, so
      ' arithmetic on the increment avoids binary rounding.
      m_dPreAuthValue = m_objRec.m_dDoubleVal1
      m_dPreAuthIncrement = CDec(m_objRec.m_dDoubleVal2)
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()

    m_objFlagsControl.FlagText(Flags.UseEFT) = "Use EFT"
    m_objFlagsControl.FlagText(Flags.AccountVerificationOnly) = "Account Verification Only"
    ' Both amounts are set up with the same first argument, 2, as the other money fields here,
    ' unlike the 0 used for level and voucher number.
    DoubleValue1Enabled(2, "Pre-Auth Value:")
    DoubleValue2Enabled(2, "Pre-Auth Increment:")
    Flags1Enabled(True)
    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cWaitingList

  Inherits cBaseFunctionFlags

  Public Enum Flags
    NONE = 1
  End Enum

  Public Enum enumPageType
    eNone = 0
    eSMS = 1
    ePager = 2
  End Enum

  Public m_lSeatingArea As Long = 0
  Public m_ePageType As enumPageType

  Public Sub New(ByVal objrec As cFunctionsRec)

    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_lSeatingArea = m_objRec.m_lDropDownVal1
      ' A Long is assigned straight to the enum without a cast, so any stored number, even one
      ' outside 0-2, is kept.
      m_ePageType = m_objRec.m_lDropDownVal2
    End If

  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()

    ' Both combos are emptied and given their single 500-wide column before any list is loaded, so
    ' reopening the screen does not duplicate entries.
    m_objCombo1.Items.Clear()
    m_objCombo1.AddCol(1, 500)

    m_objCombo2.Items.Clear()
    m_objCombo2.AddCol(1, 500)

    Dim objSA As New EposDatabase.cSeatingAreas
    ' Seating areas are listed after a "Prompt For Area" entry, giving a choice that leaves the
    ' area to be asked for at run time.
    objSA.InitCombo(m_objCombo1, "Prompt For Area")
    Combo1Enabled("Area:")

    Dim objItem As ComboBoxExItem

    objItem = New ComboBoxExItem
    objItem.Item(1) = "None"
    ' The page-type ItemData values 0, 1 and 2 match enumPageType, which the constructor reads
    ' back from m_lDropDownVal2.
    objItem.ItemData = enumPageType.eNone
    m_objCombo2.Items.Add(objItem)

    objItem = New ComboBoxExItem
    objItem.Item(1) = "SMS"
    objItem.ItemData = enumPageType.eSMS
    m_objCombo2.Items.Add(objItem)

    objItem = New ComboBoxExItem
    objItem.Item(1) = "Pager"
    objItem.ItemData = enumPageType.ePager
    m_objCombo2.Items.Add(objItem)

    Combo2Enabled("Page Type:")

    MyBase.InitSetupScreen(objrec)
  End Sub

End Class

Public Class cExtraCharge
  Inherits cBaseFunctionFlags

  Public Enum Flags
    PromptOnSubTotal = 1
  End Enum

  Public Enum ePromptType
    eValue = 0
    eQuantity = 1
  End Enum

  Public m_dValue As Double = 0
  Public m_eValueType As ePromptType

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_dValue = m_objRec.m_dDoubleVal1
      ' The drop-down number is assigned to ePromptType without a check: 0 means value, 1 means
      ' quantity, and any other number is kept unnamed.
      m_eValueType = m_objRec.m_lDropDownVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()

    m_objFlagsControl.FlagText(Flags.PromptOnSubTotal) = "Prompt At SubTotal"
    ' The flag panel is enabled before the combo is filled; only the PromptOnSubTotal checkbox has
    ' a label.
    Flags1Enabled(True)

    m_objCombo1.Items.Clear()
    m_objCombo1.AddCol(1, 425)
    Dim objItem As ComboBoxExItem

    objItem = New ComboBoxExItem
    objItem.Item(1) = "Value"
    objItem.ItemData = ePromptType.eValue
    m_objCombo1.Items.Add(objItem)
    objItem = New ComboBoxExItem
    objItem.Item(1) = "Quantity"
    objItem.ItemData = ePromptType.eQuantity
    m_objCombo1.Items.Add(objItem)

    Combo1Enabled("Prompt Type:")

    DoubleValue1Enabled(2, "Value:")

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cCharityDonation
  Inherits cBaseFunctionFlags

  Public Enum Flags
    NONE = 1
  End Enum

  Public Enum eRoundMethod
    eNone = 0
    eNextPound = 1
  End Enum

  Public m_dValue As Double = 0
  Public m_eRoundMethod As eRoundMethod

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_dValue = m_objRec.m_dDoubleVal1
      ' The rounding method comes from the first drop-down: 0 is none and 1 is the "Next 1.00"
      ' choice listed below.
      m_eRoundMethod = m_objRec.m_lDropDownVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    DoubleValue1Enabled(2, "Value:")
    ' Combo1 is enabled here before its items are cleared and added, unlike most classes here,
    ' which fill a combo before enabling it.
    Combo1Enabled("Round Method:")

    m_objCombo1.Items.Clear()
    m_objCombo1.AddCol(1, 600)
    Dim objItem As ComboBoxExItem

    objItem = New ComboBoxExItem
    objItem.Item(1) = "None"
    objItem.ItemData = eRoundMethod.eNone
    m_objCombo1.Items.Add(objItem)
    objItem = New ComboBoxExItem
    objItem.Item(1) = "Next 1.00"
    objItem.ItemData = eRoundMethod.eNextPound
    m_objCombo1.Items.Add(objItem)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cEFTBillLodging
  Inherits cBaseFunctionFlags

  Public Enum Flags
    PrintABill = 1
    PrintAReceipt = 2
  End Enum

  Public Enum eEFTBillSystem
    eVerifone = 0
  End Enum

  Public m_szServerIP As String = String.Empty
  Public m_lMediaNo As Long = 0
  Public m_eEFTSystem As eEFTBillSystem

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_szServerIP = m_objRec.m_szStringVal1
      m_lMediaNo = m_objRec.m_lDropDownVal1
      ' Only Verifone (0) is offered, so a newly saved record normally holds 0 in the second
      ' drop-down slot.
      m_eEFTSystem = CType(m_objRec.m_lDropDownVal2, eEFTBillSystem)
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objFlagsControl.ClearFlagDescriptions()

    m_objFlagsControl.FlagText(Flags.PrintABill) = "Print A Bill"
    m_objFlagsControl.FlagText(Flags.PrintAReceipt) = "Print A Receipt"

    ' The server address is typed as free text with a 17-character setting; nothing here checks
    ' its format.
    StringValue1Enabled("Server IP:", InputBox.MaskOptions.Characters, 17, 0)

    Dim objMedia As New cMedia
    ' The media list gets an empty first-entry text, unlike the labelled first entries used in
    ' other combos here.
    objMedia.InitCombo(m_objCombo1, "")

    m_objCombo2.Items.Clear()
    m_objCombo2.AddCol(1, 425)
    Dim objItem As ComboBoxExItem

    objItem = New ComboBoxExItem
    objItem.Item(1) = "Verifone"
    objItem.ItemData = eEFTBillSystem.eVerifone
    m_objCombo2.Items.Add(objItem)

    Combo1Enabled("Media To Use:")
    Combo2Enabled("Bill Lodge System:")

    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cTransactionName
  Inherits cBaseFunctionFlags

  Public Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' There is no initializer, so this stays Nothing when the record is absent or holds Nothing.
  ''' Callers must allow for that.
  ''' </summary>
  Public m_szTransactionName As String

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_szTransactionName = m_objRec.m_szStringVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    ' The screen labels this value "Track Name", and it is the same string slot the constructor
    ' copies into m_szTransactionName.
    StringValue1Enabled("Track Name:", InputBox.MaskOptions.Characters, 0, 0)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cChangeQuickServiceKeyboards
  Inherits cBaseFunctionFlags

  Public Enum Flags
    MakePermanentChange = 1
  End Enum

  Public m_lTopKeyboard As Long
  Public m_lBottomKeyboard As Long

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_lTopKeyboard = m_objRec.m_lDropDownVal1
      m_lBottomKeyboard = m_objRec.m_lDropDownVal2
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    Dim objKeyboardHead As New cKeyboardHead
    ' Both combos list only quick-service keyboards, each headed by "<NO CHANGE>", so top and
    ' bottom can be changed on their own.
    objKeyboardHead.InitCombo(cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard, m_objCombo1, "<NO CHANGE>")
    objKeyboardHead.InitCombo(cKeyboardHeadRec.eKeyBoardType.eQuickServiceKeyboard, m_objCombo2, "<NO CHANGE>")
    Combo1Enabled("Top Keyboard")
    Combo2Enabled("Bottom Keyboard")

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.MakePermanentChange) = "Make Permanent Change"
    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cEditTerminalConfig
  Inherits cBaseFunctionFlags

  Public Enum Flags
    MakePermanentChange = 1
  End Enum

  Public m_eOption As cECRRec.eChangeFlagOptions
  Public m_szStringVal1 As String = ""

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      ' The option number is assigned to the eChangeFlagOptions enum without a check.
      m_eOption = m_objRec.m_lDropDownVal1
      m_szStringVal1 = m_objRec.m_szStringVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    Dim objECR As New cECRRec
    ' The option combo is filled by cECRRec before Combo1Enabled shows it; ComboChanged below
    ' reacts to selections in it.
    objECR.InitChangeFlagsCombo(m_objCombo1)
    Combo1Enabled("Option:")

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.MakePermanentChange) = "Make Permanent Change"
    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)
  End Sub

  ''' <summary>
  ''' Other combo numbers are ignored. For combo 1, the string input is shown only when the selected
  ''' option needs one, so the screen follows the selection as it changes.
  ''' </summary>
  Public Overrides Sub ComboChanged(ByVal objCombo As System.Windows.Forms.ComboBox, ByVal iCombo As Integer)
    Select Case iCombo
      Case 1
        Dim objItem As ComboBoxExItem
        objItem = CType(objCombo.SelectedItem, ComboBoxExItem)
        If Not objItem Is Nothing Then
          ' LongItemData is narrowed to Byte before becoming the enum, so item data above 255 or
          ' below 0 raises an overflow exception here.
          Dim eOption As cECRRec.eChangeFlagOptions = CType(objItem.LongItemData, Byte)

          Select Case eOption

            Case cECRRec.eChangeFlagOptions.eDefaultFunctionBarPage
              ' Only the default function-bar page option takes a typed value, a number with
              ' settings 2 and 100. Every other option hides the input through
              ' StringValue1Disabled.
              StringValue1Enabled("Page Number:", InputBox.MaskOptions.Number, 2, 100)

            Case Else
              StringValue1Disabled()

          End Select
        End If

    End Select
  End Sub

End Class

Public Class cChangeDefaultKeyboard
  Inherits cBaseFunctionFlags

  Public Enum Flags
    MakePermanentChange = 1
  End Enum

  Public m_lKeyboard As Long

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_lKeyboard = m_objRec.m_lDropDownVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    Dim objKeyboardHead As New cKeyboardHead
    ' Only main keyboards are offered, headed by "<NO CHANGE>". The chosen entry ends up in
    ' m_lKeyboard via the first drop-down slot.
    objKeyboardHead.InitCombo(cKeyboardHeadRec.eKeyBoardType.eMainKeyboard, m_objCombo1, "<NO CHANGE>")
    Combo1Enabled("Keyboard")

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.MakePermanentChange) = "Make Permanent Change"
    Flags1Enabled(True)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cLockTerminal
  Inherits cBaseFunctionFlags

  Public Enum Flags
    NONE = 1
  End Enum

  ''' <summary>
  ''' The field is private, so callers reach the code only through LockCode, which never returns
  ''' Nothing.
  ''' </summary>
  Private m_szLockCode As String

  Public ReadOnly Property LockCode() As String
    Get
      If m_szLockCode Is Nothing Then
        LockCode = String.Empty
      Else
        LockCode = m_szLockCode
      End If
    End Get
  End Property

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      m_szLockCode = m_objRec.m_szStringVal1
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    ' The unlock code uses a numeric mask and a setting of 10, and is kept as a string, so leading
    ' zeros in the typed code are preserved.
    StringValue1Enabled("Unlock Code:", InputBox.MaskOptions.Number, 10, 0)

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class

Public Class cUpdateTableStatus
  Inherits cBaseFunctionFlags

  Public Enum Flags
    NONE = 1
  End Enum

  Public m_eStatus As cTransaction.eNumResStatus

  Public Sub New(ByVal objrec As cFunctionsRec)
    MyBase.New(objrec)

    If Not m_objRec Is Nothing Then
      Try
        ' The catch covers only a conversion that throws, such as a number too large for the
        ' enum's underlying type. An in-range number with no named member is kept as is.
        m_eStatus = CType(m_objRec.m_lDropDownVal1, cTransaction.eNumResStatus)
      Catch ex As Exception
        m_eStatus = cTransaction.eNumResStatus.eNoStatus
      End Try
    End If
  End Sub

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    m_objCombo1.Items.Clear()
    m_objCombo1.AddCol(1, 500)
    ' "Prompt" is always the first entry, with item data 0.
    m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Prompt", 0))

    Dim objReasons As New cReasonCodes
    ' The SortedList is walked in key order. A reason code is listed only when GetCourseStatusNo
    ' maps its code number to a non-zero status.
    Dim slReasons As SortedList = objReasons.GetCacheArray(cReasonCodes.eReasonCodes.eTableCourseStatus)
    If slReasons.Count > 0 Then
      Dim objReason As cReasonCodesRec
      For Each objEntry As DictionaryEntry In slReasons
        objReason = objEntry.Value
        Dim eStatus As cTransaction.eNumResStatus = cTransaction.GetCourseStatusNo(objReason.m_lCodeNo)
        If (eStatus <> 0) Then
          m_objCombo1.Items.Add(New ComboBoxExItem(objReason.Description, eStatus))
        End If
      Next objEntry
    Else
      ' With no table-course reason codes cached, four fixed course statuses with item data 2-5
      ' are offered instead.
      m_objCombo1.Items.Add(New ComboBoxExItem("Drinks", 2))
      m_objCombo1.Items.Add(New ComboBoxExItem("Starter", 3))
      m_objCombo1.Items.Add(New ComboBoxExItem("Main", 4))
      m_objCombo1.Items.Add(New ComboBoxExItem("Dessert", 5))
    End If

    ' These five entries are appended in either case. Their item data is not in list order: Paid
    ' is 18 but comes after Cleaning, which is 19.
    m_objCombo1.Items.Add(New ComboBoxExItem("Bill Printed", 17))
    m_objCombo1.Items.Add(New ComboBoxExItem("Cleaning", 19))
    m_objCombo1.Items.Add(New ComboBoxExItem("Paid", 18))
    m_objCombo1.Items.Add(New ComboBoxExItem("Cleaned", 20))
    m_objCombo1.Items.Add(New ComboBoxExItem("Closed", 21))

    Combo1Enabled("Status:")

    MyBase.InitSetupScreen(objrec)
  End Sub
End Class


End Namespace
