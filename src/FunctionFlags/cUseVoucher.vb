' Holds one voucher code text taken from the record's first string value. The setup screen shows
' the first string box limited to 40 characters, and then the base class fills it from the record.
' The constructor copies the same string into m_szVoucherCode, which stays empty when no record is
' passed.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cUseVoucher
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

        Public m_szVoucherCode As String

#End Region

#Region "Methods"
        '------------------------------------------------------------------------------

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' A limit of 40 caps the code length, whereas 0 would give the base default of 100.
            StringValue1Enabled("VoucherCode:", InputBox.MaskOptions.Str, 40, 0)
            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_szVoucherCode = String.Empty
            If m_objRec Is Nothing = False Then
                m_szVoucherCode = m_objRec.m_szStringVal1
            End If
        End Sub

#End Region

    End Class
End Namespace
