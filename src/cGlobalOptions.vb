' Maps the "Options" table for its cRecordset base and keeps one shared, lazily loaded cOptionsRec
' holding the current option values. The constructor builds the shared field list, index list and
' program entry only once, so every later instance reuses them. GetOption, Cache and UpdateCache
' fill or refresh the shared record, and SaveOptions writes it back only if it exists. AddNew
' stamps RowNo 1 on new rows, and CleanUpRecords deletes every row except the lowest-ID row with
' RowNo 1. Shared Init helpers fill combo boxes with label and enum pairs, and the nested
' cPresetTheme reads and writes theme files as one key and value pair per line.
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.ComponentModel
Imports System.IO

Public Class cGlobalOptions

    Inherits cRecordset

    ''' <summary>
    ''' Returns the shared field collection built by the first constructor call, so all instances
    ''' describe the same columns; it is Nothing until some instance has been constructed.
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get

    End Property
    ''' <summary>
    ''' Shared across every instance and filled once by the constructor's guarded block; no shown
    ''' code rebuilds or clears it.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Shared program entry list, filled once in the constructor with a single eGlobalFlags entry.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection

    ''' <summary>
    ''' The one shared option record. It is Nothing when nothing has been loaded yet or when the
    ''' last Cache call failed to load it; OptionsInitalized, GetOption, SaveOptions and Cache all
    ''' test it.
    ''' </summary>
    Private Shared m_objOption As EposDatabase.cOptionsRec = Nothing

    ''' <summary>
    ''' Returns the shared index list built once in the constructor, which holds one index on RowNo.
    ''' </summary>
    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property
    Private Shared m_CollIndexes As cCollection
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property
    ''' <summary>
    ''' Only reports whether the shared record exists and never loads it, unlike GetOption, so
    ''' callers can check state without causing database access.
    ''' </summary>
    Public Shared ReadOnly Property OptionsInitalized() As Boolean
        Get
            If m_objOption Is Nothing Then
                Return False
            End If
            Return True

        End Get
    End Property
    ''' <summary>
    ''' Lazily creates and loads the shared record on first access. The result of Load is not
    ''' checked here, so the new record is kept and returned whatever Load reports. Cache is the
    ''' path that discards a record whose load fails.
    ''' </summary>
    Public Shared ReadOnly Property GetOption() As cOptionsRec

        Get
            If m_objOption Is Nothing Then
                m_objOption = New cOptionsRec

                m_objOption.Load()
            End If

            Return m_objOption
        End Get
    End Property
    ''' <summary>
    ''' Returns False without touching the database when no record has been loaded; otherwise it
    ''' passes through the result of the record's own Save.
    ''' </summary>
    Public Shared Function SaveOptions() As Boolean
        If m_objOption Is Nothing Then
            Return False
        End If
        Return m_objOption.Save()

    End Function
    ''' <summary>
    ''' Only reacts when the field reported as new is BusDayStartHour, and ignores every other name.
    ''' A separate instance runs Find with an empty filter string. If that succeeds, it edits the
    ''' found row and stores 5 in the new field. Close runs whether or not Find succeeded.
    ''' </summary>
    Public Overrides Sub OnNewFieldCreated(ByVal szFieldName As String)
        If szFieldName = "BusDayStartHour" Then
            Dim ob As New cGlobalOptions
            If ob.Find("", False) Then
                ob.Edit()
                ob.Fields(szFieldName) = 5
                ob.Update()
            End If
            ob.Close()
        End If
    End Sub
    ''' <summary>
    ''' Sets the table name on every instance. Each schema collection is built only while its shared
    ''' field is still Nothing, so the AddProg, AddField and AddIndex calls run just once per
    ''' process.
    ''' </summary>
    Public Sub New()
        MyBase.new()

        Me.TableName = "Options"


        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection

            ' Registers a single program entry under eGlobalFlags that names the form
            ' "frmGlobalFlags"; the meaning of the numeric and Boolean arguments is defined by
            ' AddProg.
            AddProg(cProgramItems.enumProgramOptions.eGlobalFlags, "Global Flags", "frmGlobalFlags", 0, False, False, False, True, False, True, True, False)

        End If
        ' Across this list, the third argument is 0 for every field except
        ' LoyaltyRedeemTollarance, which passes 2. The fifth argument is True only for RowNo. The
        ' last argument repeats the field name except for ID and the final two fields, which pass
        ' an empty string.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            ' The key column, declared with KeyField and an empty final argument, is the ID that
            ' CleanUpRecords orders by and deletes on.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            ' RowNo is the only indexed field and is set to 1 by AddNew; CleanUpRecords treats any
            ' row whose RowNo is not 1 as surplus.
            Me.AddField("RowNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "RowNo")
            Me.AddField("CompanyCode", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "CompanyCode")

            ' Sixteen numbered KP fields, 01 through 16, all numeric with the same size argument
            ' of 6.
            Me.AddField("KP01MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP01MapsTo")
            Me.AddField("KP02MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP02MapsTo")
            Me.AddField("KP03MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP03MapsTo")
            Me.AddField("KP04MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP04MapsTo")
            Me.AddField("KP05MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP05MapsTo")
            Me.AddField("KP06MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP06MapsTo")
            Me.AddField("KP07MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP07MapsTo")
            Me.AddField("KP08MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP08MapsTo")
            Me.AddField("KP09MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP09MapsTo")
            Me.AddField("KP10MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP10MapsTo")
            Me.AddField("KP11MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP11MapsTo")
            Me.AddField("KP12MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP12MapsTo")
            Me.AddField("KP13MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP13MapsTo")
            Me.AddField("KP14MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP14MapsTo")
            Me.AddField("KP15MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP15MapsTo")
            Me.AddField("KP16MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KP16MapsTo")
            Me.AddField("DefaultKeybLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultKeybLevel")
            Me.AddField("DefaultPriceLevel", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultPriceLevel")
            ' Five receipt header text fields share a size of 45 and are followed by one numeric
            ' flag field of size 10; the advert and footer groups below repeat this five-plus-flag
            ' pattern.
            Me.AddField("ReceiptHeader1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader1")
            Me.AddField("ReceiptHeader2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader2")
            Me.AddField("ReceiptHeader3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader3")
            Me.AddField("ReceiptHeader4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader4")
            Me.AddField("ReceiptHeader5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReceiptHeader5")
            Me.AddField("ReceiptHeaderFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ReceiptHeaderFlag")
            Me.AddField("AdvertHeader1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "AdvertHeader1")
            Me.AddField("AdvertHeader2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "AdvertHeader2")
            Me.AddField("AdvertHeader3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "AdvertHeader3")
            Me.AddField("AdvertHeader4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "AdvertHeader4")
            Me.AddField("AdvertHeader5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "AdvertHeader5")
            Me.AddField("AdvertHeaderFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "AdvertHeaderFlag")
            Me.AddField("Footer1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "Footer1")
            Me.AddField("Footer2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "Footer2")
            Me.AddField("Footer3", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "Footer3")
            Me.AddField("Footer4", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "Footer4")
            Me.AddField("Footer5", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "Footer5")
            Me.AddField("FooterFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "FooterFlag")
            Me.AddField("VatNumber", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "VatNumber")
            Me.AddField("VatNumberFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "VatNumberFlag")
            Me.AddField("CashDrawFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CashDrawFlag")
            Me.AddField("DrawAlarmTime", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DrawAlarmTime")
            Me.AddField("LocationCode", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "LocationCode")
            Me.AddField("ButtonColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonColour")
            Me.AddField("ButtonTextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonTextColour")
            Me.AddField("DefaultTheme", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "DefaultTheme")
            Me.AddField("DefaultFontName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "DefaultFontName")
            Me.AddField("DefaultFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultFontSize")
            Me.AddField("DefaultFontStyle", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultFontStyle")
            Me.AddField("BackGround1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "BackGround1")
            Me.AddField("BackGround2", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "BackGround2")
            ' BaseCurrency and BaseCurrencySymbol are the only fields declared with a size of 5.
            Me.AddField("BaseCurrency", cFieldInfo.enumdbFieldType.nVarCharField, 0, 5, False, "BaseCurrency")
            Me.AddField("DualMediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DualMediaNo")
            Me.AddField("CurrencyServer", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CurrencyServer")
            Me.AddField("BaseCurrencySymbol", cFieldInfo.enumdbFieldType.nVarCharField, 0, 5, False, "BaseCurrencySymbol")


            ' Eight numbered KV fields, 01 through 08, declared the same way as the KP group.
            Me.AddField("KV01MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV01MapsTo")
            Me.AddField("KV02MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV02MapsTo")
            Me.AddField("KV03MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV03MapsTo")
            Me.AddField("KV04MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV04MapsTo")
            Me.AddField("KV05MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV05MapsTo")
            Me.AddField("KV06MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV06MapsTo")
            Me.AddField("KV07MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV07MapsTo")
            Me.AddField("KV08MapsTo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KV08MapsTo")
            Me.AddField("KXAreaID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KXAreaID")
            Me.AddField("JournalFontName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "JournalFontName")
            Me.AddField("JournalFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "JournalFontSize")
            Me.AddField("JournalFontStyle", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "JournalFontStyle")
            Me.AddField("HeaderBackGround1", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "HeaderBackGround1")

            Me.AddField("HeaderTextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "HeaderTextColour")
            Me.AddField("HeaderFontName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "HeaderFontName")
            Me.AddField("HeaderFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "HeaderFontSize")
            Me.AddField("HeaderFontStyle", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "HeaderFontStyle")
            Me.AddField("ReportHeader1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReportHeader1")
            Me.AddField("ReportHeader2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False, "ReportHeader2")
            Me.AddField("ReportHeaderFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ReportHeaderFlag")

            Me.AddField("ScreenSaverMode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenSaverMode")
            Me.AddField("ScreenSaverColour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenSaverColour")

            Me.AddField("RoomsSystem", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomsSystem")
            Me.AddField("RoomsUser", cFieldInfo.enumdbFieldType.StringField, 0, 60, False, "RoomsUser")
            Me.AddField("RoomsPass", cFieldInfo.enumdbFieldType.StringField, 0, 60, False, "RoomsPass")
            Me.AddField("RoomsSiteID", cFieldInfo.enumdbFieldType.StringField, 0, 30, False, "RoomsSiteID")
            Me.AddField("KeyPadTextFontName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "KeyPadTextFontName")
            Me.AddField("KeyPadTextFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyPadTextFontSize")
            Me.AddField("KeyPadTextFontStyle", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyPadTextFontStyle")
            Me.AddField("TableStatus1Colour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatus1Colour")
            Me.AddField("TableStatus2Colour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatus2Colour")
            Me.AddField("TableStatus3Colour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatus3Colour")
            Me.AddField("TableStatus4Colour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatus4Colour")
            Me.AddField("TableStatusFlashColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatusFlashColour")
            Me.AddField("TableInactivityMain", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TableInactivityMain")
            Me.AddField("TableInactivityBill", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TableInactivityBill")
            Me.AddField("MaxMultiplyNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxMultiplyNo")
            Me.AddField("RearMessage1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "RearMessage1")
            Me.AddField("RearMessage2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "RearMessage2")
            Me.AddField("StockQtyFlashMin", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "StockQtyFlashMin")
            Me.AddField("ReceiptPrintSystem", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReceiptPrintSystem")
            Me.AddField("RearLCDItems", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RearLCDItems")
            Me.AddField("TaxCalcSystem", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TaxCalcSystem")
            ' This is the only field passing 2 as the third argument; every other field passes 0.
            Me.AddField("LoyaltyRedeemTollarance", cFieldInfo.enumdbFieldType.NumericField, 2, 6, False, "LoyaltyRedeemTollarance")

            Me.AddField("PelviVioDataBasePath", cFieldInfo.enumdbFieldType.StringField, 0, 60, False, "PelviVioDataBasePath")
            Me.AddField("KPCatsEnabled", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KPCatsEnabled")
            Me.AddField("KPConsolidateItems", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KPConsolidateItems")
            Me.AddField("HeaderTextAlign", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "HeaderTextAlign")
            Me.AddField("FooterTextAlign", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "FooterTextAlign")
            Me.AddField("AdvertTextAlign", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "AdvertTextAlign")
            Me.AddField("ReportTextAlign", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "ReportTextAlign")
            Me.AddField("VatTextAlign", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "VatTextAlign")
            Me.AddField("DefaultCardType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultCardType")
            Me.AddField("DefaultRoomPostingCat", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultRoomPostingCat")
            Me.AddField("TrackNumberDescription", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False, "TrackNumberDescription")
            Me.AddField("ScreenSaverPictureDelay", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenSaverPictureDelay")
            Me.AddField("RearScreenPictureDelay", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RearScreenPictureDelay")
            Me.AddField("JournalItemGap", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "JournalItemGap")

            Me.AddField("ScreenSaverTimeout", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ScreenSaverTimeout")
            Me.AddField("SubTotalFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "SubTotalFontSize")


            Me.AddField("KVCatsEnabled", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KVCatsEnabled")
            Me.AddField("KVConsolidateItems", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KVConsolidateItems")

            Me.AddField("MaxCovers", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxCovers")
            Me.AddField("TableStatusHoldColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatusHoldColour")

            Me.AddField("WebServiceTimeout", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "WebServiceTimeout")

            Me.AddField("ReportFontName", cFieldInfo.enumdbFieldType.nVarCharField, 0, 40, False, "ReportFontName")
            Me.AddField("PelviVioLocationCode", cFieldInfo.enumdbFieldType.StringField, 0, 6, False, "PelviVioLocationCode")
            Me.AddField("ScreenBackGroundColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ScreenBackGroundColour")
            Me.AddField("SavingTextReceiptFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "SavingTextReceiptFlag")
            Me.AddField("ReportTimeZone", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ReportTimeZone")

            Me.AddField("Weight", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Weight")
            Me.AddField("MaxTableNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxTableNo")
            Me.AddField("MaxTabNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MaxTabNo")
            Me.AddField("TextColour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TextColour")
            Me.AddField("RoomsPrinter", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "RoomsPrinter")
            Me.AddField("BatchReportToRunAtEOD", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "BatchReportToRunAtEOD")
            Me.AddField("DefaultTaxRate", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "DefaultTaxRate")
            Me.AddField("RoomsShiftNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomsShiftNo")
            Me.AddField("RoomsItemSummary", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "RoomsItemSummary")
            Me.AddField("MailPort", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MailPort")
            ' MailEnableSSL is the only BitField in the table and the only field with a size of 1.
            Me.AddField("MailEnableSSL", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "MailEnableSSL")
            ' BusDayStartHour is the field that OnNewFieldCreated seeds with the value 5.
            Me.AddField("BusDayStartHour", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BusDayStartHour")
            Me.AddField("BusDayStartMin", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BusDayStartMin")
            Me.AddField("ResInterface", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ResInterface")

            Me.AddField("BarcodePriceAtPosition", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "BarcodePriceAtPosition")
            Me.AddField("MinErrorCorrectSeconds", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "MinErrorCorrectSeconds")
            Me.AddField("DelayEODUntilEOSHours", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DelayEODUntilEOSHours")
            Me.AddField("Footer2DBLWidthFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Footer2DBLWidthFlag")
            Me.AddField("Footer2DBLHeightFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Footer2DBLHeightFlag")
            Me.AddField("Footer2BoldFlag", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "Footer2BoldFlag")
            ' Footer2TextAlign uses a string size of 16, while the other TextAlign fields use 6.
            Me.AddField("Footer2TextAlign", cFieldInfo.enumdbFieldType.StringField, 0, 16, False, "Footer2TextAlign")
            Me.AddField("WebVoucherSystem", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "WebVoucherSystem")
            Me.AddField("ReceiptTaxFormat", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReceiptTaxFormat")
            Me.AddField("CashBackMediaNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "CashBackMediaNo")
            Me.AddField("GivexFlags", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "GivexFlags")
            Me.AddField("GivexCommsMode", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "GivexCommsMode")
            Me.AddField("PollPrinterServer", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "PollPrinterServer")
            Me.AddField("DefaultMediaRoomsPostingCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DefaultMediaRoomsPostingCode")


            Me.AddField("KioskAdminKeyboard", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KioskAdminKeyboard")
            Me.AddField("KioskJournalFontSize", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KioskJournalFontSize")


            Me.AddField("TenderedByOtherMeansPostingCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TenderedByOtherMeansPostingCode")
            Me.AddField("DrawerAlarmTimeOut", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "DrawerAlarmTimeOut")
            Me.AddField("TableStatus5Colour", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "TableStatus5Colour")

            Me.AddField("KpSeatsInSeatingNumberOrder", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "KpSeatsInSeatingNumberOrder")
            Me.AddField("TableResFlags1", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TableResFlags1")
            Me.AddField("KeyGap", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "KeyGap")
            ' This field and the one after it pass an empty final argument instead of repeating
            ' the field name.
            Me.AddField("AllergenAndDietarySuitabilityMethod", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")
            Me.AddField("MealDealModifier", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "")

        End If
        ' Builds the single index once: index number 1 over the one column RowNo, with False as
        ' the last argument.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Declaring arrFields(0) gives a one-element array, because VB bounds are upper
            ' bounds; index 0 then receives "RowNo".
            Dim arrFields(0) As String

            arrFields(0) = "RowNo"
            Me.AddIndex(1, arrFields, False)
        End If
    End Sub
    ''' <summary>
    ''' Reuses the existing record object if there is one and reloads it. When Load returns False,
    ''' the shared field goes back to Nothing, so OptionsInitalized reports False and the next
    ''' GetOption builds and loads a fresh record.
    ''' </summary>
    Public Overrides Sub Cache()

        If m_objOption Is Nothing Then
            m_objOption = New cOptionsRec
        End If
        If Not m_objOption.Load() Then
            m_objOption = Nothing
        End If


    End Sub
    ''' <summary>
    ''' Refreshing the cache is the same full reload that Cache performs.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        Cache()
    End Sub
    ''' <summary>
    ''' Shadows hides the base method instead of overriding it. RowNo is set to 1 only when AddNew
    ''' is called through a cGlobalOptions reference; a call through a cRecordset reference runs
    ''' only the base AddNew.
    ''' </summary>
    Public Shadows Sub AddNew()
        MyBase.AddNew()
        Me.Fields("RowNo") = 1

    End Sub
    ''' <summary>
    ''' Clears the combo box and fills it with 13 entries, 0 through 12, each using n as both the
    ''' text and the item data. It then selects the first entry, which is 0.
    ''' </summary>
    Public Shared Sub InitKeyGap(ByVal comKeyGap As CustomControl.ComboBoxEx)
        comKeyGap.Items.Clear()
        For n As Integer = 0 To 12
            comKeyGap.Items.Add(New CustomControl.ComboBoxExItem(n.ToString, n))
        Next
        comKeyGap.SelectFirstItem()

    End Sub

    ''' <summary>
    ''' Clears any earlier descriptions and then labels flag positions 1 to 7; positions start at 1
    ''' here, not 0.
    ''' </summary>
    Public Shared Sub initWebOrderFlags(ByVal obj As CustomControl.FlagsControl)
        obj.ClearFlagDescriptions()
        obj.FlagText(1) = "Send Collections To KP"
        obj.FlagText(2) = "Send Deliveries To KP"
        obj.FlagText(3) = "Print Receipt For Current Day"
        obj.FlagText(4) = "Send At Table Orders To KP"
        obj.FlagText(5) = "Auto Set Ready For Delivery/Collection"
        obj.FlagText(6) = "Send Orders To KP Immediately"
        obj.FlagText(7) = "Deduct Stock (Plu Countdown)"
    End Sub
    ''' <summary>
    ''' Clears the combo box and sets one column of width 500, then adds three entries whose
    ''' ItemData holds the eWIFIManagementSystem value. The order of the Add calls is the order the
    ''' entries appear.
    ''' </summary>
    Public Shared Sub InitWIFIManagementCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        ' A new ComboBoxExItem is created before every Add, so each entry is a separate object
        ' rather than one item modified after being added.
        Dim Ditem As New CustomControl.ComboBoxExItem

        Ditem.ItemData = cOptionsRec.eWIFIManagementSystem.eNone

        Ditem(1) = "None"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eWIFIManagementSystem.eAuto
        Ditem(1) = "Auto"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eWIFIManagementSystem.eOnTrackingConnect
        Ditem(1) = "On Connect"
        objCombo.Items.Add(Ditem)

    End Sub

    ''' <summary>
    ''' Clears the combo box and adds three entries mapping display text to eFeedBackIDType values,
    ''' starting with eNone.
    ''' </summary>
    Public Shared Sub InitFeedBackTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        Dim Ditem As New CustomControl.ComboBoxExItem

        Ditem.ItemData = cOptionsRec.eFeedBackIDType.eNone

        Ditem(1) = "None"
        objCombo.Items.Add(Ditem)


        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eFeedBackIDType.eTransactionNo
        Ditem(1) = "Transaction No"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eFeedBackIDType.eFeedBackNo
        Ditem(1) = "Feedback No"
        objCombo.Items.Add(Ditem)


    End Sub

    ''' <summary>
    ''' Clears the combo box and adds three entries for eEmailReceiptType; "Prompt If Customer"
    ''' carries eEmailIfCustomer.
    ''' </summary>
    Public Shared Sub InitEmailReceiptTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        Dim Ditem As New CustomControl.ComboBoxExItem

        Ditem.ItemData = cOptionsRec.eEmailReceiptType.eNONE
        Ditem(1) = "None"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eEmailReceiptType.eEmailIfCustomer
        Ditem(1) = "Prompt If Customer"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eEmailReceiptType.eAlwaysPrompt
        Ditem(1) = "Always Prompt"
        objCombo.Items.Add(Ditem)
    End Sub

    ''' <summary>
    ''' Fills the combo box with eight display modes. Unlike the other helpers, the values come from
    ''' FunctionFlags.cShowTableInfo.eMode, not from cOptionsRec.
    ''' </summary>
    Public Shared Sub InitShowTableInfo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        Dim Ditem As New CustomControl.ComboBoxExItem

        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eNONE
        Ditem(1) = "None"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eShowOwner
        Ditem(1) = "Show Owner"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eTimeOpened
        Ditem(1) = "Time Opened"
        objCombo.Items.Add(Ditem)


        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eTimeLastOrdered
        Ditem(1) = "Time Last Ordered"
        objCombo.Items.Add(Ditem)


        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eSubTotal
        Ditem(1) = "Sub Total"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eCovers
        Ditem(1) = "Covers"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eBillPrinted
        Ditem(1) = "Bill Printed"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = FunctionFlags.cShowTableInfo.eMode.eCourseStatus
        Ditem(1) = "Course Status"
        objCombo.Items.Add(Ditem)


    End Sub
    ''' <summary>
    ''' Clears the combo box and adds three entries for eEmbeddedBarCodeType: none, price and
    ''' weight.
    ''' </summary>
    Public Shared Sub InitEmbeddedBarcodeTypeCombo(ByVal objCombo As CustomControl.ComboBoxEx)
        objCombo.Items.Clear()
        objCombo.AddCol(1, 500)
        Dim Ditem As New CustomControl.ComboBoxExItem

        Ditem.ItemData = cOptionsRec.eEmbeddedBarCodeType.eNONE
        Ditem(1) = "None"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eEmbeddedBarCodeType.ePrice
        Ditem(1) = "Price"
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem.ItemData = cOptionsRec.eEmbeddedBarCodeType.eWeight
        Ditem(1) = "Weight"
        objCombo.Items.Add(Ditem)

    End Sub

    ''' <summary>
    ''' Unlike the helpers above, this one does not call Items.Clear, so it expects an empty combo
    ''' box, and calling it twice adds both entries again. BeginUpdate and EndUpdate wrap the adds
    ''' so the control redraws once.
    ''' </summary>
    Public Shared Sub InitAllergenAndDietarySuitabilityMethod(ByRef comCombo As CustomControl.ComboBoxEx)
        comCombo.AddCol(1, 500)
        comCombo.BeginUpdate()
        Dim Ditem As New CustomControl.ComboBoxExItem
        ' The display text carries a "1 -" or "2 -" prefix, but the selected value is read from
        ' ItemData, not from that text.
        Ditem(1) = "1 - Dietary Requirements"
        Ditem.ItemData = cOptionsRec.eAllergenAndDietarySuitabilityMethod.eDietaryRequirements
        comCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "2 - Standardised Allergen/Dietary Suitability"
        Ditem.ItemData = cOptionsRec.eAllergenAndDietarySuitabilityMethod.eStandardisedAllergenDietarySuitability
        comCombo.Items.Add(Ditem)

        comCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Appends two entries without clearing: "Last Terminal" maps to eUseLastTerminalSeatArea, and
    ''' "Terminal PLU Sold" maps to eUseSeatAreaSoldPLU.
    ''' </summary>
    Public Shared Sub InitTaxCalcSystem(ByRef comTaxCalcSystem As CustomControl.ComboBoxEx)
        comTaxCalcSystem.AddCol(1, 500)
        comTaxCalcSystem.BeginUpdate()
        Dim Ditem As New CustomControl.ComboBoxExItem
        Ditem(1) = "Last Terminal"
        Ditem.ItemData = cOptionsRec.eTaxCalcSystem.eUseLastTerminalSeatArea
        comTaxCalcSystem.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Terminal PLU Sold"
        Ditem.ItemData = cOptionsRec.eTaxCalcSystem.eUseSeatAreaSoldPLU
        comTaxCalcSystem.Items.Add(Ditem)
        comTaxCalcSystem.EndUpdate()
    End Sub
    ''' <summary>
    ''' Appends four eNumReceiptTaxFormat entries without clearing the combo box, wrapped in
    ''' BeginUpdate and EndUpdate.
    ''' </summary>
    Public Shared Sub InitReceiptTaxFormatCombo(ByRef objCombo As CustomControl.ComboBoxEx)
        objCombo.AddCol(1, 500)
        objCombo.BeginUpdate()
        Dim Ditem As New CustomControl.ComboBoxExItem
        Ditem(1) = "Standard"
        Ditem.ItemData = cOptionsRec.eNumReceiptTaxFormat.eNormal
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Rate/Net/Vat/Total"
        Ditem.ItemData = cOptionsRec.eNumReceiptTaxFormat.eRateNetVatTotal
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Standard Net/Vat"
        Ditem.ItemData = cOptionsRec.eNumReceiptTaxFormat.eNormalNetVat
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Consolidated Net/Vat"
        Ditem.ItemData = cOptionsRec.eNumReceiptTaxFormat.eConsolidatedNetVat
        objCombo.Items.Add(Ditem)
        objCombo.EndUpdate()

    End Sub
    ''' <summary>
    ''' Appends four eReceiptPrintSystem entries without clearing; "By Item" carries eNormal.
    ''' </summary>
    Public Shared Sub InitReceiptSystemCombo(ByRef comReceiptPrintFormatCombo As CustomControl.ComboBoxEx)
        comReceiptPrintFormatCombo.AddCol(1, 500)
        comReceiptPrintFormatCombo.BeginUpdate()
        Dim Ditem As New CustomControl.ComboBoxExItem
        Ditem(1) = "By Item"
        Ditem.ItemData = cOptionsRec.eReceiptPrintSystem.eNormal
        comReceiptPrintFormatCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Major Group"
        Ditem.ItemData = cOptionsRec.eReceiptPrintSystem.eMajorGroup
        comReceiptPrintFormatCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Sales Group"
        Ditem.ItemData = cOptionsRec.eReceiptPrintSystem.eSalesGroup
        comReceiptPrintFormatCombo.Items.Add(Ditem)


        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Primary Group"
        Ditem.ItemData = cOptionsRec.eReceiptPrintSystem.ePrimaryGroup
        comReceiptPrintFormatCombo.Items.Add(Ditem)
        comReceiptPrintFormatCombo.EndUpdate()

    End Sub
    ''' <summary>
    ''' Reduces the table to one row. Example, with rows ordered by ID: ID 3 with RowNo 1 is kept
    ''' and counted, ID 5 with RowNo 2 is queued, and ID 7 with RowNo 1 is queued as the second
    ''' RowNo 1 row. The result is that IDs 5 and 7 are deleted. If Open fails, nothing is queued
    ''' and nothing is deleted.
    ''' </summary>
    Public Overrides Sub CleanUpRecords(ByVal szAppPath As String)
        Dim arItems As New ArrayList
        Dim lngID As Long
        Dim intCount As Integer = 0

        ' Ordering by ID makes the kept row the RowNo 1 row with the lowest ID.
        If Me.Open("Select * from " & Me.TableName & " order by ID", True) Then

            Do While Not Me.EOF
                lngID = Me.LongValue("ID")

                ' intCount counts the RowNo 1 rows seen so far, so only the first one escapes the
                ' delete list.
                If Me.LongValue("RowNo") = 1 Then
                    If intCount > 0 Then
                        arItems.Add(lngID)
                    End If
                    intCount = intCount + 1
                Else
                    arItems.Add(lngID)
                End If
                Me.MoveNext()
            Loop
        End If
        ' IDs are collected first and the recordset is closed before any delete runs, so no rows
        ' are removed while the loop is still walking the open recordset.
        Me.Close()
        If arItems.Count > 0 Then
            For Each vItem As Object In arItems
                lngID = CLng(vItem)
                ' The filter is built from a Long, so it is always a plain numeric ID comparison,
                ' and each call removes the rows matching one ID.
                Me.DeleteALL("ID=" & lngID)
            Next
            arItems.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Appends four eWebOrdersType entries without clearing: none, all, deliveries and collections,
    ''' in that order.
    ''' </summary>
    Public Shared Sub InitWebOrdersType(ByRef objCombo As CustomControl.ComboBoxEx)
        objCombo.AddCol(1, 500)
        objCombo.BeginUpdate()
        Dim Ditem As New CustomControl.ComboBoxExItem
        Ditem(1) = "None"
        Ditem.ItemData = cOptionsRec.eWebOrdersType.eNone
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "All"
        Ditem.ItemData = cOptionsRec.eWebOrdersType.eAllOrders
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Deliveries"
        Ditem.ItemData = cOptionsRec.eWebOrdersType.eWebDeliveries
        objCombo.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "Collections"
        Ditem.ItemData = cOptionsRec.eWebOrdersType.eWebCollections
        objCombo.Items.Add(Ditem)
        objCombo.EndUpdate()
    End Sub

    ''' <summary>
    ''' Appends two eJournalDisplay entries without clearing: eStandard and eSubTotalThenTax.
    ''' </summary>
    Public Shared Sub InitJournalDisplayCombo(ByRef comControl As CustomControl.ComboBoxEx)
        comControl.AddCol(1, 500)
        comControl.BeginUpdate()
        Dim Ditem As New CustomControl.ComboBoxExItem
        Ditem(1) = "Standard"
        Ditem.ItemData = cOptionsRec.eJournalDisplay.eStandard
        comControl.Items.Add(Ditem)

        Ditem = New CustomControl.ComboBoxExItem
        Ditem(1) = "SubTotal Then Tax"
        Ditem.ItemData = cOptionsRec.eJournalDisplay.eSubTotalThenTax
        comControl.Items.Add(Ditem)
        comControl.EndUpdate()
    End Sub
    ''' <summary>
    ''' Holds one preset theme's font, button, text, message box, table status and background
    ''' settings. LoadTheme and SaveTheme move these values to and from a text file of key and value
    ''' lines split by Chr(3). The control list is filled separately through AddControl and is not
    ''' touched by either file method.
    ''' </summary>
    Public Class cPresetTheme

        Public m_FontName As String = String.Empty
        Public m_FontSize As Integer
        Public m_FontStyle As Integer
        ''' <summary>
        ''' The enum is stored in the file as its integer value and cast back with CType on load.
        ''' </summary>
        Public m_Theme As CustomControl.fsButton.Themes
        ''' <summary>
        ''' Each colour is written with ToArgb and read back with FromArgb, so the alpha channel
        ''' survives the round trip.
        ''' </summary>
        Public m_ButtonColour As System.Drawing.Color
        Public m_ButtonTextColour As System.Drawing.Color
        Public m_TextColour As System.Drawing.Color
        Public m_MsgBoxColour1 As System.Drawing.Color
        Public m_MsgBoxColour2 As System.Drawing.Color
        Public m_TableStatus1 As System.Drawing.Color
        Public m_TableStatus2 As System.Drawing.Color
        Public m_TableStatus3 As System.Drawing.Color
        Public m_TableStatus4 As System.Drawing.Color
        Public m_TableStatus5 As System.Drawing.Color
        Public m_TableStatusFlash As System.Drawing.Color
        Public m_Description As String = String.Empty
        Public m_ScreenBackgroundColour As System.Drawing.Color
        ''' <summary>
        ''' This list is filled by AddControl and emptied by Reset; Reset does not clear any of the
        ''' theme values.
        ''' </summary>
        Public m_arrControls As New ArrayList
        Sub Reset()

            m_arrControls.Clear()
        End Sub

        Sub AddControl(ByVal objControl As System.Windows.Forms.Control)
            Me.m_arrControls.Add(objControl)
        End Sub
        ''' <summary>
        ''' Returns True whenever the file opens, even if no line matches a known key. Fields whose
        ''' keys are absent keep their previous values. Each line must split into exactly two parts.
        ''' Unknown keys fall through the Select Case without effect.
        ''' </summary>
        Public Function LoadTheme(ByVal szFileName As String) As Boolean

            Dim bOpen As Boolean = False
            Dim objFile As StreamReader = cUtilities.OpenFileStreamReader(szFileName)

            If objFile IsNot Nothing Then
                bOpen = True

                Dim szLine As String = String.Empty
                ' szLine starts as an empty string rather than Nothing so the loop is entered.
                ' ReadLine returns Nothing at the end of the file, which skips the inner block and
                ' then ends the loop.
                Do While szLine IsNot Nothing
                    szLine = objFile.ReadLine
                    If (szLine IsNot Nothing) AndAlso (szLine.Length > 0) Then
                        Dim pArr() As String = szLine.Split(Chr(3))
                        ' "FontSize" & Chr(3) & "12" splits into two parts and is used. A value
                        ' that itself contains Chr(3) splits into three or more parts, and that
                        ' whole line is skipped.
                        If pArr.Length = 2 Then
                            ' A non-numeric value makes CInt throw. The exception is swallowed, so
                            ' only that field keeps its old value and the remaining lines still
                            ' load.
                            Try
                                Select Case (pArr(0))
                                    Case ("FontName")
                                        m_FontName = pArr(1)
                                    Case ("FontSize")
                                        m_FontSize = CInt(pArr(1))
                                    Case ("FontStyle")
                                        m_FontStyle = CInt(pArr(1))
                                    Case ("Theme")
                                        m_Theme = CType(CInt(pArr(1)), CustomControl.fsButton.Themes)
                                    Case ("ButtonColour")
                                        ' FromArgb with one Integer unpacks alpha, red, green and
                                        ' blue from that value. For example, -16777216
                                        ' (0xFF000000) gives opaque black, matching what ToArgb
                                        ' wrote.
                                        m_ButtonColour = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("ButtonTextColour")
                                        m_ButtonTextColour = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TextColour")
                                        m_TextColour = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("MsgBoxColour1")
                                        m_MsgBoxColour1 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("MsgBoxColour2")
                                        m_MsgBoxColour2 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TableStatus1")
                                        m_TableStatus1 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TableStatus2")
                                        m_TableStatus2 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TableStatus3")
                                        m_TableStatus3 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TableStatus4")
                                        m_TableStatus4 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TableStatus5")
                                        m_TableStatus5 = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("TableStatusFlash")
                                        m_TableStatusFlash = System.Drawing.Color.FromArgb(CInt(pArr(1)))
                                    Case ("Description")
                                        m_Description = pArr(1)
                                    Case ("ScreenBackgroundColour")
                                        m_ScreenBackgroundColour = System.Drawing.Color.FromArgb(CInt(pArr(1)))

                                End Select

                            Catch ex As Exception
                            End Try
                        End If
                    End If
                Loop
                ' The reader is closed only on the path where it opened; a failed open returns
                ' False with nothing to close.
                objFile.Close()
            End If
            Return bOpen
        End Function
        ''' <summary>
        ''' Builds the file name from m_Description by removing spaces and the characters Windows
        ''' rejects in file names, then adds ".thm" under szAppPath. For example, "Dark Blue /
        ''' Night" becomes "DarkBlueNight.thm". A description left empty after stripping writes
        ''' nothing and returns False.
        ''' </summary>
        Public Function SaveTheme(ByVal szAppPath As String) As Boolean

            Dim szFile As String = m_Description
            Dim bSaved As Boolean = False

            szFile = szFile.Replace(" ", "")
            szFile = szFile.Replace("/", "")
            szFile = szFile.Replace("\", "")

            szFile = szFile.Replace(":", "")
            szFile = szFile.Replace("*", "")
            szFile = szFile.Replace("?", "")
            szFile = szFile.Replace("""", "")
            szFile = szFile.Replace("<", "")
            szFile = szFile.Replace(">", "")
            szFile = szFile.Replace("|", "")


            szFile = Trim(szFile)

            ' Two descriptions that differ only in removed characters map to the same file name,
            ' so the later save replaces the earlier file.
            If szFile.Length > 0 Then
                Dim objFile As StreamWriter

                szFile = szFile & ".thm"
                szFile = szAppPath & "\" & szFile
                objFile = cUtilities.OpenStreamWriter(szFile, False, False)

                If objFile IsNot Nothing Then
                    bSaved = True

                    ' Each key must match a Case label in LoadTheme exactly. The write order does
                    ' not matter on load, because every line is matched on its own.
                    objFile.WriteLine("FontName" & Chr(3) & m_FontName)
                    objFile.WriteLine("FontSize" & Chr(3) & m_FontSize)
                    objFile.WriteLine("FontStyle" & Chr(3) & m_FontStyle)
                    ' CInt writes the enum's numeric value, which LoadTheme converts back to
                    ' fsButton.Themes.
                    objFile.WriteLine("Theme" & Chr(3) & CInt(m_Theme))
                    objFile.WriteLine("ButtonColour" & Chr(3) & m_ButtonColour.ToArgb)
                    objFile.WriteLine("ButtonTextColour" & Chr(3) & m_ButtonTextColour.ToArgb)
                    objFile.WriteLine("TextColour" & Chr(3) & m_TextColour.ToArgb)
                    objFile.WriteLine("MsgBoxColour1" & Chr(3) & m_MsgBoxColour1.ToArgb)
                    objFile.WriteLine("MsgBoxColour2" & Chr(3) & m_MsgBoxColour2.ToArgb)

                    objFile.WriteLine("TableStatus1" & Chr(3) & m_TableStatus1.ToArgb)

                    objFile.WriteLine("TableStatus2" & Chr(3) & m_TableStatus2.ToArgb)

                    objFile.WriteLine("TableStatus3" & Chr(3) & m_TableStatus3.ToArgb)

                    objFile.WriteLine("TableStatus4" & Chr(3) & m_TableStatus4.ToArgb)
                    objFile.WriteLine("TableStatus5" & Chr(3) & m_TableStatus5.ToArgb)

                    objFile.WriteLine("TableStatusFlash" & Chr(3) & m_TableStatusFlash.ToArgb)
                    ' The description is written as it stands; if it contains Chr(3), the line
                    ' splits into more than two parts on load and the description is not restored.
                    objFile.WriteLine("Description" & Chr(3) & m_Description)
                    objFile.WriteLine("ScreenBackgroundColour" & Chr(3) & m_ScreenBackgroundColour.ToArgb)

                    cUtilities.CloseStreamWriter(objFile)
                End If
            End If

            ' bSaved becomes True as soon as the writer opens, before any line is written. An
            ' exception thrown while writing is not caught here and passes to the caller.
            Return bSaved
        End Function
    End Class

End Class
