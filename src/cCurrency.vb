' Keeps one shared, hard-coded table of currencies and answers lookups on it by code. The first
' cCurrency constructed fills the table, and every later instance reuses it. Because the lookup
' and fill methods are instance members, the table always exists before any of them runs.
' GetSymbol and GetCurrencyObject walk the table in order and return the first entry whose code
' matches. The InitCombo overloads copy every entry, in table order, into a combo box or a list as
' ComboBoxExItem rows that carry the code and the entry itself.
Imports CustomControl
Public Class cCurrency

    ''' <summary>
    ''' The British Pound entry below passes this constant as its code, so changing it also changes
    ''' the code that entry is stored and looked up under.
    ''' </summary>
    Public Const DEFAULT_CURRENCY As String = "GBP"
    ''' <summary>
    ''' Passed as the last argument of the British Pound entry, alongside DEFAULT_CURRENCY as its
    ''' code.
    ''' </summary>
    Public Const DEFAULT_CURRENCY_SYMBOL As String = "£"

    ''' <summary>
    ''' Shared by all instances and Nothing until the first constructor runs. After that it holds
    ''' cCurrencylist objects in the order they are added below, which is the order the lookups scan
    ''' and the combo rows appear. No method here removes entries or sets the list back to Nothing,
    ''' so it lasts for the life of the process.
    ''' </summary>
    Private Shared m_arrCurrencyList As ArrayList = Nothing
    ''' <summary>
    ''' The fill runs only while the shared list is still Nothing, so constructing many cCurrency
    ''' objects costs one fill and later constructors skip straight past the If block.
    ''' </summary>
    Public Sub New()
        If m_arrCurrencyList Is Nothing Then
            m_arrCurrencyList = New ArrayList
            ' Each entry passes a three-letter code, a three-digit numeric string, a description
            ' and a symbol, in that order. The trailing comments are not read by the code.
            m_arrCurrencyList.Add(New cCurrencylist("ALL", "008", "Albanian Lek", "Lek")) 'Albania Lek ALL 008 L 472
            m_arrCurrencyList.Add(New cCurrencylist("DZD", "012", "Algerian Dinar", ""))
            ' Several entries pass an empty numeric string, and many pass an empty symbol. For an
            ' entry with an empty symbol, GetSymbol returns an empty string, the same result as
            ' for an unknown code.
            m_arrCurrencyList.Add(New cCurrencylist("XAL", "", "Aluminium Ounces", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ARS", "032", "Argentine Peso", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("AWG", "533", "Aruba Florin", "ƒ")) 'Aruba, Netherlands Guilder AWG 533 ƒ 532 
            m_arrCurrencyList.Add(New cCurrencylist("AUD", "036", "Australian Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("BSD", "044", "Bahamian Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("BHD", "048", "Bahraini Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("BDT", "050", "Bangladesh Taka", ""))
            m_arrCurrencyList.Add(New cCurrencylist("BBD", "052", "Barbados Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("BYR", "974", "Belarus Ruble", "p.")) 'Belarus Ruble BYR 974 p. 
            m_arrCurrencyList.Add(New cCurrencylist("BZD", "084", "Belize Dollar", "BZ$")) 'Belize Dollar BZD 084 BZ$ 
            m_arrCurrencyList.Add(New cCurrencylist("BMD", "060", "Bermuda Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("BTN", "064", "Bhutan Ngultrum", ""))
            m_arrCurrencyList.Add(New cCurrencylist("BOB", "068", "Bolivian Boliviano", "$b"))
            m_arrCurrencyList.Add(New cCurrencylist("BWP", "072", "Botswana Pula", "P"))
            m_arrCurrencyList.Add(New cCurrencylist("BRL", "986", "Brazilian Real", "R$")) 'Brazil Real BRL 986 R$ 
            m_arrCurrencyList.Add(New cCurrencylist(DEFAULT_CURRENCY, "826", "British Pound", DEFAULT_CURRENCY_SYMBOL)) 'London Pound Sterling GBP 826 £ -- lots of currencies have the £ in the drop down effectively using this as the defaut - display GBP instead so its obvious
            m_arrCurrencyList.Add(New cCurrencylist("BND", "096", "Brunei Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("BGN", "975", "Bulgarian Lev", ""))
            m_arrCurrencyList.Add(New cCurrencylist("BIF", "108", "Burundi Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("KHR", "116", "Cambodia Riel", ""))
            m_arrCurrencyList.Add(New cCurrencylist("CAD", "124", "Canadian Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("CVE", "132", "Cape Verde Escudo", ""))
            m_arrCurrencyList.Add(New cCurrencylist("KYD", "136", "Cayman Islands Dollar", "$"))
            ' XOF and XAF share the description "CFA Franc", so only the code column in the combo
            ' rows tells them apart.
            m_arrCurrencyList.Add(New cCurrencylist("XOF", "952", "CFA Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("XAF", "950", "CFA Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("CLP", "152", "Chilean Peso", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("CNY", "156", "Chinese Yuan", ""))
            m_arrCurrencyList.Add(New cCurrencylist("COP", "170", "Colombian Peso", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("KMF", "174", "Comoros Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("XCP", "", "Copper Ounces", ""))
            m_arrCurrencyList.Add(New cCurrencylist("CRC", "188", "Costa Rica Colon", "¢"))
            m_arrCurrencyList.Add(New cCurrencylist("HRK", "191", "Croatian Kuna", "kn"))
            m_arrCurrencyList.Add(New cCurrencylist("CUP", "192", "Cuban Peso", "?")) 'Cuba Peso CUP 192 ? Cuba, U.S. Dollar CUP 192 ? 840 
            m_arrCurrencyList.Add(New cCurrencylist("CYP", "", "Cyprus Pound", ""))
            m_arrCurrencyList.Add(New cCurrencylist("CZK", "203", "Czech Koruna", "Kc"))
            m_arrCurrencyList.Add(New cCurrencylist("DKK", "208", "Danish Krone", "kr")) 'Denmark Krone DKK 208 kr Denmark, Euro DKK 208 kr 978 
            m_arrCurrencyList.Add(New cCurrencylist("DJF", "262", "Dijibouti Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("DOP", "214", "Dominican Peso", "RD$"))
            m_arrCurrencyList.Add(New cCurrencylist("XCD", "951", "East Caribbean Dollar", "$")) 'East Caribbean Dollar XCD 951 $ 
            m_arrCurrencyList.Add(New cCurrencylist("ECS", "", "Ecuador Sucre", ""))
            ' EGP, FKP, GIP and LBP carry the same "£" symbol as the default, so a symbol alone
            ' cannot identify a currency; look it up by code instead.
            m_arrCurrencyList.Add(New cCurrencylist("EGP", "818", "Egyptian Pound", "£"))
            m_arrCurrencyList.Add(New cCurrencylist("SVC", "222", "El Salvador Colon", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ERN", "232", "Eritrea Nakfa", ""))
            m_arrCurrencyList.Add(New cCurrencylist("EEK", "", "Estonian Kroon", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ETB", "230", "Ethiopian Birr", ""))
            m_arrCurrencyList.Add(New cCurrencylist("EUR", "978", "Euro", "€")) 'Euro EUR 978 €
            m_arrCurrencyList.Add(New cCurrencylist("FKP", "238", "Falkland Islands Pound", "£"))
            m_arrCurrencyList.Add(New cCurrencylist("FJD", "242", "Fiji Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("GMD", "270", "Gambian Dalasi", ""))
            m_arrCurrencyList.Add(New cCurrencylist("GHC", "", "Ghanian Cedi", "¢"))
            m_arrCurrencyList.Add(New cCurrencylist("GIP", "292", "Gibraltar Pound", "£"))
            m_arrCurrencyList.Add(New cCurrencylist("XAU", "959", "Gold Ounces", ""))
            m_arrCurrencyList.Add(New cCurrencylist("GTQ", "320", "Guatemala Quetzal", "Q"))
            m_arrCurrencyList.Add(New cCurrencylist("GNF", "324", "Guinea Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("GYD", "328", "Guyana Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("HTG", "332", "Haiti Gourde", ""))
            m_arrCurrencyList.Add(New cCurrencylist("HNL", "340", "Honduras Lempira", "L"))
            m_arrCurrencyList.Add(New cCurrencylist("HKD", "344", "Hong Kong Dollar", "HK$"))
            m_arrCurrencyList.Add(New cCurrencylist("HUF", "348", "Hungarian Forint", "Ft"))
            m_arrCurrencyList.Add(New cCurrencylist("ISK", "352", "Iceland Krona", "kr"))
            m_arrCurrencyList.Add(New cCurrencylist("INR", "356", "Indian Rupee", "?")) 'India Rupee INR 356 ? 
            m_arrCurrencyList.Add(New cCurrencylist("IDR", "360", "Indonesian Rupiah", "?"))
            m_arrCurrencyList.Add(New cCurrencylist("IRR", "364", "Iran Rial", ""))
            m_arrCurrencyList.Add(New cCurrencylist("IQD", "368", "Iraqi Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ILS", "376", "Israeli Shekel", ""))
            m_arrCurrencyList.Add(New cCurrencylist("JMD", "388", "Jamaican Dollar", "J$"))
            m_arrCurrencyList.Add(New cCurrencylist("JPY", "392", "Japanese Yen", "¥"))
            m_arrCurrencyList.Add(New cCurrencylist("JOD", "400", "Jordanian Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("KZT", "398", "Kazakhstan Tenge", "??")) '??KazakhstanTengeKZT 398 ??  
            m_arrCurrencyList.Add(New cCurrencylist("KES", "404", "Kenyan Shilling", ""))
            m_arrCurrencyList.Add(New cCurrencylist("KRW", "410", "Korean Won", "?")) 'Korea (South) Won KRW 410 ?  
            m_arrCurrencyList.Add(New cCurrencylist("KWD", "414", "Kuwaiti Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("LAK", "418", "Lao Kip", "?"))
            m_arrCurrencyList.Add(New cCurrencylist("LVL", "428", "Latvian Lat", "Ls"))
            m_arrCurrencyList.Add(New cCurrencylist("LBP", "422", "Lebanese Pound", "£"))
            m_arrCurrencyList.Add(New cCurrencylist("LSL", "426", "Lesotho Loti", ""))
            m_arrCurrencyList.Add(New cCurrencylist("LRD", "430", "Liberian Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("LYD", "434", "Libyan Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("LTL", "440", "Lithuanian Lita", "Lt"))
            m_arrCurrencyList.Add(New cCurrencylist("MOP", "446", "Macau Pataca", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MKD", "807", "Macedonian Denar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MGF", "", "Malagasy Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MWK", "454", "Malawi Kwacha", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MYR", "458", "Malaysian Ringgit", "RM"))
            m_arrCurrencyList.Add(New cCurrencylist("MVR", "462", "Maldives Rufiyaa", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MTL", "", "Maltese Lira", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MRO", "478", "Mauritania Ougulya", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MUR", "480", "Mauritius Rupee", "?"))
            m_arrCurrencyList.Add(New cCurrencylist("MXN", "484", "Mexican Peso", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("MDL", "498", "Moldovan Leu", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MNT", "496", "Mongolian Tugrik", "?")) 'Mongolia Tughrik MNT 496 ? 
            m_arrCurrencyList.Add(New cCurrencylist("MAD", "504", "Moroccan Dirham", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MZM", "", "Mozambique Metical", ""))
            m_arrCurrencyList.Add(New cCurrencylist("MMK", "104", "Myanmar Kyat", ""))
            m_arrCurrencyList.Add(New cCurrencylist("NAD", "516", "Namibian Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("NPR", "524", "Nepalese Rupee", "?")) 'Nepal Rupee NPR 524 ? 
            m_arrCurrencyList.Add(New cCurrencylist("ANG", "532", "Neth Antilles Guilder", "ƒ")) 'Netherlands Antilles Guilder ANG 532 ƒ 533 
            m_arrCurrencyList.Add(New cCurrencylist("TRY", "949", "New Turkish Lira", "YTL")) 'Turkey New Lira TRY 949 YTL 
            m_arrCurrencyList.Add(New cCurrencylist("NZD", "554", "New Zealand Dollar", "$"))
            m_arrCurrencyList.Add(New cCurrencylist("ZWN", "", "New Zimbabwe Dollar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("NIO", "558", "Nicaragua Cordoba", "C$")) 'Nicaragua Cordoba Oro NIO 558 C$ 
            m_arrCurrencyList.Add(New cCurrencylist("NGN", "566", "Nigerian Naira", "?"))
            m_arrCurrencyList.Add(New cCurrencylist("KPW", "408", "North Korean Won", "?")) 'Korea (North) Won KPW 408 ? 
            m_arrCurrencyList.Add(New cCurrencylist("NOK", "578", "Norwegian Krone", "kr"))
            m_arrCurrencyList.Add(New cCurrencylist("OMR", "512", "Omani Rial", ""))
            m_arrCurrencyList.Add(New cCurrencylist("XPF", "953", "Pacific Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("PKR", "586", "Pakistani Rupee", "?"))
            m_arrCurrencyList.Add(New cCurrencylist("XPD", "964", "Palladium Ounces", ""))
            m_arrCurrencyList.Add(New cCurrencylist("PAB", "590", "Panama Balboa", "B/."))
            m_arrCurrencyList.Add(New cCurrencylist("PGK", "598", "Papua New Guinea Kina", ""))
            m_arrCurrencyList.Add(New cCurrencylist("PYG", "600", "Paraguayan Guarani", "Gs"))
            m_arrCurrencyList.Add(New cCurrencylist("PEN", "604", "Peruvian Nuevo Sol", ""))
            m_arrCurrencyList.Add(New cCurrencylist("PHP", "608", "Philippine Peso", ""))
            m_arrCurrencyList.Add(New cCurrencylist("XPT", "962", "Platinum Ounces", ""))
            m_arrCurrencyList.Add(New cCurrencylist("PLN", "985", "Polish Zloty", ""))
            m_arrCurrencyList.Add(New cCurrencylist("QAR", "634", "Qatar Rial", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ROL", "", "Romanian Leu", ""))
            m_arrCurrencyList.Add(New cCurrencylist("RON", "946", "Romanian New Leu", ""))
            m_arrCurrencyList.Add(New cCurrencylist("RUB", "643", "Russian Rouble", ""))
            m_arrCurrencyList.Add(New cCurrencylist("RWF", "646", "Rwanda Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("WST", "882", "Samoa Tala", ""))
            m_arrCurrencyList.Add(New cCurrencylist("STD", "678", "Sao Tome Dobra", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SAR", "682", "Saudi Arabian Riyal", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SCR", "690", "Seychelles Rupee", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SLL", "694", "Sierra Leone Leone", ""))
            m_arrCurrencyList.Add(New cCurrencylist("XAG", "961", "Silver Ounces", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SGD", "702", "Singapore Dollar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SKK", "", "Slovak Koruna", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SIT", "", "Slovenian Tolar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SBD", "090", "Solomon Islands Dollar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SOS", "706", "Somali Shilling", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ZAR", "710", "South African Rand", ""))
            m_arrCurrencyList.Add(New cCurrencylist("LKR", "144", "Sri Lanka Rupee", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SHP", "654", "St Helena Pound", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SDD", "", "Sudanese Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SRG", "", "Surinam Guilder", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SZL", "748", "Swaziland Lilageni", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SEK", "752", "Swedish Krona", ""))
            m_arrCurrencyList.Add(New cCurrencylist("CHF", "756", "Swiss Franc", ""))
            m_arrCurrencyList.Add(New cCurrencylist("SYP", "760", "Syrian Pound", ""))
            m_arrCurrencyList.Add(New cCurrencylist("TWD", "901", "Taiwan Dollar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("TZS", "834", "Tanzanian Shilling", ""))
            m_arrCurrencyList.Add(New cCurrencylist("THB", "764", "Thai Baht", ""))
            m_arrCurrencyList.Add(New cCurrencylist("TOP", "776", "Tonga Paanga", ""))
            m_arrCurrencyList.Add(New cCurrencylist("TTD", "780", "Trinidad and Tobago Dollar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("TND", "788", "Tunisian Dinar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("USD", "840", "U.S. Dollar", "$")) 'U.S. Dollar USD 840 $ 
            m_arrCurrencyList.Add(New cCurrencylist("AED", "784", "UAE Dirham", ""))
            m_arrCurrencyList.Add(New cCurrencylist("UGX", "800", "Ugandan Shilling", ""))
            m_arrCurrencyList.Add(New cCurrencylist("UAH", "980", "Ukraine Hryvnia", ""))
            m_arrCurrencyList.Add(New cCurrencylist("UYU", "858", "Uruguayan New Peso", ""))
            m_arrCurrencyList.Add(New cCurrencylist("VUV", "548", "Vanuatu Vatu", ""))
            m_arrCurrencyList.Add(New cCurrencylist("VEB", "", "Venezuelan Bolivar", ""))
            m_arrCurrencyList.Add(New cCurrencylist("VND", "704", "Vietnam Dong", ""))
            m_arrCurrencyList.Add(New cCurrencylist("YER", "886", "Yemen Riyal", ""))
            m_arrCurrencyList.Add(New cCurrencylist("ZMK", "894", "Zambian Kwacha", ""))
            ' New entries must go inside this If block, before End If, so they are added only once
            ' along with the rest of the table.
            m_arrCurrencyList.Add(New cCurrencylist("ZWD", "", "Zimbabwe Dollar", ""))
        End If
    End Sub

    ''' <summary>
    ''' Scans the whole table and returns the symbol of the first entry whose Code equals szType, so
    ''' GetSymbol("EUR") gives "€". Unlike GetCurrencyObject, the argument is not upper-cased, so
    ''' under Option Compare Binary "eur" does not match "EUR". A Nothing argument compares as an
    ''' empty string, which matches no entry.
    ''' </summary>
    Public Function GetSymbol(ByVal szType As String) As String
        For Each oC As cCurrencylist In m_arrCurrencyList
            If oC.Code = szType Then
                Return oC.Symbol
            End If
        Next
        ' Reached for unknown codes such as "XYZ". Because entries with no symbol give the same
        ' empty result, callers cannot use it to test whether a code exists; GetCurrencyObject
        ' returning Nothing is the test for that.
        Return ""
    End Function

    ''' <summary>
    ''' Finds the table entry for a code, upper-casing the argument first so "gbp" returns the same
    ''' object as "GBP".
    ''' </summary>
    Public Function GetCurrencyObject(ByVal szcode As String) As cCurrencylist
        For Each oC As cCurrencylist In m_arrCurrencyList
            ' szcode.ToUpper is evaluated on every pass and throws NullReferenceException when
            ' szcode is Nothing, so callers must pass a string. An empty string simply matches no
            ' entry.
            If oC.Code = szcode.ToUpper Then
                Return oC
            End If
        Next
        ' Nothing means no entry matched, and callers must check for it before using the result.
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills a ComboBoxEx with one row per table entry, with the code in column 1 and the
    ''' description in column 2. Existing items are not cleared, so a second call on the same
    ''' control appends the whole list again.
    ''' </summary>
    Public Sub InitCombo(ByRef comboEx As ComboBoxEx)
        comboEx.BeginUpdate()
        ' Columns are numbered from 1, matching the Item(1) and Item(2) indexes set on each row
        ' below.
        comboEx.AddCol(1, 45)
        comboEx.AddCol(2, 200)
        Dim oI As ComboBoxExItem
        For Each oC As cCurrencylist In m_arrCurrencyList
            oI = New ComboBoxExItem
            oI.Item(1) = oC.Code
            oI.Item(2) = oC.Description
            ' ItemData carries the code string, which a caller can pass straight back to GetSymbol
            ' or GetCurrencyObject. ItemData2 keeps the entry itself, so its other properties are
            ' available without another scan.
            oI.ItemData = oC.Code
            oI.ItemData2 = oC
            comboEx.Items.Add(oI)
        Next
        comboEx.EndUpdate()
    End Sub

    ''' <summary>
    ''' Builds the same rows as the combo overloads but adds them to a plain ArrayList, with no
    ''' column setup and no BeginUpdate or EndUpdate. ItemData and ItemData2 carry the code and the
    ''' entry as above, and existing list contents are kept.
    ''' </summary>
    Public Sub InitCombo(ByRef comboEx As ArrayList)
        Dim oI As ComboBoxExItem
        For Each oC As cCurrencylist In m_arrCurrencyList
            oI = New ComboBoxExItem
            oI.Item(1) = oC.Code
            oI.Item(2) = oC.Description
            oI.ItemData = oC.Code
            oI.ItemData2 = oC
            comboEx.Add(oI)
        Next
    End Sub

    ''' <summary>
    ''' Identical to the ComboBoxEx overload but for the ComboBoxEx2 control. A change to the row
    ''' layout in any of the three overloads should be mirrored in the other two so callers see the
    ''' same columns and ItemData.
    ''' </summary>
    Public Sub InitCombo(ByRef comboEx As ComboBoxEx2)
        comboEx.BeginUpdate()
        comboEx.AddCol(1, 45)
        comboEx.AddCol(2, 200)
        Dim oI As ComboBoxExItem
        For Each oC As cCurrencylist In m_arrCurrencyList
            oI = New ComboBoxExItem
            oI.Item(1) = oC.Code
            oI.Item(2) = oC.Description
            oI.ItemData = oC.Code
            oI.ItemData2 = oC
            comboEx.Items.Add(oI)
        Next
        comboEx.EndUpdate()
    End Sub
End Class
