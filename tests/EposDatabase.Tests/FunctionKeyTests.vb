Imports System.Windows.Forms
Imports CustomControl
Imports EposDatabase.FunctionFlags

''' <summary>
''' D1 to D4: a function key's stored setup is read back through its flag class, its setup screen
''' shows its captions, stored values and defaults, and the drawer-choice combos fill. Function
''' numbers 3000 to 3999.
''' </summary>
Public Class FunctionKeyTests

    ''' <summary>
    ''' The back office's shared function setup screen: a form with every control hidden until the
    ''' function's flag class shows the ones it uses.
    ''' </summary>
    Private Class SetupScreen
        Inherits Form

        Public lblCombo1 As New Label, comDropDown1 As New ComboBoxEx
        Public lblCombo2 As New Label, comDropDown2 As New ComboBoxEx
        Public lblDoubleVal1 As New Label, txtDoubleVal1 As New InputBox
        Public lblDoubleVal2 As New Label, txtDoubleVal2 As New InputBox
        Public lblStringVal1 As New Label, txtStringVal1 As New InputBox
        Public lblStringVal2 As New Label, txtStringVal2 As New InputBox
        Public FlagsControl1 As New FlagsControl

        Public Sub New()
            Controls.AddRange(New Control() {lblCombo1, comDropDown1, lblCombo2, comDropDown2, lblDoubleVal1, txtDoubleVal1, lblDoubleVal2, txtDoubleVal2,
                                             lblStringVal1, txtStringVal1, lblStringVal2, txtStringVal2, FlagsControl1})
            For Each objControl As Control In Controls
                objControl.Visible = False
            Next
            Show()
        End Sub

        ''' <summary>Hands the controls to the function's flag class and fills them from objRec.</summary>
        Public Sub Open(ByVal objFlags As cBaseFunctionFlags, ByVal objRec As cFunctionsRec, Optional ByVal bNewKey As Boolean = False)
            objFlags.InitCombo1(lblCombo1, comDropDown1)
            objFlags.InitCombo2(lblCombo2, comDropDown2)
            objFlags.InitDoubleValue1(lblDoubleVal1, txtDoubleVal1)
            objFlags.InitDoubleValue2(lblDoubleVal2, txtDoubleVal2)
            objFlags.InitStringValue1(lblStringVal1, txtStringVal1)
            objFlags.InitStringValue2(lblStringVal2, txtStringVal2)
            objFlags.InitFlags1(FlagsControl1)
            objFlags.InitSetupScreen(objRec)
            If bNewKey Then objFlags.SetDefaults(comDropDown1, comDropDown2, txtDoubleVal1, txtStringVal1, txtStringVal2, FlagsControl1, txtDoubleVal2)
        End Sub

    End Class

    ''' <summary>Stores function key lFunctionNo and returns its cached record.</summary>
    Private Shared Function StoreKey(ByVal lFunctionNo As Long, ByVal eType As cFunctions.FunctionKey, ByVal lFlag1 As Long, ByVal lDropDown1 As Long,
                                     Optional ByVal dDouble1 As Double = 0) As cFunctionsRec
        Dim szPath As String = TestDatabase.AppPath
        StoreRows.InsertRow(New cFunctions, "FunctionNo", lFunctionNo, "Description", "Ui2 " & eType.ToString(), "FunctionType", eType,
                       "Flag1", lFlag1, "DropDownValue1", lDropDown1, "DoubleValue1", dDouble1)
        Return New cFunctions().FindCache(lFunctionNo)
    End Function

    Private Shared Function ItemTexts(ByVal objCombo As ComboBoxEx) As List(Of String)
        Return objCombo.Items.Cast(Of ComboBoxExItem)().Select(Function(objItem) objItem.ToString()).ToList()
    End Function

    <Fact>
    Public Sub NoSaleKeyShowsItsStoredSetupAndReadsItsFlagsBack()
        Dim objRec As cFunctionsRec = StoreKey(3001, cFunctions.FunctionKey.NoSale, 2, cBaseFunctionFlags.DrawerFlags.BothDrawers)
        Dim objFlags As cBaseFunctionFlags = New cFunctions().GetFunctionFromOffset(3001).m_objFlagClass
        Assert.IsType(Of cNOSale)(objFlags)

        Using objScreen As New SetupScreen
            objScreen.Open(objFlags, objRec)
            Assert.Equal("Opens Drawer:", objScreen.lblCombo1.Text)
            Assert.True(objScreen.comDropDown1.Visible)
            Assert.False(objScreen.comDropDown2.Visible)
            Assert.Equal(5, objScreen.comDropDown1.Items.Count)
            Assert.Equal("Both Drawers", objScreen.comDropDown1.SelectedItem.ToString())
            Assert.Equal("Prompt For Reason", objScreen.FlagsControl1.FlagText(cNOSale.Flags.PromptForReason))
            Assert.True(objScreen.FlagsControl1.FlagValue(cNOSale.Flags.PromptForReason))
            Assert.False(objScreen.FlagsControl1.FlagValue(cNOSale.Flags.PrintReceipt))
        End Using

        Dim objNoSale As New cNOSale(objRec)
        Assert.True(objNoSale(cNOSale.Flags.PromptForReason))
        Assert.False(objNoSale(cNOSale.Flags.PrintReceipt))
        Assert.Equal(cBaseFunctionFlags.DrawerFlags.BothDrawers, objNoSale.m_iOpensDrawer)
    End Sub

    <Fact>
    Public Sub PaidOutPrintReceiptAndRefundScreensFillTheirCombosFromTheTables()
        Dim szPath As String = TestDatabase.AppPath
        StoreRows.InsertRow(New cMedia, "MediaNo", 3001, "Description", "Ui2 Petty Cash")
        StoreRows.InsertRow(New cPrinters, "PrinterNo", 3001, "Description", "Ui2 Bar Printer")

        Dim objPaidOutRec As cFunctionsRec = StoreKey(3002, cFunctions.FunctionKey.PaidOut, 3, 3001, 25.5)
        Using objScreen As New SetupScreen
            objScreen.Open(New cPaidOut(Nothing), objPaidOutRec)
            Assert.Equal("0 No Restriction", ItemTexts(objScreen.comDropDown1)(0))
            Assert.Equal("3001 Ui2 Petty Cash", objScreen.comDropDown1.SelectedItem.ToString())
            Assert.Equal("Max Value:", objScreen.lblDoubleVal1.Text)
            Assert.Equal(25.5, objScreen.txtDoubleVal1.DoubleValue)
            Assert.Equal("Print Extra Receipt With Signature", objScreen.FlagsControl1.FlagText(1))
        End Using
        Dim objPaidOut As New cPaidOut(objPaidOutRec)
        Assert.True(objPaidOut(cPaidOut.Flags.PrintExtraReceiptWithSignature) AndAlso objPaidOut(cPaidOut.Flags.PromptForDetails))
        Assert.Equal(25.5, objPaidOut.m_dMaxValue)
        Assert.Equal(3001L, objPaidOut.m_lMediaRestriction)

        Dim objReceiptRec As cFunctionsRec = StoreKey(3003, cFunctions.FunctionKey.PrintReceipt, 1, 3001)
        Using objScreen As New SetupScreen
            objScreen.Open(New cPrintReceipt(Nothing), objReceiptRec)
            Assert.Equal(New String() {"Prompt", "Local Receipt"}, ItemTexts(objScreen.comDropDown1).Take(2).Select(Function(sz) sz.Trim()))
            Assert.Equal("3001 Ui2 Bar Printer", objScreen.comDropDown1.SelectedItem.ToString())
            Assert.Equal("Gift Receipt", objScreen.FlagsControl1.FlagText(cPrintReceipt.Flags.GiftReceipt))
        End Using
        Dim objPrintReceipt As New cPrintReceipt(objReceiptRec)
        Assert.True(objPrintReceipt(cPrintReceipt.Flags.GiftReceipt))
        Assert.Equal(3001, objPrintReceipt.m_lPrinter)

        Dim objRefundRec As cFunctionsRec = StoreKey(3004, cFunctions.FunctionKey.Refund, 4, cRefund.eRefundMethod.ePrompt)
        Using objScreen As New SetupScreen
            objScreen.Open(New cRefund(Nothing), objRefundRec)
            Assert.Equal("Prompt", objScreen.comDropDown1.SelectedItem.ToString())
            Assert.Equal(4L, objScreen.FlagsControl1.Flag)
        End Using
        Dim objRefund As New cRefund(objRefundRec)
        Assert.Equal(cRefund.eRefundMethod.ePrompt, objRefund.m_eRefundMethod)
        Assert.True(objRefund(cRefund.Flags.PrintExtraReceiptWithSignature))
        Assert.False(objRefund(cRefund.Flags.PromptForReason))
    End Sub

    <Fact>
    Public Sub EveryFunctionKeySetupScreenShowsTheStoredValues()
        Dim szPath As String = TestDatabase.AppPath
        Dim objFunctions As New cFunctions
        Dim objRec As New cFunctionsRec With {.m_lFlag1 = 5, .m_dDoubleVal1 = 2, .m_szStringVal1 = "A1", .m_szStringVal2 = "B2"}
        Dim iScreens As Integer = 0
        Dim objTypes As New ComboBoxEx
        objFunctions.InitFunctionTypesCombo(objTypes)
        For Each objItem As ComboBoxExItem In objTypes.Items
            Dim objDef As cFunctions.cFunctionKeyTypes = CType(objItem.ItemData2, cFunctions.cFunctionKeyTypes)
            If objDef.m_objFlagClass IsNot Nothing Then
                Using objScreen As New SetupScreen
                    objScreen.Open(objDef.m_objFlagClass, objRec)
                    Assert.Equal(5L, objScreen.FlagsControl1.Flag)
                    Assert.Equal("A1", objScreen.txtStringVal1.Text)
                    Assert.Equal(2.0, objScreen.txtDoubleVal1.DoubleValue)
                End Using
                iScreens += 1
            End If
        Next
        Assert.True(iScreens > 100)
    End Sub

    <Fact>
    Public Sub NewKeyTakesItsDefaultsAndAComboChangeShowsOnlyTheFieldsItUses()
        Dim szPath As String = TestDatabase.AppPath
        Using objScreen As New SetupScreen
            objScreen.Open(New cNOSale(Nothing), New cFunctionsRec, True)
            Assert.Equal(cBaseFunctionFlags.DrawerFlags.Drawer1, CType(objScreen.comDropDown1.SelectedItemData, cBaseFunctionFlags.DrawerFlags))
        End Using

        Using objScreen As New SetupScreen
            Dim objStock As New cStockTaking(Nothing)
            objScreen.Open(objStock, New cFunctionsRec With {.m_lDropDownVal1 = cStockTaking.eStockTakingType.eStockCount})
            Assert.True(objScreen.comDropDown2.Visible)
            Assert.Equal("Entry Method:", objScreen.lblCombo2.Text)

            objScreen.comDropDown1.SelectedItemData = cStockTaking.eStockTakingType.eTransfers
            objStock.ComboChanged(objScreen.comDropDown1, 1)
            Assert.False(objScreen.comDropDown2.Visible)
            Assert.True(objScreen.FlagsControl1.Visible)

            objScreen.comDropDown1.SelectedItemData = cStockTaking.eStockTakingType.eDelivery
            objStock.ComboChanged(objScreen.comDropDown1, 1)
            Assert.False(objScreen.FlagsControl1.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub DrawerChoiceCombosGiveTheDrawersAClerkOrMediaOpens()
        Dim objCombo As New ComboBoxEx2
        cBaseFunctionFlags.InitClerkDrawerCombo(objCombo)
        Assert.Equal(New String() {"Media Control", "Drawer 1", "Drawer 2", "Both Drawers"}, ItemTexts(objCombo))
        objCombo.SelectedIndex = 2
        Dim objClerk As New cClerkRec
        objClerk.CashDrawer = CType(objCombo.SelectedItemData, cBaseFunctionFlags.ClerkDrawerFlags)
        Assert.True(objClerk(2))
        Assert.False(objClerk(1))

        cBaseFunctionFlags.InitDrawerCombo(objCombo)
        Assert.Equal(5, objCombo.Items.Count)
        objCombo.SelectedIndex = 3
        Dim objMedia As New cMediaRec
        objMedia.m_eOpensDrawer = CType(objCombo.SelectedItemData, cBaseFunctionFlags.DrawerFlags)
        Assert.True(objMedia.FiresDrawer(1) AndAlso objMedia.FiresDrawer(2))
        objCombo.SelectedIndex = 4
        Assert.Equal(cBaseFunctionFlags.DrawerFlags.ClerkAssignedDrawers, CType(objCombo.SelectedItemData, cBaseFunctionFlags.DrawerFlags))
    End Sub

End Class
