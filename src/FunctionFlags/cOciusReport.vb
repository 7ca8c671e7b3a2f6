' Holds the settings for an EFT report function key. The user picks a report in combo 1, whose
' ItemData is an eOciusReports code, and the constructor reads the saved DropDownVal1 back into
' m_eReportType. No flags are labelled or enabled, so GetFlag has nothing configured to read.
Namespace FunctionFlags
Public Class cOciusReport
    Inherits cBaseFunctionFlags

    Enum Flags
        ''' <summary>
        ''' This is the sole member. GetFlag accepts it, but InitSetupScreen gives it no text.
        ''' </summary>
        NONE = 1
    End Enum


    ''' <summary>
    ''' The report codes have gaps between groups. InitSetupScreen offers the 1 to 11, 100 to 103
    ''' and 201 to 204 codes, while eNONE and the 3000, 4000 and 5000 series never appear in the
    ''' combo.
    ''' </summary>
    Enum eOciusReports
        eNONE = 0
        eZReport = 1
        eXReport = 2
        eTransReport = 3
        eQReport = 5
        eLastPrintedReport = 10
        eStoredOffLineTransactions = 11
        eProductList = 100
        eReprintsCustomerReceipt = 101
        eReprintsMerchantReceipt = 102
        ePrintsSystemInformationReport = 103

        eLiveStore = 201
        eSessionReport = 202
        eSummarySettlementReport = 203
        eDetailedSettlementReport = 204


        eTMSCall = 3000
        eCloseBatch = 3001
        eReconciliation = 4001
        eConnectionTest = 4002
        eTransactionAnalysis = 4003
        eTransactionDCCAnalysis = 4004

        eLocalTotalReport = 5001
        eLocalDetailReport = 5002
        eLocalFailedReport = 5003
    End Enum

    Public m_eReportType As eOciusReports


    Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
        Get
            Return m_arrFlag1(eFlag)
        End Get
    End Property

    Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)


        m_objCombo1.Items.Clear()
        ' This combo has a single column of width 700, wider than the 500 used by the other combos
        ' in this namespace.
        m_objCombo1.AddCol(1, 700)
        ' Each item gets its caption and report code in one constructor call, and the items are
        ' added in ascending code order.
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Z-Report", eOciusReports.eZReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("X-Report", eOciusReports.eXReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Transaction Report", eOciusReports.eTransReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Q-Report", eOciusReports.eQReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Last Printed Report (Re-print)", eOciusReports.eLastPrintedReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Stored Offline Txn", eOciusReports.eStoredOffLineTransactions))

        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Product List", eOciusReports.eProductList))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Reprint Customer Receipt", eOciusReports.eReprintsCustomerReceipt))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Reprint Merchant Receipt", eOciusReports.eReprintsMerchantReceipt))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("System Information Report", eOciusReports.ePrintsSystemInformationReport))

        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Live Store", eOciusReports.eLiveStore))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Session Report", eOciusReports.eSessionReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Summary Settlement Report", eOciusReports.eSummarySettlementReport))
        m_objCombo1.Items.Add(New CustomControl.ComboBoxExItem("Detailed Settlement Report", eOciusReports.eDetailedSettlementReport))

        Combo1Enabled("EFT Report:")

        MyBase.InitSetupScreen(objrec)
    End Sub

    Public Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        ' With no record the field stays 0, which is eNONE.
        If m_objRec Is Nothing = False Then
            m_eReportType = m_objRec.m_lDropDownVal1
        End If
    End Sub


End Class
End Namespace
