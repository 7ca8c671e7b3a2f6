Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO.Compression
Imports CustomControl
Imports System.ServiceProcess
Imports System.Windows.Forms
Imports Newtonsoft.Json


Partial Public Class cInterfaces
    Inherits cRecordset

    Partial Public Class cRetailForceInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' eNone is 1, not 0, so no member of this enum has the value 0.
        ''' </summary>
        Public Enum eNumFlags
            eNone = 1
        End Enum

        Public Enum eIdentificationType
            VatNumber = 0
            TaxNumber = 1
            GlnNumber = 2
            BusinessIdentificationNumber = 3
            StatisticalClassification = 4
            CommercialRegisterNumber = 5
            CommercialRegisterNumberOffice = 6
            TradeRegisterNumber = 7
        End Enum

        ''' <summary>
        ''' Field 5 holds the number of an eIdentificationType member. AddFieldDef(5, ...) in the
        ''' constructor must keep the same index.
        ''' </summary>
        Public Property IdentificationType() As eIdentificationType
            Get
                ' With no record loaded this reads as VatNumber, which matches the combo default
                ' "0" given to field 5.
                Dim ret As eIdentificationType = CType(eIdentificationType.VatNumber, eIdentificationType)

                If m_objRec IsNot Nothing Then ret = m_objRec.IntField(5)

                Return ret
            End Get
            Set(ByVal value As eIdentificationType)
                If m_objRec IsNot Nothing Then m_objRec.IntField(5) = CInt(value)
            End Set
        End Property

        ''' <summary>
        ''' Field 6 is the free text for the chosen identification type. It must stay in step with
        ''' AddFieldDef(6, ...).
        ''' </summary>
        Public Property IdentificationText() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(6)
                End If
                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' The caption goes in column 1 and the enum value in ItemData. The combo reads ItemData
        ''' back as the number stored in field 5.
        ''' </summary>
        Private Sub AddComboItem(ByRef arrArray As ArrayList, ByVal szText As String, ByVal objItemData As Object)
            Dim objItem As New ComboBoxExItem
            objItem.Item(1) = szText
            objItem.ItemData = objItemData

            arrArray.Add(objItem)
        End Sub

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' The order of these items is the order shown in the Identification Type combo. The
            ' stored value comes from ItemData, not from the position.
            Dim arrArray As New ArrayList

            AddComboItem(arrArray, "Vat Number", eIdentificationType.VatNumber)
            AddComboItem(arrArray, "Tax Number", eIdentificationType.TaxNumber)
            AddComboItem(arrArray, "Gln Number", eIdentificationType.GlnNumber)
            AddComboItem(arrArray, "Business Identification Number", eIdentificationType.BusinessIdentificationNumber)
            AddComboItem(arrArray, "Statistical Classification", eIdentificationType.StatisticalClassification)
            AddComboItem(arrArray, "Commercial Register Number", eIdentificationType.CommercialRegisterNumber)
            AddComboItem(arrArray, "Commercial Register Number Office", eIdentificationType.CommercialRegisterNumberOffice)
            AddComboItem(arrArray, "Trade Register Number", eIdentificationType.TradeRegisterNumber)

            ' The field numbers 1 to 6 must match the StringField and IntField indexes used by the
            ' properties. Api Key and Api Secret pass True where URL and Timeout pass False.
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eText, "Api Key", 500, 200, True, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eText, "Api Secret", 500, 200, True, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(5, eNumFieldType.eLong, "Identification Type", 300, 230, False, eNumControlType.eComboBox, arrArray, CInt(eIdentificationType.VatNumber).ToString)
            AddFieldDef(6, eNumFieldType.eText, "Identification Text", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            WantTestButton = True
        End Sub

    End Class

    Public Class cDrinkExchangeInterface
        Inherits cBaseInterfaceRec

#Region "Inits"
        Public Enum eNumFlags
            eEnable = 1
        End Enum

        Public Overrides Sub InitSetupScreen(ByVal objForm As Form)
            MyBase.InitSetupScreen(objForm)

        End Sub
#End Region

#Region "Properties"
        ''' <summary>
        ''' This is true only when the eEnable bit is set in Flags1 (field 5, the flags control).
        ''' </summary>
        Public ReadOnly Property Enabled() As Boolean
            Get
                Return BitSelected(Me.Flags1, eNumFlags.eEnable)
            End Get
        End Property

        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(1)

                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = value
            End Set
        End Property

        Public Property Token() As String
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.StringField(2)

                Return String.Empty
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Values below 10, including 0 and no record, read back as 10. The stored value is not
        ''' changed. For example, a stored 3 is returned as 10.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim lRetVal As Integer

                lRetVal = 0
                If m_objRec IsNot Nothing Then lRetVal = m_objRec.IntField(3)
                If lRetVal < 10 Then lRetVal = 10

                Return lRetVal
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.IntField(3) = value
            End Set
        End Property

        Public Property DefaultPriceLevel() As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(4)

                Return String.Empty
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 5 is the flags field shown by the Enabled flags control. Each entry in arrEnabled
        ''' maps to one bit.
        ''' </summary>
        Public Property Flags1() As Long
            Get
                If m_objRec IsNot Nothing Then Return m_objRec.LongField(5)

                Return 0
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(5) = value
            End Set
        End Property
#End Region

#Region "Function"
        ''' <summary>
        ''' All three must hold: the enable bit is set, URL is not empty and Token is not empty. A
        ''' disabled interface is never valid, even when it is fully configured.
        ''' </summary>
        Public ReadOnly Property InterfaceValid() As Boolean
            Get
                If (Enabled) Then

                    If URL.Length > 0 AndAlso Token.Length > 0 Then
                        Return True
                    End If
                    Return False
                End If
                Return False
            End Get
        End Property
#End Region

        Public Sub New(ByVal objrec As cInterface)
            MyBase.New(objrec)

            ' Only one flag caption is given, so only the eEnable bit can be set from the screen.
            Dim arrEnabled As ArrayList = New ArrayList From {
                 "Enabled"
            }

            ' "NONE" always comes first with ItemData 0. Price levels from the cache follow it in
            ' SortedCache order.
            Dim arrPriceLevels As New ArrayList
            Dim objItem As New ComboBoxExItem

            objItem.Item(1) = "NONE"
            objItem.ItemData = 0
            arrPriceLevels.Add(objItem)

            Dim rstPriceLevels As New cPricelevels
            Dim Itm As cPriceLevelsRec
            Dim colCache As SortedList = rstPriceLevels.SortedCache
            ' If there is no price-level cache, the combo offers only "NONE".
            If colCache IsNot Nothing Then
                For Each Entry As DictionaryEntry In colCache
                    Itm = CType(Entry.Value, cPriceLevelsRec)
                    objItem = New ComboBoxExItem
                    objItem.Item(1) = Itm.Description
                    objItem.ItemData = Itm.m_PriceLevelNo
                    arrPriceLevels.Add(objItem)
                Next
            End If

            ' The field numbers 1 to 5 must match the indexes used by URL, Token, TimeOut,
            ' DefaultPriceLevel and Flags1. Field 4 defaults to "1", not to the "NONE" entry.
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(2, eNumFieldType.eText, "Token", 520, 250, True, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(3, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox, Nothing, String.Empty)
            AddFieldDef(4, eNumFieldType.eLong, "Price Level", 300, 230, False, eNumControlType.eComboBox, arrPriceLevels, CInt(1).ToString)
            AddFieldDef(5, eNumFieldType.eLong, "Enabled", 400, 10, False, eNumControlType.eFlagsControl, arrEnabled, String.Empty)
            WantTestButton = True
        End Sub

    End Class


End Class
