' Pairs a report chosen from a combo with a number of copies. The setup screen fills combo 1
' through cBatchReportsHead, captions it, and shows a zero-decimal number box before the base
' class loads both from the record. The constructor copies the record's first drop-down value and
' first double into m_lBatchReportNo and m_iNoOfCopies, which default to 0.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cPrintReport
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            NONE = 1
        End Enum

#End Region   'Enums

#Region "FlagAccessor"
        '----------------------------------------------------------------------------------
        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(CInt(eFlag))
            End Get
        End Property

#End Region   'FlagAccessor

#Region "Fields"
        '---------------------------------------------------------------------------------

        Public m_lBatchReportNo As Long
        Public m_iNoOfCopies As Integer

#End Region 'Fields

#Region "Methods"
        '---------------------------------------------------------------------------------

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            Dim objReports As New cBatchReportsHead

            ' The combo is filled before the base call so the stored report number has items to
            ' match.
            objReports.InitCombo(m_objCombo1, "Report On Screen")
            Combo1Enabled("Report To Print:")
            DoubleValue1Enabled(0, "No. Of Copies:")
            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '----------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_lBatchReportNo = 0
            m_iNoOfCopies = 0
            If m_objRec Is Nothing = False Then
                m_lBatchReportNo = m_objRec.m_lDropDownVal1
                ' CInt rounds halves to even, so a stored 1.5 gives 2 copies and 2.5 also gives 2.
                m_iNoOfCopies = CInt(m_objRec.m_dDoubleVal1)
            End If
        End Sub

#End Region

    End Class
End Namespace
