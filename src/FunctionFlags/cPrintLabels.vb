' Holds label printing settings: a printer and a price level chosen from two combos, a header text
' of at most 30 characters, and seven layout flags. The setup screen fills both combos through
' cPrinters and cPricelevels, captions them, sets up the header box and the flag captions, and
' then the base class loads everything from the record. The constructor copies the two drop-down
' values and the first string into fields, which stay 0 and Nothing when no record is passed.
Option Explicit On 
Option Strict On

Imports CustomControl
Imports System.Windows.Forms

Namespace FunctionFlags
    Public Class cPrintLabels
        Inherits cBaseFunctionFlags

#Region "Enums"

        Public Enum Flags
            HeaderDoubleHeight = 1
            ShowLabelPrintTime = 2
            ShowPrice = 3
            ShowDescription = 4
            HeaderDoubleWidth = 5
            DescriptionAndPriceDoubleHeight = 6
            DescriptionAndPriceDoubleWidth = 7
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

        Public m_lPrinterNo As Integer
        Public m_lPriceLevel As Integer
        Public m_szLabelHeaderText As String

#End Region

#Region "Methods"
        '------------------------------------------------------------------------------

        Public Overrides Sub InitSetupScreen(ByVal objrec As cFunctionsRec)
            Dim objPrinters As New cPrinters
            Dim objPriceLevels As New EposDatabase.cPricelevels

            ' Both combos are filled before the base call so the stored printer and price level
            ' numbers have items to match.
            objPrinters.InitCombo(m_objCombo1, String.Empty)
            objPriceLevels.InitCombo(m_objCombo2, String.Empty)
            Combo1Enabled("Printer:")
            Combo2Enabled("Price Level:")

            ' A limit of 30 caps the header text; a value below 1 would fall back to 100.
            StringValue1Enabled("Label Header:", InputBox.MaskOptions.Str, 30, 0)

            With m_objFlagsControl
                .ClearFlagDescriptions()
                ' Each enum value, 1 to 7, places the caption on the flag that GetFlag reads from
                ' the same m_arrFlag1 index.
                .FlagText(Flags.HeaderDoubleHeight) = "Header Double Height"
                .FlagText(Flags.ShowLabelPrintTime) = "Show Label Print Time"
                .FlagText(Flags.ShowPrice) = "Show Price"
                .FlagText(Flags.ShowDescription) = "Show Description"
                .FlagText(Flags.HeaderDoubleWidth) = "Header Double Width"
                ' The ampersand is doubled because a caption that treats & as an access-key marker
                ' shows a single literal & for "&&".
                .FlagText(Flags.DescriptionAndPriceDoubleHeight) = "Description &&Price Double Height"
                .FlagText(Flags.DescriptionAndPriceDoubleWidth) = "Description &&Price Double Width"
            End With
            Flags1Enabled(True)

            MyBase.InitSetupScreen(objrec)
        End Sub

#End Region

#Region "Constructors"
        '-------------------------------------------------------------------------------
        Public Sub New(ByVal objrec As cFunctionsRec)
            MyBase.New(objrec)

            If m_objRec Is Nothing = False Then
                ' CInt narrows the stored drop-down numbers, and a value outside the Integer range
                ' throws an OverflowException.
                m_lPrinterNo = CInt(m_objRec.m_lDropDownVal1)
                m_lPriceLevel = CInt(m_objRec.m_lDropDownVal2)
                m_szLabelHeaderText = m_objRec.m_szStringVal1
            End If
        End Sub

#End Region

    End Class 'cPrintLabels
End Namespace
