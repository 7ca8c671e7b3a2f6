' Holds a warning percentage kept in the record's first double value. The setup screen shows the
' first number box with zero decimal places before the base class loads it from the record. The
' constructor converts the same double to a whole number in m_lPercentWarning, which is 0 when no
' record is passed.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cTrackSpendLimit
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

        Public m_lPercentWarning As Long

#End Region

#Region "Methods"
        '------------------------------------------------------------------------------
        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            DoubleValue1Enabled(0, "Warn at Percent :")
            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_lPercentWarning = 0
            If m_objRec Is Nothing = False Then
                ' CLng rounds halves to even, so a stored 79.5 becomes 80 and 78.5 becomes 78.
                m_lPercentWarning = CLng(m_objRec.m_dDoubleVal1)
            End If
        End Sub

#End Region

    End Class
End Namespace
