' Holds the settings of a function entry with one title text and one flag. The setup screen
' captions the first string box "Title:", names flag 1 in the flags control and shows it, and then
' calls the base class to load the record's values. The constructor copies the record's first
' string into m_szTitle, which stays empty when no record is passed.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cCustomerValidation
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            LogoffAfterSelection = 1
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

        Public m_szTitle As String

#End Region

#Region "Methods"
        '-------------------------------------------------------------------------------
        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            StringValue1Enabled("Title:", InputBox.MaskOptions.Str, 0, 0)
            ' Clearing first removes captions left on the shared flags control by another
            ' function's setup.
            m_objFlagsControl.ClearFlagDescriptions()
            ' The same enum value 1 positions this caption and indexes m_arrFlag1 in GetFlag.
            m_objFlagsControl.FlagText(Flags.LogoffAfterSelection) = "Logoff After Selection"
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_szTitle = String.Empty
            If m_objRec Is Nothing = False Then
                m_szTitle = m_objRec.m_szStringVal1
            End If
        End Sub

#End Region

    End Class
End Namespace
