' Defines setup-record wrappers for several external integrations, all nested inside cInterfaces
' and all derived from cBaseInterfaceRec. Each constructor registers numbered fields with
' AddFieldDef. Each typed property reads and writes the slot with the same number on the wrapped
' record m_objRec, through StringField, LongField or IntField. That shared numbering is what ties
' the setup screen to the accessors. Every property checks for a missing record, so a getter
' returns a fixed default and a setter does nothing. Combo-box choices are lists of ComboBoxExItem
' whose ItemData holds the value stored in the field: an enum value, or a certificate string.
Imports CustomControl
Imports System.Management

Partial Public Class cInterfaces
    Inherits cRecordset

    Partial Public Class cAtreeMoInterface
        Inherits cBaseInterfaceRec


        ''' <summary>
        ''' The values 1 and 2 are separate bits, so both flags can be set at once. Their order
        ''' matches the labels added to arrPF, which the flags control on field 6 displays.
        ''' </summary>
        Enum eNumFlags
            eSendTransactions = 1
            eUseNewPostTransactionEndPoint = 2

        End Enum


        ''' <summary>
        ''' Registers eight numbered fields. Code that reads this interface's settings must use the
        ''' same numbers passed to AddFieldDef here, because the record is addressed by slot number.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)
            ' The first label belongs to bit 1 (eSendTransactions) and the second to bit 2
            ' (eUseNewPostTransactionEndPoint). Reordering these labels without reordering
            ' eNumFlags would pair the wrong captions with the wrong bits.
            Dim arrPF As New ArrayList
            arrPF.Add("Send Transactions")
            arrPF.Add("Use Transaction/PostOrder Url")

            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eText, "UserName", 270, 120, False, eNumControlType.eInputBox)
            ' Password is the only field in this constructor passed True for the Boolean argument,
            ' as with the Password fields in the other classes below.
            AddFieldDef(4, eNumFieldType.eText, "Password", 270, 120, True, eNumControlType.eInputBox)
            ' Location ID and Brand Id use eEnquiry controls, while the other text and number
            ' fields here use plain input boxes.
            AddFieldDef(5, eNumFieldType.eText, "Location ID", 270, 120, False, eNumControlType.eEnquiry)
            ' Field 6 holds the combined flag bits as a number and is edited through the flags
            ' control built from arrPF.
            AddFieldDef(6, eNumFieldType.eLong, "Flag", 400, 10, False, eNumControlType.eFlagsControl, arrPF)
            AddFieldDef(7, eNumFieldType.eLong, "Reservation Supplier Code", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(8, eNumFieldType.eLong, "Brand Id", 80, 10, False, eNumControlType.eEnquiry)

            ' Turns on the base class test button for this interface.
            WantTestButton = True
        End Sub

    End Class


    Public Class cSodaVouchersInterface
        Inherits cBaseInterfaceRec

        Public Enum eFlags
            eNone = 1
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' No explicit values are given, so the members number 0, 1 and 2. Those integers are what
        ''' field 4 stores through the combo items' ItemData.
        ''' </summary>
        Enum eEnviroment
            eProduction
            eQA
            eDemo
        End Enum

        ''' <summary>
        ''' Reads field 1 and enforces a floor of 30. A stored 0 or 12 returns 30, and a stored 45
        ''' returns 45. With no record the starting value of 0 is raised, so the result is also 30.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim ResetTimeOut As Integer = 0

                If m_objRec IsNot Nothing Then
                    ResetTimeOut = m_objRec.IntField(1)
                End If

                If ResetTimeOut < 30 Then 'Min Setting
                    ResetTimeOut = 30
                End If

                Return ResetTimeOut

            End Get
            Set(ByVal Value As Integer)
                ' Stores the value exactly as given, because the 30 floor is applied only when
                ' reading. A value of 10 therefore stays 10 in the record, while TimeOut still
                ' reports 30.
                If m_objRec IsNot Nothing Then m_objRec.LongField(1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Field 2. Returns an empty string when there is no record, so callers never get Nothing
        ''' from this getter.
        ''' </summary>
        Public Property UserName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(2)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal Value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(2) = Value
            End Set
        End Property

        ''' <summary>
        ''' Field 3, the field registered with the True argument in the constructor.
        ''' </summary>
        Public Property [Password]() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(3)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal Value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(3) = Value
            End Set
        End Property

        ''' <summary>
        ''' Casts the raw integer in field 4 to the enum. A stored 2 reads back as eDemo. With no
        ''' record the getter falls back to eProduction (0).
        ''' </summary>
        Public Property Enviroment() As eEnviroment
            Get
                If m_objRec IsNot Nothing Then
                    Return CType(m_objRec.IntField(4), eEnviroment)
                Else
                    Return eEnviroment.eProduction
                End If
            End Get
            Set(ByVal Value As eEnviroment)
                If m_objRec IsNot Nothing Then m_objRec.IntField(4) = Value
            End Set
        End Property

        ''' <summary>
        ''' Builds the environment choices in the order Production, QA, Demo, then registers four
        ''' fields whose numbers match the properties above.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)

            Dim arrEnviroment As New ArrayList
            Dim cbiEnviroment As ComboBoxExItem

            ' A new ComboBoxExItem is created before each entry is filled, so the three list
            ' entries are distinct objects even though they share one variable.
            cbiEnviroment = New ComboBoxExItem
            cbiEnviroment.Item(1) = "Production"
            cbiEnviroment.ItemData = eEnviroment.eProduction
            arrEnviroment.Add(cbiEnviroment)

            cbiEnviroment = New ComboBoxExItem
            cbiEnviroment.Item(1) = "QA"
            cbiEnviroment.ItemData = eEnviroment.eQA
            arrEnviroment.Add(cbiEnviroment)

            cbiEnviroment = New ComboBoxExItem
            cbiEnviroment.Item(1) = "Demo"
            cbiEnviroment.ItemData = eEnviroment.eDemo
            arrEnviroment.Add(cbiEnviroment)

            AddFieldDef(1, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eText, "UserName", 350, 254, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eText, "Password", 250, 254, True, eNumControlType.eInputBox)
            ' The combo box stores the chosen item's ItemData, which is an eEnviroment value, into
            ' this eLong field.
            AddFieldDef(4, eNumFieldType.eLong, "Environment", 220, 50, False, eNumControlType.eComboBox, arrEnviroment)

            WantTestButton = True
        End Sub

    End Class


    Public Class cWhiteOctoberInterface
        Inherits cBaseInterfaceRec

        Public Enum eFlags
            eNone = 1
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Field 1. Returns an empty string when there is no record.
        ''' </summary>
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal Value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Applies the same 30 floor as the Soda interface, but here the timeout lives in field 2.
        ''' A stored 20 reads back as 30.
        ''' </summary>
        Public Property TimeOut() As Integer
            Get
                Dim ResetTimeOut As Integer = 0

                If m_objRec IsNot Nothing Then
                    ResetTimeOut = m_objRec.IntField(2)
                End If

                If ResetTimeOut < 30 Then 'Min Setting
                    ResetTimeOut = 30
                End If

                Return ResetTimeOut

            End Get
            Set(ByVal Value As Integer)
                ' Writes the raw value. The floor applies only in the getter.
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = Value
            End Set
        End Property


        ''' <summary>
        ''' Registers only URL and Timeout, with numbers matching the two properties above.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)
            AddFieldDef(1, eNumFieldType.eText, "URL", 500, 254, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "Timeout", 80, 10, False, eNumControlType.eInputBox)

            WantTestButton = True
        End Sub

    End Class

    Public Class cAcrelecKioskInterface : Inherits cBaseInterfaceRec

        Enum eNumFlags
            eNONE = 1
        End Enum
        ''' <summary>
        ''' eOrderNo is 0 and eBillNo is 1. These are the numbers stored in field 9.
        ''' </summary>
        Enum eOrderSequence
            eOrderNo
            eBillNo
        End Enum

        ''' <summary>
        ''' eUnknown is 0, eV1 is 1 and eV2 is 2, matching the three items built for the Version
        ''' combo box.
        ''' </summary>
        Enum eVersion
            eUnknown
            eV1
            eV2
        End Enum

        ''' <summary>
        ''' Delegates entirely to the base implementation. Anything specific to this interface's
        ''' setup form would go after this call.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Field 1. Reads 0 when there is no record.
        ''' </summary>
        Public Property PortNo() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(1)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Fields 2 and 3 hold separate price levels for eat-in and take-out. Each reads 0 when
        ''' there is no record.
        ''' </summary>
        Public Property EatInPriceLevel() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(2)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = Value
            End Set
        End Property

        Public Property TakeOutPriceLevel() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(3)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(3) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 4, registered as a text input for the export folder.
        ''' </summary>
        Public Property ExportFoler() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(4)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 5. It holds whatever the certificate combo stored, which is the certificate list
        ''' value or the empty ItemData of the "No Certificate" entry.
        ''' </summary>
        Public Property SSLFriendlyName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(5)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 6 is a plain number. This class puts no range on it.
        ''' </summary>
        Public Property MediaNo() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(6) = Value
            End Set
        End Property

        ''' <summary>
        ''' Fields 7 and 8 hold the seating areas for eat-in and take-out, read as plain numbers
        ''' with 0 when there is no record.
        ''' </summary>
        Public Property EatInSeatingArea() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(7)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(7) = Value
            End Set
        End Property

        Public Property TakeOutInSeatingArea() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(8)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(8) = Value
            End Set
        End Property

        ''' <summary>
        ''' Converts the number in field 9 to eOrderSequence, so a stored 0 means eOrderNo. With no
        ''' record the default is eBillNo (1), not the zero member.
        ''' </summary>
        Public Property OrderSequence() As eOrderSequence
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(9)
                Else
                    Return eOrderSequence.eBillNo
                End If
            End Get
            Set(ByVal value As eOrderSequence)
                If m_objRec IsNot Nothing Then m_objRec.LongField(9) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 10 is converted to eVersion. eUnknown is returned both when there is no record and
        ''' when 0 is stored.
        ''' </summary>
        Public Property Version As eVersion
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(10)
                Else
                    Return eVersion.eUnknown
                End If
            End Get
            Set(value As eVersion)
                If m_objRec IsNot Nothing Then m_objRec.LongField(10) = value
            End Set
        End Property

        ''' <summary>
        ''' Builds three choice lists before registering fields: order sequence, version, and the
        ''' SSL certificates found by cUtilities.GetSSLCertificates. It then registers ten fields
        ''' numbered to match the properties above.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)
            Dim cbiSequence As ComboBoxExItem
            Dim arrSequence As ArrayList = New ArrayList
            Dim arrVersion As ArrayList = New ArrayList
            Dim cbiVersion As ComboBoxExItem

            cbiSequence = New ComboBoxExItem
            cbiSequence.Item(1) = "Order No"
            cbiSequence.ItemData = eOrderSequence.eOrderNo
            arrSequence.Add(cbiSequence)
            cbiSequence = New ComboBoxExItem
            cbiSequence.Item(1) = "Bill No"
            cbiSequence.ItemData = eOrderSequence.eBillNo
            arrSequence.Add(cbiSequence)

            cbiVersion = New ComboBoxExItem
            cbiVersion.Item(1) = "Unknown"
            cbiVersion.ItemData = eVersion.eUnknown
            arrVersion.Add(cbiVersion)
            cbiVersion = New ComboBoxExItem
            cbiVersion.Item(1) = "Version 1"
            cbiVersion.ItemData = eVersion.eV1
            arrVersion.Add(cbiVersion)
            cbiVersion = New ComboBoxExItem
            cbiVersion.Item(1) = "Version 2"
            cbiVersion.ItemData = eVersion.eV2
            arrVersion.Add(cbiVersion)

            ' The certificate list is fetched each time an instance is constructed, so the combo
            ' box reflects the certificates present at that moment.
            Dim Certificates As SortedList = cUtilities.GetSSLCertificates()
            Dim arrCert As New ArrayList
            Dim cbiCert As ComboBoxExItem
            ' This entry is always first, so the combo box offers a choice with no certificate
            ' even when the returned list is empty.
            cbiCert = New ComboBoxExItem : cbiCert.Item(1) = "No Certificate" : cbiCert.ItemData = "" : arrCert.Add(cbiCert)
            ' Each entry uses Cert.Value both as the caption and as the stored ItemData, and the
            ' key is not used. The entries follow the SortedList's key order.
            For Each Cert As DictionaryEntry In Certificates
                cbiCert = New ComboBoxExItem
                cbiCert.Item(1) = Cert.Value
                cbiCert.ItemData = Cert.Value
                arrCert.Add(cbiCert)
            Next


            AddFieldDef(1, eNumFieldType.eLong, "PortNo", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eLong, "EatIn PriceLevel", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eLong, "TakeOut PriceLevel", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(4, eNumFieldType.eText, "Export Folder", 280, 210, False, eNumControlType.eInputBox)
            ' Field 5 is declared eText, so the combo stores the chosen certificate string rather
            ' than an index.
            AddFieldDef(5, eNumFieldType.eText, "SSL Certificate", 280, 210, False, eNumControlType.eComboBox, arrCert)
            AddFieldDef(6, eNumFieldType.eLong, "MediaNo", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(7, eNumFieldType.eLong, "EatIn SeatingArea", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(8, eNumFieldType.eLong, "TakeOut SeatingArea", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(9, eNumFieldType.eLong, "Order Sequence", 220, 50, False, eNumControlType.eComboBox, arrSequence)
            AddFieldDef(10, eNumFieldType.eLong, "Version", 220, 50, False, eNumControlType.eComboBox, arrVersion)

            WantTestButton = True
            ' The base test button is shown with the caption "Export Menu" for this interface.
            TestButtonText = "Export Menu"
        End Sub
    End Class


    ''' <summary>
    ''' Shares the PortNo, SSLFriendlyName and OrderSequence ideas with cAcrelecKioskInterface, but
    ''' its slot numbers differ. Here the certificate is field 2 and the order sequence is field 3.
    ''' </summary>
    Public Class cGenericKioskInterface : Inherits cBaseInterfaceRec

        Enum eNumFlags
            eNONE = 1
        End Enum
        Enum eOrderSequence
            eOrderNo
            eBillNo
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        Public Property PortNo() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(1)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Field 2, filled from the certificate combo built in the constructor.
        ''' </summary>
        Public Property SSLFriendlyName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(2)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(2) = value
            End Set
        End Property
        ''' <summary>
        ''' Field 3 is converted to eOrderSequence. With no record the default is eBillNo, the same
        ''' as the Acrelec class.
        ''' </summary>
        Public Property OrderSequence() As eOrderSequence
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(3)
                Else
                    Return eOrderSequence.eBillNo
                End If
            End Get
            Set(ByVal value As eOrderSequence)
                If m_objRec IsNot Nothing Then m_objRec.LongField(3) = value
            End Set
        End Property

        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)

            ' Holds the same two order-sequence choices as the Acrelec class, in the same order,
            ' so ItemData 0 is "Order No" and 1 is "Bill No".
            Dim cbiSPType As ComboBoxExItem
            Dim arrSPType As ArrayList = New ArrayList

            cbiSPType = New ComboBoxExItem
            cbiSPType.Item(1) = "Order No"
            cbiSPType.ItemData = eOrderSequence.eOrderNo
            arrSPType.Add(cbiSPType)

            cbiSPType = New ComboBoxExItem
            cbiSPType.Item(1) = "Bill No"
            cbiSPType.ItemData = eOrderSequence.eBillNo
            arrSPType.Add(cbiSPType)

            ' The certificate list is built the same way as in the Acrelec class: a fixed "No
            ' Certificate" entry first, then each certificate value.
            Dim Certificates As SortedList = cUtilities.GetSSLCertificates()
            Dim arrCert As New ArrayList
            Dim cbiCert As ComboBoxExItem
            cbiCert = New ComboBoxExItem : cbiCert.Item(1) = "No Certificate" : cbiCert.ItemData = "" : arrCert.Add(cbiCert)
            For Each Cert As DictionaryEntry In Certificates
                cbiCert = New ComboBoxExItem
                cbiCert.Item(1) = Cert.Value
                cbiCert.ItemData = Cert.Value
                arrCert.Add(cbiCert)
            Next

            ' The three field numbers line up with PortNo, SSLFriendlyName and OrderSequence
            ' above.
            AddFieldDef(1, eNumFieldType.eLong, "PortNo", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eText, "SSL Certificate", 280, 210, False, eNumControlType.eComboBox, arrCert)
            AddFieldDef(3, eNumFieldType.eLong, "Order Sequence", 220, 50, False, eNumControlType.eComboBox, arrSPType)

            WantTestButton = True
            ' The test button is shown with the caption "Info" for this interface.
            TestButtonText = "Info"
        End Sub
    End Class


    Public Class cSteltronicInterface
        Inherits cBaseInterfaceRec

        Enum eNumFlags
            eNONE = 1
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub
        ''' <summary>
        ''' Field 1. Reads 0 when there is no record.
        ''' </summary>
        Public Property PortNo() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(1)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal Value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Field 2, filled from the certificate combo built in the constructor.
        ''' </summary>
        Public Property SSLFriendlyName() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(2)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(2) = value
            End Set
        End Property

        ''' <summary>
        ''' Registers only a port and an SSL certificate, with the certificate list built the same
        ''' way as in the kiosk classes above.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)

            Dim Certificates As SortedList = cUtilities.GetSSLCertificates()
            Dim arrCert As New ArrayList
            Dim cbiCert As ComboBoxExItem
            cbiCert = New ComboBoxExItem : cbiCert.Item(1) = "No Certificate" : cbiCert.ItemData = "" : arrCert.Add(cbiCert)
            For Each Cert As DictionaryEntry In Certificates
                cbiCert = New ComboBoxExItem
                cbiCert.Item(1) = Cert.Value
                cbiCert.ItemData = Cert.Value
                arrCert.Add(cbiCert)
            Next

            AddFieldDef(1, eNumFieldType.eLong, "PortNo", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(2, eNumFieldType.eText, "SSL Certificate", 280, 210, False, eNumControlType.eComboBox, arrCert)


            ' The only class here that explicitly turns the test button off.
            WantTestButton = False
        End Sub
    End Class

    Public Class cTabPaymentsInterface
        Inherits cBaseInterfaceRec

        ''' <summary>
        ''' eNone is 0 and ePosLinkServiceAPI is 1. These are stored in field 1 through the
        ''' Interface combo.
        ''' </summary>
        Enum eTabInterface
            eNone
            ePosLinkServiceAPI
        End Enum

        ''' <summary>
        ''' The values 0 to 3 pair with the captions "APP Clerk", "Frequent Clerk", "Last Clerk" and
        ''' "First Clerk" in the constructor. The captions differ from the member names, so match
        ''' them by ItemData.
        ''' </summary>
        Enum eDefaultClerk
            eAppClerk
            eMostUsedClerk
            eLastClerk
            eFirstClerk
        End Enum

        ''' <summary>
        ''' eDefault is 0, eLastTerminal is 1 and eNone is 2, stored in field 5.
        ''' </summary>
        Enum eReceiptPrinter
            eDefault
            eLastTerminal
            eNone
        End Enum

        ''' <summary>
        ''' The values 1 and 2 are separate bits held together in Flags1 (field 6). Their order
        ''' matches the arrFlag labels.
        ''' </summary>
        Enum eNumFlags
            eDisplayPaymentNotificationPrompt = 1
            eDeductStock = 2
        End Enum

        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)
        End Sub

        ''' <summary>
        ''' Converts field 1 to eTabInterface. With no record the default is eNone.
        ''' </summary>
        Public Property TabSystem() As eTabInterface
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(1)
                Else
                    Return eTabInterface.eNone
                End If
            End Get
            Set(ByVal Value As eTabInterface)
                If m_objRec IsNot Nothing Then m_objRec.LongField(1) = Value
            End Set
        End Property

        ''' <summary>
        ''' Fields 2 and 3 bound the range of tab numbers. Neither the setters nor the field
        ''' definitions check that the start is not greater than the end.
        ''' </summary>
        Public Property AllocateTabStart() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(2)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(2) = value
            End Set
        End Property
        Public Property AllocateTabEnd() As Integer
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(3)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Integer)
                If m_objRec IsNot Nothing Then m_objRec.LongField(3) = value
            End Set
        End Property


        ''' <summary>
        ''' Field 4 selects the clerk-choice rule. With no record the default is eAppClerk (0).
        ''' </summary>
        Public Property AppClerk() As eDefaultClerk
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(4)
                Else
                    Return eDefaultClerk.eAppClerk
                End If
            End Get
            Set(ByVal value As eDefaultClerk)
                If m_objRec IsNot Nothing Then m_objRec.LongField(4) = value
            End Set
        End Property

        ''' <summary>
        ''' Field 5 selects the receipt printer rule. With no record the default is eDefault (0).
        ''' </summary>
        Public Property ReceiptPrinter() As eReceiptPrinter
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(5)
                Else
                    Return eReceiptPrinter.eDefault
                End If
            End Get
            Set(ByVal value As eReceiptPrinter)
                If m_objRec IsNot Nothing Then m_objRec.LongField(5) = value
            End Set
        End Property

        ''' <summary>
        ''' The whole flag word from field 6, read as a Long. It is 0 when there is no record.
        ''' </summary>
        Public Property Flags1() As Long
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.LongField(6)
                Else
                    Return 0
                End If
            End Get
            Set(ByVal value As Long)
                If m_objRec IsNot Nothing Then m_objRec.LongField(6) = value
            End Set
        End Property

        ''' <summary>
        ''' The class's default indexer, so code can write obj(eNumFlags.eDeductStock). It passes
        ''' the stored flag word and the requested bit to BitSelected and returns that result. A
        ''' stored 3 is 1 + 2, so it contains both bits, while a stored 2 contains only the
        ''' eDeductStock bit.
        ''' </summary>
        Default Public ReadOnly Property Flag1(ByVal eFlag As eNumFlags) As Boolean
            Get
                Return BitSelected(Flags1, eFlag)
            End Get
        End Property

        ''' <summary>
        ''' Fills three lists with one reused item variable. Each entry gets a fresh ComboBoxExItem,
        ''' so the lists hold distinct items. Six fields are then registered, numbered to match the
        ''' properties above.
        ''' </summary>
        Public Sub New(objrec As cInterface)
            MyBase.New(objrec)

            Dim cbiInterface As ComboBoxExItem
            Dim arrInterface As ArrayList = New ArrayList
            Dim arrClerk As ArrayList = New ArrayList
            Dim arrReceipt As ArrayList = New ArrayList

            ' Receipt printer captions, with ItemData values 0, 1 and 2 from eReceiptPrinter.
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "Default"
            cbiInterface.ItemData = eReceiptPrinter.eDefault
            arrReceipt.Add(cbiInterface)
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "Last Terminal"
            cbiInterface.ItemData = eReceiptPrinter.eLastTerminal
            arrReceipt.Add(cbiInterface)
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "None"
            cbiInterface.ItemData = eReceiptPrinter.eNone
            arrReceipt.Add(cbiInterface)

            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "APP Clerk"
            cbiInterface.ItemData = eDefaultClerk.eAppClerk
            arrClerk.Add(cbiInterface)
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "Frequent Clerk"
            cbiInterface.ItemData = eDefaultClerk.eMostUsedClerk
            arrClerk.Add(cbiInterface)
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "Last Clerk"
            cbiInterface.ItemData = eDefaultClerk.eLastClerk
            arrClerk.Add(cbiInterface)
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "First Clerk"
            cbiInterface.ItemData = eDefaultClerk.eFirstClerk
            arrClerk.Add(cbiInterface)

            ' Interface captions. "NONE" stores 0 and "PosLinkService API" stores 1.
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "NONE"
            cbiInterface.ItemData = eTabInterface.eNone
            arrInterface.Add(cbiInterface)
            cbiInterface = New ComboBoxExItem
            cbiInterface.Item(1) = "PosLinkService API"
            cbiInterface.ItemData = eTabInterface.ePosLinkServiceAPI
            arrInterface.Add(cbiInterface)

            ' The first label belongs to bit 1 (eDisplayPaymentNotificationPrompt) and the second
            ' to bit 2 (eDeductStock). Keep this order in step with eNumFlags.
            Dim arrFlag As New ArrayList
            arrFlag.Add("Display Payment Notification Prompt")
            arrFlag.Add("Deduct Stock")

            AddFieldDef(1, eNumFieldType.eLong, "Interface", 220, 50, False, eNumControlType.eComboBox, arrInterface)
            AddFieldDef(2, eNumFieldType.eLong, "Allocate Tab Start", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(3, eNumFieldType.eLong, "Allocate Tab End", 80, 10, False, eNumControlType.eInputBox)
            AddFieldDef(4, eNumFieldType.eLong, "Clerk", 220, 50, False, eNumControlType.eComboBox, arrClerk)
            AddFieldDef(5, eNumFieldType.eLong, "Receipt Printer", 220, 50, False, eNumControlType.eComboBox, arrReceipt)
            ' Field 6 holds the flag word that Flags1 and the Flag1 indexer read.
            AddFieldDef(6, eNumFieldType.eLong, "Flag", 500, 10, False, eNumControlType.eFlagsControl, arrFlag)


        End Sub
    End Class
    Partial Public Class cEagleEyeInterface : Inherits cBaseInterfaceRec

        ''' <summary>
        ''' Delegates entirely to the base implementation, with nothing added for this interface.
        ''' </summary>
        Public Overrides Sub InitSetupScreen(objForm As Form)
            MyBase.InitSetupScreen(objForm)

        End Sub

        ''' <summary>
        ''' Reads field 1 as text and returns an empty string when there is no record. Writes are
        ''' ignored in that case.
        ''' </summary>
        Public Property URL() As String
            Get
                If m_objRec IsNot Nothing Then
                    Return m_objRec.StringField(1)
                Else
                    Return String.Empty
                End If
            End Get
            Set(ByVal Value As String)
                If m_objRec IsNot Nothing Then m_objRec.StringField(1) = Value
            End Set
        End Property

    End Class


End Class
