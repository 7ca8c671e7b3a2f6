''' <summary>
''' D45 to D49: the licence file, the unlock code, the PC ID from the MAC addresses and the stored
''' string encryption. Every licence written here binds another PC's serial or is corrupt, and
''' each one is seen refused; the encryption keys stay the first commit's placeholders.
''' </summary>
Public Class SecurityTests

    Private Const OTHER_PC As String = "0000-1111-2222-3333"

    Public Sub New()
        SecTemp.UseTempRegistry()
    End Sub

    ''' <summary>
    ''' Writes a licence as the licence server's data arrives: the fields joined by Chr(3) and
    ''' saved encrypted by the class's own SaveLicenceDataFromServer. Fields: serial, pay code,
    ''' extra code, start day, month, year, expiry day, month, year, licence no, pay code
    ''' entered, extra code entered, grace days, product, serial method, RDP seats, disabled.
    ''' </summary>
    Private Shared Function WriteLicence(ByVal szFile As String, ByVal dtStart As Date, ByVal iGrace As Integer, ByVal bExtra As Boolean, ByVal eProduct As cLicenceInfo.eProduct) As Boolean
        Dim arrFields As Object() = {OTHER_PC, "", "", dtStart.Day, dtStart.Month, dtStart.Year, 0, 0, 0, 4242, 0, If(bExtra, 1, 0),
                                     iGrace, CInt(eProduct), CInt(cLicenceInfo.eSerialNoGenMethod.eMac), 1, 0}
        Return cLicenceInfo.SaveLicenceDataFromServer(szFile, Text.Encoding.UTF8.GetBytes(String.Join(ChrW(3), arrFields)))
    End Function

    <Fact>
    Public Sub LicenceForAnotherPcLoadsButItsSerialIsRefused()
        Dim szApp As String = SecTemp.NewFolder()
        Dim szFile As String = szApp & "Licence.Lic"
        Dim objLic As New cLicenceInfo(szApp, "Licence.Lic", cLicenceInfo.eProduct.ePosLink)
        Assert.NotEqual(OTHER_PC, objLic.PcSerialNo)
        Assert.True(WriteLicence(szFile, Date.Today, 30, False, cLicenceInfo.eProduct.ePosLink))
        Assert.DoesNotContain(OTHER_PC, IO.File.ReadAllText(szFile))

        Dim objRes As cLicenceInfo.cPopulateMembersResult = objLic.PopulateMembers(szFile)
        Assert.True(objRes.m_bOK)
        Assert.False(objRes.m_bFileCorrupt)
        Assert.Equal(4242L, objLic.m_lLicenceNo)
        Assert.Equal("30 Days Left", objLic.DaysLeftString)
        Assert.True(objLic.ProductTypeMatch())
        Assert.False(objLic.SerialNoMatch(szApp))

        ' Loading again neither rebinds the file to this PC nor lets it pass.
        Dim objAgain As New cLicenceInfo(szApp, "Licence.Lic", cLicenceInfo.eProduct.ePosLink)
        Assert.True(objAgain.PopulateMembers(szFile).m_bOK)
        Assert.Equal(OTHER_PC, objAgain.SerialNoInFile)
        Assert.False(objAgain.SerialNoMatch(szApp))
    End Sub

    <Fact>
    Public Sub LicenceForAnotherProductOrPastItsGraceIsRefused()
        Dim szApp As String = SecTemp.NewFolder()
        Dim szFile As String = szApp & "Licence.Lic"
        WriteLicence(szFile, Date.Today, 30, False, cLicenceInfo.eProduct.ePosLinkKV)
        Dim objLic As New cLicenceInfo(szApp, "Licence.Lic", cLicenceInfo.eProduct.ePosLink)
        objLic.PopulateMembers(szFile)
        Assert.False(objLic.ProductTypeMatch())

        WriteLicence(szFile, Date.Today.AddDays(-100), 30, False, cLicenceInfo.eProduct.ePosLink)
        objLic.PopulateMembers(szFile)
        Assert.Equal(0L, objLic.RemainingDays)
        Assert.Equal("Enter Payment Code", objLic.DaysLeftString)

        ' An extra code adds 28 days to the grace period: 30 + 28 from 40 days ago leaves 18.
        WriteLicence(szFile, Date.Today.AddDays(-40), 30, True, cLicenceInfo.eProduct.ePosLink)
        objLic.PopulateMembers(szFile)
        Assert.Equal(18L, objLic.RemainingDays)
        Assert.False(objLic.SerialNoMatch(szApp))
    End Sub

    <Fact>
    Public Sub CorruptOrMissingLicenceIsRefused()
        Dim szApp As String = SecTemp.NewFolder()
        Dim szFile As String = szApp & "Licence.Lic"
        Dim objLic As New cLicenceInfo(szApp, "Licence.Lic", cLicenceInfo.eProduct.ePosLink)

        Dim objRes As cLicenceInfo.cPopulateMembersResult = objLic.PopulateMembers(szFile)
        Assert.False(objRes.m_bOK)
        Assert.False(objRes.m_bFileCorrupt)

        For Each szText As String In {"not a licence at all", "", DesEncryption.Encrypt("one field only", "YOUR_KEY")}
            IO.File.WriteAllText(szFile, szText)
            objRes = objLic.PopulateMembers(szFile)
            Assert.False(objRes.m_bOK)
            Assert.True(objRes.m_bFileCorrupt)
            Assert.False(objLic.SerialNoMatch(szApp))
            ' The file the code rewrites after a corrupt read is still refused.
            Assert.False(objLic.PopulateMembers(szFile).m_bOK)
            Assert.False(objLic.SerialNoMatch(szApp))
        Next
    End Sub

    <Fact>
    Public Sub UnlockCodeIsStableAndFollowsTheSerial()
        Dim objLic As New cLicenceInfo(Nothing, "Licence.Lic", cLicenceInfo.eProduct.ePosLink)
        Dim szKey As String = objLic.CreateKey("1A2B-3C4D-5E6F-7081")
        Assert.Matches("^[0-9A-Z]{5}$", szKey)
        Assert.Equal(szKey, objLic.CreateKey("1A2B3C4D5E6F7081"))
        Assert.Equal(szKey, New cLicenceInfo(Nothing, "", cLicenceInfo.eProduct.eClockOnClockOff).CreateKey("1a2b-3c4d-5e6f-7081"))
        Assert.NotEqual(szKey, objLic.CreateKey("1A2B-3C4D-5E6F-7082"))
        Assert.NotEqual(szKey, objLic.CreateKey("1A2B-3C5D-5E6F-7081"))
    End Sub

    <Fact>
    Public Sub PcIdComesFromThisPcsMacAndIsKeptInMacKeyDat()
        Dim szApp As String = SecTemp.NewFolder()
        IO.File.WriteAllText(szApp & "Licence.Lic", "")
        Dim szId As String = New cCodeFromMac(szApp).PCID
        Assert.Matches("^[0-9A-F]{4}(-[0-9A-F]{4}){3}$", szId)
        Dim arrMacs As New List(Of String)
        For Each objNic As Net.NetworkInformation.NetworkInterface In Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim szMac As String = objNic.GetPhysicalAddress().ToString()
            If szMac.Trim("0"c).Length > 0 Then arrMacs.Add((szMac & szMac).Substring(0, 16))
        Next
        Assert.Contains(szId.Replace("-", ""), arrMacs)

        Assert.DoesNotContain(szId, IO.File.ReadAllText(szApp & "MacKey.dat"))
        Assert.Equal(szId, New cCodeFromMac(szApp).PCID)
        Assert.Equal("", New cCodeFromMac(szApp).ProdID)

        ' A MacKey.dat that no longer reads gives a new ID, so a licence bound to the old one fails.
        IO.File.WriteAllText(szApp & "MacKey.dat", "tampered" & vbLf)
        IO.File.Delete(szApp & "Licence.Lic")
        Assert.NotEqual(szId, New cCodeFromMac(szApp).PCID)
    End Sub

    <Fact>
    Public Sub StoredStringsAndCardDetailsRoundTripThroughDes()
        Dim szEnc As String = DesEncryption.Encrypt("sa password", "KEY12345")
        Assert.NotEqual("sa password", szEnc)
        Assert.Equal("sa password", DesEncryption.Decrypt(szEnc, "KEY12345"))
        Assert.NotEqual("sa password", DesEncryption.Decrypt(szEnc, "OTHERKEY"))
        Dim arrEnc As Byte() = DesEncryption.Encrypt(Text.Encoding.UTF8.GetBytes("bytes"), "KEY12345")
        Assert.Equal("bytes", DesEncryption.Decrypt(Text.Encoding.UTF8.GetString(arrEnc), "KEY12345"))

        Dim objCard As New cCreditCardDetails With {.CardNumber = "4111111111111111", .CardHolderName = "A N Other",
            .StartDate = "01/20", .CardExpiryDate = "12/29", .CV2 = "123", .IssueNo = 2, .Token = "tok-9", .AuthVal = 12.5, .EftType = 3}
        Dim szStored As String = objCard.EncodedString
        Assert.DoesNotContain("4111", szStored)
        Dim objBack As New cCreditCardDetails()
        objBack.DedcodeString(szStored)
        Assert.Equal({"4111111111111111", "A N Other", "01/20", "12/29", "123", "tok-9"},
                     {objBack.CardNumber, objBack.CardHolderName, objBack.StartDate, objBack.CardExpiryDate, objBack.CV2, objBack.Token})
        Assert.Equal(2, objBack.IssueNo)
        Assert.Equal(12.5, objBack.AuthVal)
        Assert.Equal(3, objBack.EftType)
    End Sub

    <Fact>
    Public Sub TripleDesRefusesItsPlaceholderKey()
        ' The first commit's key is a placeholder that is not Base64, so the constructor throws
        ' rather than encrypting with some other key.
        Assert.Throws(Of FormatException)(Function() New TripleDesEncryption())
    End Sub

End Class

''' <summary>
''' Temporary folders for the security and utility tests, and Mono's machine registry pointed at
''' one of them before any test reads it.
''' </summary>
Friend Module SecTemp

    Public Function NewFolder() As String
        Dim szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "epossec-" & Guid.NewGuid().ToString("N")) & "/"
        IO.Directory.CreateDirectory(szPath)
        Return szPath
    End Function

    Public Sub UseTempRegistry()
        If Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") Is Nothing Then
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", NewFolder())
        End If
    End Sub

End Module
