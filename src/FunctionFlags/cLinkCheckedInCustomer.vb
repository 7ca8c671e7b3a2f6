' Holds a mode chosen from a fixed list of media types, stored as the record's first drop-down
' value. The setup screen captions combo 1 and rebuilds it with three entries whose item data are
' cMediaRec.eNumMediaTypes members. The base class then applies the record's value to the combo.
' The constructor casts the same stored number back to the enum into m_eMode.
Option Explicit On
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cLinkCheckedInCustomer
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

        Public m_eMode As cMediaRec.eNumMediaTypes

#End Region

#Region "Methods"
        '------------------------------------------------------------------------------
        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            Dim objItem As ComboBoxExItem
            Combo1Enabled("Mode:")

            With m_objCombo1
                ' Cleared so that running the setup again does not add the three entries twice.
                .Items.Clear()
                .AddCol(1, 400)

                objItem = New ComboBoxExItem
                objItem.Col(1) = "Pepper Checkin Payment"
                ' The item data is the enum member itself, so the number kept for this entry is
                ' what the constructor's CType turns back into the mode.
                objItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERCHECKINPAYMENT
                m_objCombo1.Items.Add(objItem)

                objItem = New ComboBoxExItem
                objItem.Col(1) = "Pepper Code Payment"
                objItem.ItemData = cMediaRec.eNumMediaTypes.PEPPERQRPAYMENT
                m_objCombo1.Items.Add(objItem)

				objItem = New ComboBoxExItem
				objItem.Col(1) = "PlayTech Neon"
				objItem.ItemData = cMediaRec.eNumMediaTypes.PLAYTECHNEON
				m_objCombo1.Items.Add(objItem)
			End With

            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region   'Methods

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec Is Nothing = False Then
                ' CType does not check that the number is one of the listed members. With no
                ' record, m_eMode keeps the enum's zero value.
                m_eMode = CType(m_objRec.m_lDropDownVal1, cMediaRec.eNumMediaTypes)
            End If
        End Sub

#End Region

    End Class
End Namespace
