' Configures the stock-balance check. Setup offers a sales-group combo headed by "<Prompt For
' Group>" and a Search By Plu Number flag. Construction copies the saved first drop-down value
' into m_iSalesGroup. These steps match those of the add-barcode and PLU-search functions.
Imports EposDatabase.cFunctionsRec

Namespace FunctionFlags

    Public Class cCheckStockBalance
        Inherits cBaseFunctionFlags

        Public m_iSalesGroup As Integer

        Public Enum Flags
            SearchByPluNumber = 1
        End Enum


        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(eFlag)
            End Get
        End Property

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            Dim objSales As New cSalesGroups
            objSales.InitCombo(m_objCombo1, "<Prompt For Group>")
            Combo1Enabled("Sales Group:")

            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.SearchByPluNumber) = "Search By Plu Number"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)

        End Sub

        Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            ' The test is on m_objRec, not on the objrec argument. Without a record, m_iSalesGroup
            ' stays 0.
            If Me.m_objRec Is Nothing = False Then
                Me.m_iSalesGroup = Me.m_objRec.m_lDropDownVal1
            End If
        End Sub
    End Class
End Namespace
