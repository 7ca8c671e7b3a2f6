''' <summary>
''' Holds card details as nine fields and turns them into a single encrypted string and back.
''' EncodedString joins the fields in a fixed order, each followed by ASCII.ETX, and encrypts the
''' result with DesEncryption. DedcodeString decrypts a string, splits it on ETX and assigns each
''' piece by its position. Both methods must use the same order and the same key argument, so a new
''' field has to be appended at the end in both places. The string getters return String.Empty in
''' place of Nothing.
''' </summary>
Public Class cCreditCardDetails
    Private m_szCardNumber As String
    Private m_szCardHolderName As String
    Private m_szStartDate As String
    Private m_szEndDate As String
    Private m_szCV2 As String
    Private m_iIssueNo As Integer
    Private m_iEftType As Integer
    Private m_szToken As String
    Private m_dAuthVal As Double

    Public Sub New()
    End Sub

    Public Property AuthVal As Double
        Get
            Return m_dAuthVal
        End Get
        Set(ByVal Value As Double)
            m_dAuthVal = Value
        End Set
    End Property

    Public Property IssueNo As Integer
        Get
            Return m_iIssueNo
        End Get
        Set(ByVal Value As Integer)
            m_iIssueNo = Value
        End Set
    End Property

    Public Property EftType As Integer
        Get
            Return m_iEftType
        End Get
        Set(ByVal Value As Integer)
            m_iEftType = Value
        End Set
    End Property

    Public Property Token As String
        Get
            If m_szToken Is Nothing Then
                Return String.Empty
            Else
                Return m_szToken
            End If
        End Get
        Set(ByVal value As String)
            m_szToken = value
        End Set
    End Property

    Public Property CV2 As String
        Get
            If m_szCV2 Is Nothing Then
                Return String.Empty
            Else
                Return m_szCV2
            End If
        End Get
        Set(ByVal value As String)
            m_szCV2 = value
        End Set
    End Property

    Public Property CardExpiryDate As String
        Get
            If m_szEndDate Is Nothing Then
                Return String.Empty
            Else
                Return m_szEndDate
            End If
        End Get
        Set(ByVal value As String)
            m_szEndDate = value
        End Set
    End Property

    Public Property StartDate As String
        Get
            If m_szStartDate Is Nothing Then
                Return String.Empty
            Else
                Return m_szStartDate
            End If
        End Get
        Set(ByVal value As String)
            m_szStartDate = value
        End Set
    End Property

    Public Property CardNumber As String
        Get
            If m_szCardNumber Is Nothing Then
                Return String.Empty
            Else
                Return m_szCardNumber
            End If
        End Get
        Set(ByVal value As String)
            m_szCardNumber = value
        End Set
    End Property

    Public Property CardHolderName As String
        Get
            If m_szCardHolderName Is Nothing Then
                Return String.Empty
            Else
                Return m_szCardHolderName
            End If
        End Get
        Set(ByVal value As String)
            m_szCardHolderName = value
        End Set
    End Property

    Public ReadOnly Property EncodedString As String
        Get
            ' The order here sets the positions that DedcodeString reads: number, holder, start,
            ' expiry, CV2, issue number, token, amount, EFT type. The trailing ETX makes Split
            ' produce a tenth, empty piece.
            Return DesEncryption.Encrypt(String.Empty & Me.CardNumber & ASCII.ETX & Me.CardHolderName & ASCII.ETX & Me.StartDate & ASCII.ETX & Me.CardExpiryDate & ASCII.ETX & Me.CV2 & ASCII.ETX & Me.IssueNo & ASCII.ETX & _
                                         Me.Token & ASCII.ETX & Me.AuthVal & ASCII.ETX & Me.EftType & ASCII.ETX, "YOUR_KEY")
        End Get
    End Property

    Public Sub DedcodeString(ByVal szString As String)
        ' The key argument must match the one EncodedString passes to Encrypt.
        Dim szLines() As String = DesEncryption.Decrypt(szString, "YOUR_KEY").Split(ASCII.ETX)
        For iIndex As Integer = 0 To szLines.Length - 1
            Dim sPair As String = szLines(iIndex)
            If Not sPair Is Nothing Then
                ' Positions above 8, such as the trailing empty piece, match no Case and are
                ' ignored. A shorter string leaves the later fields at their current values.
                Select Case iIndex
                    Case 0
                        Me.CardNumber = sPair
                    Case 1
                        Me.CardHolderName = sPair
                    Case 2
                        Me.StartDate = sPair
                    Case 3
                        Me.CardExpiryDate = sPair
                    Case 4
                        Me.CV2 = sPair
                    Case 5
                        ' The numeric fields go back through the cUtilities converters, because
                        ' they were written out as text.
                        Me.IssueNo = cUtilities.StringToInt(sPair)
                    Case 6
                        Me.Token = sPair
                    Case 7
                        Me.AuthVal = cUtilities.StringToDouble(sPair)
                    Case 8
                        Me.EftType = cUtilities.StringToInt(sPair)
                End Select
            End If
        Next iIndex
    End Sub
End Class
