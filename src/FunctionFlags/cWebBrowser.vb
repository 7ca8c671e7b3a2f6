' Holds a URL, an on-screen keyboard type and one flag for a function entry. The setup screen
' names and shows flag 1, sets up a URL box of up to 220 characters, and rebuilds combo 1 with
' three keyboard choices. The base class then loads all of them from the record. The constructor
' copies the first string into m_szURL and casts the first drop-down value to eOSKType.
Option Explicit On 
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cWebBrowser
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            AllowURLEntry = 1
        End Enum

        ''' <summary>
        ''' The members take 0, 1 and 2 in order, matching the numbers given to the three combo
        ''' entries below.
        ''' </summary>
        Public Enum eOSKType
            eNone
            ePosLink
            eWindowsOSK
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

        Public m_szURL As String
        Public m_eOSKType As eOSKType

#End Region

#Region "Methods"
        '------------------------------------------------------------------------------

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            m_objFlagsControl.ClearFlagDescriptions()
            m_objFlagsControl.FlagText(Flags.AllowURLEntry) = "Allow URL Entry"
            Flags1Enabled(True)

            StringValue1Enabled("URL:", InputBox.MaskOptions.Str, 220, 0)

            With m_objCombo1
                ' Cleared so that repeating the setup does not duplicate the three entries.
                .Items.Clear()
                .AddCol(1, 500)
                ' The numbers 0 to 2 line up with eNone, ePosLink and eWindowsOSK, so a stored 2
                ' for "Windows" becomes eWindowsOSK in the constructor.
                m_objCombo1.Items.Add(New ComboBoxExItem("None", 0))
                m_objCombo1.Items.Add(New ComboBoxExItem("PosLink", 1))
                m_objCombo1.Items.Add(New ComboBoxExItem("Windows", 2))
                Combo1Enabled("OSK Type:")
            End With

            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            m_szURL = String.Empty
            If m_objRec Is Nothing = False Then
                m_szURL = m_objRec.m_szStringVal1
                ' With no record, m_eOSKType stays at its zero value, eNone, and CType does not
                ' check the number against the listed members.
                m_eOSKType = CType(m_objRec.m_lDropDownVal1, eOSKType)
            End If
        End Sub

#End Region

    End Class 'cWebBrowser
End Namespace
