' Pairs a report chosen from a combo with an email address text. The setup screen fills combo 1
' through cBatchReportsHead, captions it and the first string box, and then lets the base class
' select the record's first drop-down value and load the address. The constructor copies the same
' two record values into m_lBatchReportNo and m_szEmailToAddress, which default to 0 and empty.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cEMailReport
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            NONE = 1
        End Enum

#End Region   'Enums

#Region "FlagAccessor"
        '------------------------------------------------------------------------------

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(CInt(eFlag))
            End Get
        End Property

#End Region   'FlagAccessor

#Region "Fields"

        Public m_lBatchReportNo As Long
        Public m_szEmailToAddress As String

#End Region

#Region "Methods"
        '------------------------------------------------------------------------------

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            Dim objReports As New cBatchReportsHead

            ' The combo is filled before MyBase.InitSetupScreen so that its items are in place
            ' when the record's drop-down value is applied.
            objReports.InitCombo(m_objCombo1, "Report On Screen")
            Combo1Enabled("Report To Print:")
            StringValue1Enabled("Email To Address:", InputBox.MaskOptions.Str, 0, 0)
            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_lBatchReportNo = 0
            m_szEmailToAddress = String.Empty
            If m_objRec Is Nothing = False Then
                m_lBatchReportNo = m_objRec.m_lDropDownVal1
                m_szEmailToAddress = m_objRec.m_szStringVal1
            End If
        End Sub

#End Region

    End Class
End Namespace
