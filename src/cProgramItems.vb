''' <summary>
''' Holds a single nested enumeration listing the kinds of programmable items, from terminal and
''' keyboard setup through menu, tax, loyalty and stock data. The class has no fields or methods of
''' its own.
''' </summary>
Public Class cProgramItems

#Region "Types"



    ''' <summary>
    ''' A member with no explicit value takes the previous value plus one, starting from eNone = 0.
    ''' Inserting or reordering a member therefore changes the number of every implicitly numbered
    ''' member after it, up to the next explicit value. ePlayLinkGroups comes out as 63.
    ''' </summary>
    Enum enumProgramOptions
        eNone
        eTerminalConfig
        eGlobalFlags
        eTerminalNetwork
        ePlus
        eSalesGroups
        eMajorGroups
        eMedias
        eClerks
        eClerkSecurity
        eModifiers
        ePriceLevels
        eFunctions
        eFunctionBar
        eMainKeyboard
        eHandHeldKeyboard
        ePaymentKeyboard
        eReportsKeyboard
        eProgramKeyboard
        eBatchReports
        eAdjustMentGroups
        eAdjustMents
        ePrinterNetwork
        ePrinterGroups
        eLocations
        eMacros
        eCIDTypes
        eCompReasons
        eSeatingAreas
        eTimedEvents
        eTablePlan
        eTaxRates
        eTaxGroups
        eTaxGroupLinks
        eMagCardConfig
        eKitchenVideo
        eQuickServiceKeyboard
        eTAJobCodes
        eKeyboardGroups
        eRefundReasons
        eImages
        eRoomChargeCodes
        eReceiptDesign
        ePromptGroups
        eReceiptVoucherDesign
        eUpSelling
        eAdjustmentReasons
        eIntervalAreas
        eCustomCashDec
        ePaidOutReasons
        eEFTDevices
        eLoyaltySchemes
        eBackgroundImages
        eLoyaltyCards
        eSeatingAreasPrinterAssignment
        eRefusalReasons
        eExternalDevices
        ePaidInReasons
        eUSBPortMappings
        ePrimaryGroups
        eErrorCorrectReasons
        eVoidTransactionReasons
        eVouchers
        ePlayLinkGroups
        ''' <summary>
        ''' Set to 65, so 64 is unused and eEFTCardMappings follows as 66.
        ''' </summary>
        ePlayLinkAreas = 65
        eEFTCardMappings
        ''' <summary>
        ''' Set to 68, so 67 is unused. Counting resumes from here, making eUserText 69 and
        ''' eStockBuffers 107.
        ''' </summary>
        eMediaRoomChargeCodes = 68
        eUserText
        eKVProgramKeyboard
        eKVFunctions
        eKVBumpBarKeyboard
        ePLUCountDownGroups
        eLoyaltyBonusOffer
        eDietaryRequirements
        eKPMessages
        eLoyaltyStampCards
        eInterfaces
        eRoomSiteIDS
        eSeatNames
        eRearImages
        ePrinterText
        eKPOptions
        eKVOptions
        eMediaPromptGroups
        eCondimentOptions
        eWIFIAccessPoints
        eNoSaleReasons
        eThemes
        eGlobalSettings
        ePagers
        ePagerTypes
        ePresetValues
        eMainMenuKeyboard
        eBioConsent
        eTrackName
        eTableCourseStatus
        eExternalAppConfig
        eDeliveryLocationMappings
        eKVTicketTypes
        eDietarySuitability
        eAllergens
        eMembershipSchemes
        ePluQtyAdjustments
        eWastageReasons
        eDRSValues
        eStockBuffers
    End Enum

#End Region

End Class
