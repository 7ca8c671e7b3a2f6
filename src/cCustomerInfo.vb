''' <summary>
''' Holds one customer's contact, identity and dietary details and converts them to and from two
''' flat text formats. StringData writes a pipe-delimited record that DecodeString reads back field
''' by field. DietReqData writes the colon-and-comma list of diet rules that InitDietRec parses into
''' m_arrDietReq. Equality compares the RealPart text built from the identity and address fields,
''' and Copy transfers exactly those fields, so a customer filled by Copy compares equal to its
''' source. The wrapper properties return an empty string for a field that is Nothing.
''' </summary>
Public Class cCustomerInfo
    Public m_szLocation As String = String.Empty
    Public m_lCustomerNo As Long
    Public m_szTitle As String = String.Empty
    Public m_szFirstName As String = String.Empty
    Public m_szLastName As String = String.Empty
    Public m_szAddress1 As String = String.Empty
    Public m_szAddress2 As String = String.Empty
    Public m_szAddress3 As String = String.Empty
    Public m_szAddress4 As String = String.Empty
    Public m_szPostCode As String = String.Empty
    Public m_szPhone As String = String.Empty
    Public m_szEmail As String = String.Empty
    Public m_szFax As String = String.Empty
    Public m_dtDOB As Date
    Public m_szCompanyName As String = String.Empty
    Public m_szMobile As String = String.Empty
    Public m_dBalance As Double
    Public m_lBillRef As Long
    Public m_dtBookingDate As Date
    Public m_szContactName As String = String.Empty
    Private m_szbuildingName As String
    Private m_szCardNo As String
    ''' <summary>
    ''' Stays Nothing until InitDietRec adds its first valid rule, then grows by one slot per rule;
    ''' it takes no part in StringData, RealPart or Copy.
    ''' </summary>
    Public m_arrDietReq() As cDietRequirementsRec

    'Diet requirements rec
    Public Class cDietRequirementsRec
        Public m_lOffset As Long 'digs into the TblDiet
        Public m_eRule As eDietRule

        ''' <summary>
        ''' Members are numbered from zero, so eUnknown is 0, eWant is 1 and eDoNotWant is 2; these
        ''' numbers are what appear after the comma in the diet text.
        ''' </summary>
        Public Enum eDietRule
            eUnknown
            eWant
            eDoNotWant
        End Enum
    End Class

    ''' <summary>
    ''' Parses text such as "3,1:7,2" into two records, offset 3 with rule eWant and offset 7 with
    ''' rule eDoNotWant. New records are appended after any already held rather than replacing them.
    ''' A piece that does not split into exactly two comma parts is skipped, and Nothing or empty
    ''' input adds nothing.
    ''' </summary>
    Public Sub InitDietRec(ByVal szData As String)
        Dim nLen As Integer

        If szData IsNot Nothing Then
            If szData.Length > 0 Then
                Dim arrSplit() As String = szData.Split(":")
                For Each szSub As String In arrSplit
                    If szSub IsNot Nothing Then
                        If szSub.Length > 0 Then
                            Dim arrSplit2() As String
                            arrSplit2 = szSub.Split(",")
                            If arrSplit2.Length = 2 Then
                                'Yup seems valid
                                If m_arrDietReq Is Nothing Then
                                    nLen = 0
                                Else
                                    nLen = m_arrDietReq.Length
                                End If
                                ' The slot is added before the values are converted, so if a
                                ' conversion fails and is caught below, the new record stays in
                                ' the array with the values set up to that point.
                                ReDim Preserve m_arrDietReq(nLen)
                                Try
                                    m_arrDietReq(nLen) = New cDietRequirementsRec
                                    m_arrDietReq(nLen).m_lOffset = cUtilities.StringToLong(arrSplit2(0))
                                    m_arrDietReq(nLen).m_eRule = cUtilities.StringToInt(arrSplit2(1))
                                Catch ex As Exception

                                End Try
                            End If
                        End If
                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the colon-and-comma text that InitDietRec reads, writing each non-Nothing record's
    ''' offset and its rule's number, so the two records above give back "3,1:7,2"; with no records
    ''' it returns an empty string.
    ''' </summary>
    Public ReadOnly Property DietReqData() As String
        Get
            Dim szRet As String = String.Empty
            If m_arrDietReq IsNot Nothing Then
                For Each odietreq As cDietRequirementsRec In m_arrDietReq
                    If odietreq IsNot Nothing Then
                        If szRet.Length > 0 Then
                            szRet &= ":"
                        End If
                        szRet &= odietreq.m_lOffset & "," & odietreq.m_eRule
                    End If
                Next
            End If
            Return szRet
        End Get
    End Property

    ''' <summary>
    ''' Like the other wrapper properties, the getter turns Nothing into an empty string while the
    ''' setter stores the value as given; the card number is not written by StringData nor compared
    ''' by RealPart.
    ''' </summary>
    Public Property CardNo() As String
        Get
            If m_szCardNo Is Nothing Then
                CardNo = String.Empty
            Else
                CardNo = m_szCardNo
            End If
        End Get

        Set(ByVal Value As String)
            m_szCardNo = Value
        End Set
    End Property

    Public Property Address1() As String
        Get
            If m_szAddress1 Is Nothing Then
                Address1 = String.Empty
            Else
                Address1 = m_szAddress1
            End If
        End Get

        Set(ByVal Value As String)
            m_szAddress1 = Value
        End Set
    End Property

    Public Property Address2() As String
        Get
            If m_szAddress2 Is Nothing Then
                Address2 = String.Empty
            Else
                Address2 = m_szAddress2
            End If
        End Get

        Set(ByVal Value As String)
            m_szAddress2 = Value
        End Set
    End Property

    Public Property Address3() As String
        Get
            If m_szAddress3 Is Nothing Then
                Address3 = String.Empty
            Else
                Address3 = m_szAddress3
            End If
        End Get

        Set(ByVal Value As String)
            m_szAddress3 = Value
        End Set
    End Property

    Public Property Address4() As String
        Get
            If m_szAddress4 Is Nothing Then
                Address4 = String.Empty
            Else
                Address4 = m_szAddress4
            End If
        End Get

        Set(ByVal Value As String)
            m_szAddress4 = Value
        End Set
    End Property

    Public Property PostCode() As String
        Get
            If m_szPostCode Is Nothing Then
                PostCode = String.Empty
            Else
                PostCode = m_szPostCode
            End If
        End Get

        Set(ByVal Value As String)
            m_szPostCode = Value
        End Set
    End Property

    Public Property PhoneNo() As String
        Get
            If m_szPhone Is Nothing Then
                PhoneNo = String.Empty
            Else
                PhoneNo = m_szPhone
            End If
        End Get

        Set(ByVal Value As String)
            m_szPhone = Value
        End Set
    End Property

    ''' <summary>
    ''' Writes 20 fields in a fixed order, each followed by "|", so their positions must match the
    ''' Case numbers in DecodeString. The date of birth takes three fields, day, month and year, at
    ''' positions 13 to 15, and an unset date gives "1|1|1". Nothing strings such as an unset
    ''' building name add nothing. Balance, bill reference, booking date, card number and diet rules
    ''' are not included.
    ''' </summary>
    Public ReadOnly Property StringData() As String
        Get
            StringData = String.Empty & _
            m_szLocation & "|" & _
             m_lCustomerNo & "|" & _
            m_szTitle & "|" & _
            m_szFirstName & "|" & _
            m_szLastName & "|" & _
            m_szAddress1 & "|" & _
            m_szAddress2 & "|" & _
            m_szAddress3 & "|" & _
            m_szAddress4 & "|" & _
            m_szPostCode & "|" & _
            m_szPhone & "|" & _
            m_szEmail & "|" & _
            m_szFax & "|" & _
            m_dtDOB.Day & "|" & _
            m_dtDOB.Month & "|" & _
            m_dtDOB.Year & "|" & _
            m_szCompanyName & "|" & _
            m_szMobile & "|" & _
             m_szContactName & "|" & _
            m_szbuildingName & "|"

        End Get
    End Property

    ''' <summary>
    ''' Splits on "|" and assigns each field by its position; the empty field after the final "|"
    ''' matches no Case. Empty fields are skipped, so they keep the current value instead of
    ''' clearing it, and a field that fails to convert is caught on its own without stopping the
    ''' rest.
    ''' </summary>
    Public Sub DecodeString(ByVal szRet As String)
        Dim arrSplit() As String
        Dim bDay As Integer
        Dim bMonth As Integer
        Dim bYear As Integer

        If szRet IsNot Nothing Then
            If szRet.Length > 0 Then
                arrSplit = szRet.Split("|")
                For i As Integer = 0 To arrSplit.Length - 1
                    If arrSplit(i) IsNot Nothing Then
                        If arrSplit(i).Length > 0 Then
                            Try
                                Select Case (i)

                                    Case 0
                                        m_szLocation = arrSplit(i)
                                    Case 1
                                        m_lCustomerNo = CLng(arrSplit(i))
                                    Case 2
                                        m_szTitle = arrSplit(i)
                                    Case 3
                                        m_szFirstName = arrSplit(i)
                                    Case 4
                                        m_szLastName = arrSplit(i)
                                    Case 5
                                        m_szAddress1 = arrSplit(i)
                                    Case 6
                                        m_szAddress2 = arrSplit(i)
                                    Case 7
                                        m_szAddress3 = arrSplit(i)
                                    Case 8
                                        m_szAddress4 = arrSplit(i)
                                    Case 9
                                        m_szPostCode = arrSplit(i)
                                    Case 10
                                        m_szPhone = arrSplit(i)
                                    Case 11
                                        m_szEmail = arrSplit(i)
                                    Case 12
                                        m_szFax = arrSplit(i)
                                    Case 13
                                        bDay = CInt(arrSplit(i))
                                    Case 14
                                        bMonth = CInt(arrSplit(i))
                                    Case 15
                                        bYear = CInt(arrSplit(i))
                                        ' The date of birth is only built when the year field is
                                        ' reached, from the day and month read earlier; if either
                                        ' of those was empty or failed to convert, it is still 0
                                        ' here.
                                        m_dtDOB = cUtilities.MakeDate(bDay, bMonth, bYear)
                                    Case 16
                                        m_szCompanyName = arrSplit(i)
                                    Case 17
                                        m_szMobile = arrSplit(i)
                                    Case 18
                                        m_szContactName = arrSplit(i)
                                    Case 19
                                        m_szbuildingName = arrSplit(i)
                                End Select
                            Catch ex As Exception

                            End Try

                        End If
                    End If
                Next
            End If
        End If
    End Sub

    Public Property BuildingName() As String
        Get
            If m_szbuildingName Is Nothing Then
                BuildingName = String.Empty
            Else
                BuildingName = m_szbuildingName
            End If
        End Get

        Set(ByVal Value As String)
            m_szbuildingName = Value
        End Set
    End Property
    ''' <summary>
    ''' Joins title, first name and last name with single spaces, leaving out any that are empty, so
    ''' title "Dr", an empty first name and last name "Lee" give "Dr Lee".
    ''' </summary>
    Public ReadOnly Property FormattedName() As String
        Get
            FormattedName = String.Empty
            If m_szTitle.Length > 0 Then
                If FormattedName.Length > 0 Then
                    FormattedName &= " "
                End If
                FormattedName &= m_szTitle
            End If

            If m_szFirstName.Length > 0 Then
                If FormattedName.Length > 0 Then
                    FormattedName &= " "
                End If
                FormattedName &= m_szFirstName
            End If

            If m_szLastName.Length > 0 Then
                If FormattedName.Length > 0 Then
                    FormattedName &= " "
                End If
                FormattedName &= m_szLastName
            End If
        End Get
    End Property


    ''' <summary>
    ''' Compares RealPart text, so two customers with the same identity and address text are equal
    ''' even if their date of birth, company, mobile or diet rules differ.
    ''' </summary>
    Public Shared Operator =(ByVal c1 As cCustomerInfo, ByVal c2 As cCustomerInfo) As Boolean
        Return (c1.RealPart = c2.RealPart)
    End Operator

    Public Shared Operator <>(ByVal c1 As cCustomerInfo, ByVal c2 As cCustomerInfo) As Boolean
        Return (c1.RealPart <> c2.RealPart)
    End Operator

    ''' <summary>
    ''' Fields are joined with no separator, so only the combined text counts: first name "Ann" with
    ''' last name "Lee" gives the same text as "An" with "nLee". BuildingName is used so an unset
    ''' building name adds nothing.
    ''' </summary>
    Public ReadOnly Property RealPart() As String
        'returns the real customer details
        Get
            Return m_lCustomerNo.ToString & m_szTitle & m_szFirstName & m_szLastName & _
            m_szAddress1 & m_szAddress2 & m_szAddress3 & m_szAddress4 & _
            m_szPostCode & m_szPhone & m_szLocation & m_szEmail & m_szFax & BuildingName
        End Get
    End Property

    ''' <summary>
    ''' Overwrites this instance's fields with those RealPart reads from objCustomer and returns Me,
    ''' so the result compares equal to objCustomer. Other fields, such as date of birth, company
    ''' name, mobile, contact name and diet rules, keep their current values. When objCustomer is
    ''' Nothing, nothing changes and Nothing is returned.
    ''' </summary>
    Public Function Copy(ByVal objCustomer As cCustomerInfo) As cCustomerInfo
        If objCustomer Is Nothing Then
            Return objCustomer
        End If
        m_lCustomerNo = objCustomer.m_lCustomerNo
        m_szTitle = objCustomer.m_szTitle
        m_szFirstName = objCustomer.m_szFirstName
        m_szLastName = objCustomer.m_szLastName
        m_szAddress1 = objCustomer.m_szAddress1
        m_szAddress2 = objCustomer.m_szAddress2
        m_szAddress3 = objCustomer.m_szAddress3
        m_szAddress4 = objCustomer.m_szAddress4
        m_szPostCode = objCustomer.m_szPostCode
        m_szPhone = objCustomer.m_szPhone
        m_szLocation = objCustomer.m_szLocation
        m_szEmail = objCustomer.m_szEmail
        m_szFax = objCustomer.m_szFax
        BuildingName = objCustomer.BuildingName
        Return Me
    End Function

End Class
