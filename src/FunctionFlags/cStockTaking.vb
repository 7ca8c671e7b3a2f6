' Configures stock taking: combo 1 picks the module, combo 2 the entry method, and one flag
' auto-completes transfers. ComboChanged shows combo 2 only for Stock Count and enables the flag
' only for Transfers. The constructor casts the two stored drop-down values into m_eModule and
' m_eEntryMethod. Enum values are stored as numbers, so their order must stay fixed.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags
    Public Class cStockTaking
        Inherits cBaseFunctionFlags

        Public m_eModule As eStockTakingType
        Public m_eEntryMethod As eEntryMethod
        ''' <summary>
        ''' Members are numbered implicitly from 0: eBoth is 0, eRSU is 1 and eSKU is 2.
        ''' </summary>
        Public Enum eEntryMethod
            eBoth
            eRSU
            eSKU
        End Enum

        ''' <summary>
        ''' Numbered implicitly from 0 to 3. eNone (0) has no row in combo 1, but it is what
        ''' m_eModule holds without a record.
        ''' </summary>
        Public Enum eStockTakingType
            eNone
            eStockCount
            eDelivery
            eTransfers
        End Enum

        Public Enum Flags
            eAutoCompleteTransfers = 1
        End Enum


        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Only combo 1 is handled, and other indices pass through with no change. With nothing
        ''' selected, the controls are left as they are. For example, choosing "Transfers" (item
        ''' data 3) hides combo 2 and enables the flag.
        ''' </summary>
        Public Overrides Sub ComboChanged(ByVal objCombo As System.Windows.Forms.ComboBox, iCombo As Integer)
            Select Case iCombo
                Case 1  'Module
                    Dim objItem As CustomControl.ComboBoxExItem = objCombo.SelectedItem()
                    If objItem Is Nothing = False Then
                        Select Case CType(objItem.LongItemData, eStockTakingType)
                            Case eStockTakingType.eDelivery
                                Combo2Visible(False)
                                Flags1Enabled(False)
                            Case eStockTakingType.eStockCount
                                Combo2Visible(True)
                                Flags1Enabled(False)
                            Case eStockTakingType.eTransfers
                                Combo2Visible(False)
                                Flags1Enabled(True)
                            ' Reached by eNone or by any number without a member.
                            Case Else
                                Combo2Visible(False)
                                Flags1Enabled(False)
                        End Select
                    End If
            End Select
        End Sub

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)

            '*** Combo 1 MODULE ***
            m_objCombo1.Items.Clear()
            ' Setup enables both combo 2 and the flag. It is ComboChanged, when it runs for combo
            ' 1, that hides or disables them.
            m_objCombo1.AddCol(1, 700)
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Stock Count", eStockTakingType.eStockCount))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Delivery", eStockTakingType.eDelivery))
            m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Transfers", eStockTakingType.eTransfers))
            Dim strLabel As String = "Module:"
            Combo1Enabled(strLabel)

            '*** Combo 2 Entry Method ***
            m_objCombo2.Items.Clear()
            m_objCombo2.AddCol(1, 700)
            m_objCombo2.Items.Add(New CustomControl.ComboBoxExItem("Both", eEntryMethod.eBoth))
            m_objCombo2.Items.Add(New CustomControl.ComboBoxExItem("RSU", eEntryMethod.eRSU))
            m_objCombo2.Items.Add(New CustomControl.ComboBoxExItem("SKU", eEntryMethod.eSKU))
            strLabel = "Entry Method:"
            Combo2Enabled(strLabel)

            '*** FLAG 1***
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.eAutoCompleteTransfers) = "Auto Complete Transfers"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec Is Nothing = False Then
                ' These are explicit casts, so stored values 1 and 2 give eStockCount and eSKU.
                m_eModule = CType(m_objRec.m_lDropDownVal1, eStockTakingType)
                m_eEntryMethod = CType(m_objRec.m_lDropDownVal2, eEntryMethod)
            End If
        End Sub




    End Class
End Namespace
