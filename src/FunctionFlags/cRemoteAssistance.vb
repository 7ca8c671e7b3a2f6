' Holds one email address text taken from the record's first string value. The setup screen
' captions and shows the first string box, and then the base class fills it from the record. The
' constructor copies the same string into m_szEmailToAddress, which stays empty when no record is
' passed.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cRemoteAssistance
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            NONE = 1
        End Enum

#End Region   'Enums

#Region "FlagAccessor"
        '---------------------------------------------------------------------------------

        Default Public ReadOnly Property GetFlag(ByVal eFlag As Flags) As Boolean
            Get
                Return m_arrFlag1(CInt(eFlag))
            End Get
        End Property

#End Region   'FlagAccessor

#Region "Fields"
        '---------------------------------------------------------------------------------

        Public m_szEmailToAddress As String

#End Region   'Fields

#Region "Methods"
        '---------------------------------------------------------------------------------

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            ' A length of 0 falls back to 100 characters, and a width of 0 leaves the box at its
            ' form width.
            StringValue1Enabled("Email To Address:", InputBox.MaskOptions.Str, 0, 0)
            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '----------------------------------------------------------------------------------

        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_szEmailToAddress = String.Empty
            If m_objRec Is Nothing = False Then
                m_szEmailToAddress = m_objRec.m_szStringVal1
            End If
        End Sub

#End Region

    End Class
End Namespace
