' Chooses one of four PaySense reports for a key. The setup combo lists them in enum order, and
' the constructor casts the saved drop-down value back to ePaySenseReports.
Imports EposDatabase.FunctionFlags.cBaseFunctionFlags
Imports CustomControl
Namespace FunctionFlags
Public Class cPaySenseReport
  Inherits cBaseFunctionFlags

  Enum Flags
    NONE = 1
  End Enum


  ''' <summary>
  ''' Implicit numbering gives eBanking 0, eEod 1, eXbal 2 and eZbal 3, labelled Banking, Eod,
  ''' X-Report and Z-Report.
  ''' </summary>
  Public Enum ePaySenseReports
    eBanking
    eEod
    eXbal
    eZbal
  End Enum

  Public m_eReportType As ePaySenseReports

  Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
    Get
      Return m_arrFlag1(eFlag)
    End Get
  End Property

  Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
        CType(m_objCombo1, ComboBox).Items.Clear()
        m_objCombo1.AddCol(1, 700)

        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Banking", ePaySenseReports.eBanking))
        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Eod", ePaySenseReports.eEod))
        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("X-Report", ePaySenseReports.eXbal))
        CType(m_objCombo1, ComboBox).Items.Add(New ComboBoxExItem("Z-Report", ePaySenseReports.eZbal))
        Combo1Enabled("Report:")

        MyBase.InitSetupScreen(objrec)

  End Sub

    Sub New(ByVal objrec As cFunctionsRec)
        MyBase.New(objrec)

        If Not m_objRec Is Nothing Then
            ' A stored 3 becomes eZbal. With no record the field stays eBanking (0).
            m_eReportType = CType(m_objRec.m_lDropDownVal1, ePaySenseReports)
        End If

    End Sub
End Class
End Namespace
