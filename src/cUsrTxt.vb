''' <summary>
''' The texts the till shows to its users, in the language chosen with the Change Language key
''' (cChangeLanguage, made from the key's record, sets Country from the record's drop-down value).
''' Callers ask for a text by its key, which is the English wording, and "#1", "#2" ... in a text
''' are replaced by the values passed after the key: Txt("#1 Days Left", 5) gives "5 Days Left".
''' A key with no entry is shown as it is.
''' </summary>
Public Class cUsrTxt

    Public Enum eCountrys
        ''' <summary>No language chosen: the texts are shown in English.</summary>
        eNone = 0
        eEnglish = 1
    End Enum

    Private Shared m_eCountry As eCountrys = eCountrys.eNone

    ''' <summary>
    ''' The English text for each key.
    ''' </summary>
    Private Shared ReadOnly m_arrEnglish As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase) From {
        {"#1 Day Left", "#1 Day Left"},
        {"#1 Days Left", "#1 Days Left"},
        {"5 Loyalty", "5 Loyalty"},
        {"Atreemo", "Atreemo"},
        {"Card", "Card"},
        {"Card Is Not A Clerk Card", "Card Is Not A Clerk Card"},
        {"Clerk", "Clerk"},
        {"Dallas Code", "Dallas Code"},
        {"EagleEye", "EagleEye"},
        {"Enter Payment Code", "Enter Payment Code"},
        {"Epos Manager", "Epos Manager"},
        {"FishBowl", "FishBowl"},
        {"FlyPay", "FlyPay"},
        {"Hugg", "Hugg"},
        {"iCoupon", "iCoupon"},
        {"NO LICENCE", "NO LICENCE"},
        {"No Transaction", "No Transaction"},
        {"NOT REGISTERED", "NOT REGISTERED"},
        {"Not Allowed Unattended", "Not Allowed Unattended"},
        {"Not Found", "Not Found"},
        {"Order No #1", "Order No #1"},
        {"Passbook", "Passbook"},
        {"Recall Clerk", "Recall Clerk"},
        {"Recall Tab", "Recall Tab"},
        {"Recall Table", "Recall Table"},
        {"REGISTERED", "REGISTERED"},
        {"RESET ALL SALES", "RESET ALL SALES"},
        {"Ripple Effect", "Ripple Effect"},
        {"Sales Data Completed", "Sales Data Completed"},
        {"Sub Total", "Sub Total"},
        {"Tab", "Tab"},
        {"Table", "Table"},
        {"TIP", "TIP"},
        {"To Clerk", "To Clerk"},
        {"To Tab", "To Tab"},
        {"To Table", "To Table"},
        {"Track Number", "Track Number"},
        {"Unauthorised", "Unauthorised"},
        {"Unauthorized", "Unauthorized"},
        {"Unknown", "Unknown"},
        {"Unknown Type", "Unknown Type"},
        {"Waiting For Sales Data", "Waiting For Sales Data"},
        {"Xfer Clerk", "Xfer Clerk"},
        {"Xfer Tab", "Xfer Tab"},
        {"Xfer Table", "Xfer Table"}
    }

    ''' <summary>
    ''' The language Txt answers in.
    ''' </summary>
    Public Shared Property Country() As eCountrys
        Get
            Return m_eCountry
        End Get
        Set(ByVal Value As eCountrys)
            m_eCountry = Value
        End Set
    End Property

    Public Shared Function Txt(ByVal szKey As String, ByVal ParamArray arrValues() As Object) As String
        If szKey Is Nothing Then szKey = String.Empty

        ' English is the only language with texts of its own, and eNone shows English, so every
        ' Country reads the English table.
        Dim szText As String = Nothing
        If Not m_arrEnglish.TryGetValue(szKey, szText) Then szText = szKey

        If arrValues IsNot Nothing Then
            ' Highest number first, so "#1" does not eat the start of "#10".
            For i As Integer = arrValues.Length To 1 Step -1
                szText = szText.Replace("#" & CStr(i), CStr(arrValues(i - 1)))
            Next
        End If
        Return szText
    End Function

    Public Shared ReadOnly Property NoTransaction() As String
        Get
            Return Txt("No Transaction")
        End Get
    End Property

    ''' <summary>
    ''' The word for a line that no manager authorised, spelt as the country of the base currency
    ''' spells it: "Unauthorized" for US dollars, "Unauthorised" otherwise.
    ''' </summary>
    Public Shared Function UnauthorizedString(ByVal szCurrency As String) As String
        If szCurrency IsNot Nothing AndAlso szCurrency.Trim.ToUpper = "USD" Then
            Return Txt("Unauthorized")
        End If
        Return Txt("Unauthorised")
    End Function

    ''' <summary>
    ''' Fills a function key's combo with the languages, each item carrying its eCountrys value.
    ''' bIncludeNone adds "None" (eNone) first.
    ''' </summary>
    Public Shared Sub InitCombo(ByVal bIncludeNone As Boolean, ByVal objCombo As CustomControl.ComboBoxEx)
        If objCombo Is Nothing Then Return

        CType(objCombo, ComboBox).Items.Clear()
        objCombo.AddCol(1, 500)
        If bIncludeNone Then
            CType(objCombo, ComboBox).Items.Add(New CustomControl.ComboBoxExItem("None", eCountrys.eNone))
        End If
        CType(objCombo, ComboBox).Items.Add(New CustomControl.ComboBoxExItem("English", eCountrys.eEnglish))
    End Sub

End Class
