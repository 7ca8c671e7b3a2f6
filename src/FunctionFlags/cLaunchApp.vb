' Describes a key that launches an external application. The path and arguments come from two
' string fields, three flags govern instance handling, one combo picks where the path comes from
' and another picks an on-screen keyboard type. The constructor copies all four stored values into
' fields, and with no record they stay Nothing or 0.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports System.Windows.Forms
Imports CustomControl
Namespace FunctionFlags
Public Class cLaunchApp
  Inherits cBaseFunctionFlags

  ''' <summary>
  ''' Flags run from 1 to 3 in declaration order, and each is read from m_arrFlag1 through GetFlag.
  ''' </summary>
  Enum Flags
    KillOtherInstances = 1
    FindExistingInstance
    RunInPosLink
  End Enum

  Public Enum eOSKType
    eNone
    ePosLink
  End Enum

  Public m_szAppPath As String
  Public m_szArgs As String
  ''' <summary>
  ''' This is a plain integer rather than an enum: 0 is This Path and 1 is Terminal Config Path,
  ''' matching the items added to the first combo.
  ''' </summary>
  Public m_iMethod As Integer
  Public m_eOSKType As eOSKType

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
    StringValue1Enabled("Application Path:", InputBox.MaskOptions.eTextBoxBrowse, 0, 420)
    StringValue2Enabled("Application Args:", InputBox.MaskOptions.eTextBoxFreeText, 200)

    m_objFlagsControl.ClearFlagDescriptions()
    m_objFlagsControl.FlagText(Flags.KillOtherInstances) = "Kill Other Instances"
    m_objFlagsControl.FlagText(Flags.FindExistingInstance) = "Find Existing Instances"
    m_objFlagsControl.FlagText(Flags.RunInPosLink) = "Run In Application"
    Flags1Enabled(True)

    CType(m_objCombo1, ComboBox).Items.Clear()
    m_objCombo1.AddCol(1, 500)

    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("This Path", 0))
    CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Terminal Config Path", 1))


    Combo1Enabled("Launch Method:")

    CType(m_objCombo2, ComboBox).Items.Clear()
    m_objCombo2.AddCol(1, 500)

    ' eNone is 0 and ePosLink is 1, shown in the list as None and Application.
    CType(m_objCombo2, ComboBox).Items.Add(New ComboBoxExItem("None", eOSKType.eNone))
    CType(m_objCombo2, ComboBox).Items.Add(New ComboBoxExItem("Application", eOSKType.ePosLink))
    Combo2Enabled("OSK Type:")

    MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            m_szAppPath = m_objRec.m_szStringVal1
            m_szArgs = m_objRec.m_szStringVal2
            m_iMethod = CType(m_objRec.m_lDropDownVal1, Integer)
            m_eOSKType = CType(m_objRec.m_lDropDownVal2, eOSKType)
        End If
    End Sub
End Class
End Namespace
