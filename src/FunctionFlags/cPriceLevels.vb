' Configures the price-level function with two combos: how long a change lasts, and which price
' level to apply. The constructor copies the two stored drop-down values into m_lChangeMethod and
' m_lPriceLevel.
Namespace FunctionFlags

    Public Class cPriceLevels
        Inherits cBaseFunctionFlags

        'Price Level Flags
        Public Enum Flags
            Flag1 = 1
        End Enum

        ''' <summary>
        ''' 0 is single item only, 1 transaction only and 2 until next change, matching the Method
        ''' combo's item data.
        ''' </summary>
        Public m_lChangeMethod As Integer
        Public m_lPriceLevel As Integer

        Public Overrides Sub InitSetupScreen(ByVal objrec As EposDatabase.cFunctionsRec)

            m_objCombo1.Items.Clear()
            m_objCombo1.AddCol(1, 500)
            Dim objItem As CustomControl.ComboBoxExItem

            objItem = New CustomControl.ComboBoxExItem("Single Item Only", 0)
            m_objCombo1.Items.Add(objItem)

            objItem = New CustomControl.ComboBoxExItem("Transaction Only", 1)
            m_objCombo1.Items.Add(objItem)

            objItem = New CustomControl.ComboBoxExItem("Until Next Change", 2)
            m_objCombo1.Items.Add(objItem)

            ' The second combo is filled from the price levels, with "Prompt For Level" leading.
            Dim objPriceLevels As New EposDatabase.cPricelevels
            objPriceLevels.InitCombo(m_objCombo2, "Prompt For Level")

            ' Both combos are labelled only after their items are added, and the base setup
            ' follows.
            Combo1Enabled("Method:")
            Combo2Enabled("Price Level:")

            MyBase.InitSetupScreen(objrec)

        End Sub

        Public Sub New(ByVal objrec As EposDatabase.cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec IsNot Nothing Then
                m_lChangeMethod = m_objRec.m_lDropDownVal1
                m_lPriceLevel = m_objRec.m_lDropDownVal2
            End If

        End Sub

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property


    End Class

End Namespace
