' Holds a filter text, a whole-number dates value and one flag. The setup screen shows the first
' string box, a zero-decimal first number box and flag 1, and then the base class loads them from
' the record. The constructor copies the record's first double into m_lDatesRange and its first
' string into m_szFilterRef, with 0 and empty when no record is passed.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cPreBookedTransaction
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            ShowKeyPad = 1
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

        Public m_lDatesRange As Long
        Private m_szFilterRef As String

#End Region

#Region "Properties"
        '-------------------------------------------------------------------------------
        Public ReadOnly Property FilterRef() As String
            Get
                ' The record's string can be Nothing, so this returns an empty string in its
                ' place.
                If m_szFilterRef Is Nothing Then
                    Return String.Empty
                End If
                Return m_szFilterRef
            End Get
        End Property

#End Region

#Region "Methods"
        '-------------------------------------------------------------------------------
        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            StringValue1Enabled("Filter Ref:", InputBox.MaskOptions.Str, 0, 0)
            ' Zero decimal places matches the whole-number conversion in the constructor.
            DoubleValue1Enabled(0, "Show Dates <> :")
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.ShowKeyPad) = "Show KeyPad"
            Flags1Enabled(True)
            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_lDatesRange = 0
            m_szFilterRef = String.Empty
            If m_objRec Is Nothing = False Then
                ' CLng rounds to the nearest whole number, with halves going to even, so 2.5 gives
                ' 2 and 3.5 gives 4.
                m_lDatesRange = CLng(m_objRec.m_dDoubleVal1)
                m_szFilterRef = m_objRec.m_szStringVal1
            End If
        End Sub

#End Region

    End Class
End Namespace
