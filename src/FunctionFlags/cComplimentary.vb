' Configures the complimentary function: the first combo lists complimentary reason codes, the
' second picks whether the value is an amount or a percentage, and four flags are captioned. The
' constructor copies both drop-down values into m_iCompReason and m_eValueType, and the default
' indexer exposes the flags.
Namespace FunctionFlags
    Public Class cComplimentary

        Inherits cBaseFunctionFlags

        'Complementary Flags
        Public Enum Flags
            PrintExtraReceiptWithSignature = 1
            PromptForDetails = 2
            AllowValueEntry = 3    'used to change reason to extra value reason
            SelectAllFromGroup = 4
        End Enum

        ''' <summary>
        ''' Numbers match the item data of the Value Type combo; eNone has no combo item, so it is
        ''' what a missing record leaves.
        ''' </summary>
        Public Enum eCompValueType
            eNone = 0
            eValue = 1
            ePercentage = 2
        End Enum

        Public m_iCompReason As Integer
        Public m_eValueType As eCompValueType


        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)


            Dim objReasonCodes As New cReasonCodes
            ' Reason codes are limited to the complimentary kind, with "Show List" as the leading
            ' entry.
            objReasonCodes.InitCombo(cReasonCodes.eReasonCodes.eComp, m_objCombo1, "Show List")
            Dim objItem As CustomControl.ComboBoxExItem

            Combo1Enabled("Reason Code:")

            m_objCombo2.Items.Clear()
            m_objCombo2.AddCol(1, 500)

            ' Amount maps to 1 and Percentage to 2, so a saved second drop-down value of 2 becomes
            ' ePercentage in the constructor.
            objItem = New CustomControl.ComboBoxExItem("Amount", eCompValueType.eValue)
            m_objCombo2.Items.Add(objItem)
            objItem = New CustomControl.ComboBoxExItem("Percentage", eCompValueType.ePercentage)
            m_objCombo2.Items.Add(objItem)


            Combo2Enabled("Value Type:")

            'flags

            m_objFlagsControl.ClearFlagDescriptions()

            m_objFlagsControl.FlagText(Flags.PrintExtraReceiptWithSignature) = "Print Extra Receipt With Signature"
            m_objFlagsControl.FlagText(Flags.PromptForDetails) = "Prompt For Details"
            m_objFlagsControl.FlagText(Flags.AllowValueEntry) = "Allow Value Entry"
            m_objFlagsControl.FlagText(Flags.SelectAllFromGroup) = "Select All From Group"

            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_iCompReason = m_objRec.m_lDropDownVal1
                ' The stored number is converted straight to the enum; a number with no member,
                ' such as 5, is kept as it is.
                m_eValueType = m_objRec.m_lDropDownVal2
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

    End Class


End Namespace
