' Configures the split-bill function: a split-type combo, a text field for the maximum number of
' bills and one flag. The constructor loads the split type from the first drop-down value and
' parses the stored text into m_iMaxBills.
Imports CustomControl

Namespace FunctionFlags


    Public Class cSplitBill
        Inherits cBaseFunctionFlags

        'Split Bill Flags
        Public Enum Flags
            DisableShareOption = 1
        End Enum

        ''' <summary>
        ''' These numbers are the item data of the Split Type combo, so a stored 2 means by seat.
        ''' </summary>
        Public Enum eSplitType
            eSimple = 0
            eAdvanced = 1
            eBySeat = 2
        End Enum

        Public m_eSplitType As eSplitType
        Public m_iMaxBills As Integer

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)

            ' The Imports of CustomControl lets ComboBoxExItem appear unqualified here.
            m_objCombo1.Items.Add(New ComboBoxExItem("Simple", eSplitType.eSimple))
            m_objCombo1.Items.Add(New ComboBoxExItem("Advanced", eSplitType.eAdvanced))
            m_objCombo1.Items.Add(New ComboBoxExItem("By Seat", eSplitType.eBySeat))

            Combo1Enabled("Split Type")

            StringValue1Enabled("Max Bills:", CustomControl.InputBox.MaskOptions.AlphaNumeric, 0, 0)

            'flags
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.DisableShareOption) = "Disable Share Option"

            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_eSplitType = m_objRec.m_lDropDownVal1
                ' The maximum is held as text in the first string value and turned into an Integer
                ' by cUtilities.StringToInt.
                m_iMaxBills = cUtilities.StringToInt(m_objRec.m_szStringVal1)
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class


End Namespace
