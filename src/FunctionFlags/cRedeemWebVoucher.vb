' Configures the web voucher redemption function. Combo 1 lists voucher systems, and the
' constructor casts the stored first drop-down value into m_enumVoucherSystem. VoucherDescription
' turns a system into display text through cUsrTxt.Txt, and no flags are labelled. The combo, the
' description switch and the enum each cover a different set of systems, so all three must be
' checked when a system is added.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cRedeemWebVoucher
        Inherits cBaseFunctionFlags

        ''' <summary>
        ''' Set from m_lDropDownVal1. It stays eNone (0) when no record exists.
        ''' </summary>
        Public m_enumVoucherSystem As enumVoucherSystem

        Public Enum Flags
            NONE = 0
        End Enum

        ''' <summary>
        ''' Records store these numbers, so existing values must not be renumbered. The value 2 is
        ''' not used.
        ''' </summary>
        Public Enum enumVoucherSystem
            eNone = 0
            eRippleEffect = 1
            eRenvaDex = 3
            ePassbook = 4
            eFlyPay = 5
            eAtreemo = 6
            eFishBowl = 7
            eEagleEye = 8
            eHuggg = 9
            e5Loyalty = 10
            ePepper = 11
            eiCoupon = 12
            ePlayTechNeon = 13
            eThankQ = 14
            eEagleEyeRewards = 15
        End Enum

        ''' <summary>
        ''' This is Shared, so it needs no instance. Each listed system's text passes through
        ''' cUsrTxt.Txt, and eRenvaDex is shown as "Epos Manager".
        ''' </summary>
        Public Shared Function VoucherDescription(eSystem As enumVoucherSystem) As String

            Select Case eSystem
                Case enumVoucherSystem.eRippleEffect
                    Return cUsrTxt.Txt("Ripple Effect")
                Case enumVoucherSystem.eRenvaDex
                    Return cUsrTxt.Txt("Epos Manager")
                Case enumVoucherSystem.ePassbook
                    Return cUsrTxt.Txt("Passbook")
                Case enumVoucherSystem.eFlyPay
                    Return cUsrTxt.Txt("FlyPay")
                Case enumVoucherSystem.eAtreemo
                    Return cUsrTxt.Txt("Atreemo")
                Case enumVoucherSystem.eFishBowl
                    Return cUsrTxt.Txt("FishBowl")
                Case enumVoucherSystem.eEagleEye
                    Return cUsrTxt.Txt("EagleEye")
                Case enumVoucherSystem.eHuggg
                    Return cUsrTxt.Txt("Hugg")
                Case enumVoucherSystem.e5Loyalty
                    Return cUsrTxt.Txt("5 Loyalty")
                Case enumVoucherSystem.eiCoupon
                    Return cUsrTxt.Txt("iCoupon")
                ' Reached by eNone, ePepper, ePlayTechNeon, eThankQ, eEagleEyeRewards and any
                ' undefined number. None of these call cUsrTxt.Txt.
                Case Else
                    Return String.Empty
            End Select
        End Function


        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)


            ' Ten rows are added, NONE first, each carrying its enum value as item data.
            ' e5Loyalty, ePepper, ePlayTechNeon, eThankQ and eEagleEyeRewards are not offered.
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("NONE", enumVoucherSystem.eNone))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("RippleEffect", enumVoucherSystem.eRippleEffect))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Epos Manager", enumVoucherSystem.eRenvaDex))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Passbook", enumVoucherSystem.ePassbook))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("FlyPay", enumVoucherSystem.eFlyPay))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Atreemo", enumVoucherSystem.eAtreemo))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("FishBowl", enumVoucherSystem.eFishBowl))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("EagleEye", enumVoucherSystem.eEagleEye))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Huggg", enumVoucherSystem.eHuggg))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("iCoupon", enumVoucherSystem.eiCoupon))


            Combo1Enabled("Voucher System:")

            ' Clearing leaves no flag labelled, and Flags1Enabled is not called.
            m_objFlagsControl.ClearFlagDescriptions()

            MyBase.InitSetupScreen(objrec)


        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If Me.m_objRec Is Nothing = False Then
                ' The record value is converted implicitly. For example, 6 gives eAtreemo.
                Me.m_enumVoucherSystem = Me.m_objRec.m_lDropDownVal1
            End If
        End Sub

    End Class

End Namespace
