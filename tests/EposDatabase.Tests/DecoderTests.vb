''' <summary>
''' The JSON and XML decoders that the kiosk, order and EFT code read their replies with.
''' </summary>
Public Class DecoderTests

    <Fact>
    Public Sub JsonDecoderWalksRecordsOfRepeatedFields()
        Dim objDec As New cJSONDecoderEx("{""items"":[{""plu"":""12"",""qty"":2,""paid"":true},{""plu"":""15"",""qty"":1,""paid"":false}]}")
        Assert.True(objDec.Decode())
        Assert.Equal(2, objDec("plu"))
        Assert.Equal("12", objDec.GetString("plu"))
        Assert.Equal(2L, objDec.GetLong("qty"))
        Assert.True(objDec.GetBoolean("paid"))
        objDec.MoveNext()
        Assert.Equal("15", objDec.GetString("plu"))
        Assert.False(objDec.GetBoolean("paid"))
        objDec.MoveNext()
        Assert.True(objDec.EOF)
    End Sub

    <Fact>
    Public Sub JsonDecoderWithFieldsStartsARecordAtTheFirstField()
        Dim objDec As New cJSONDecoderEx("{""a"":[{""id"":""1"",""name"":""Tea""},{""id"":""2"",""name"":""Cake""}]}")
        objDec.AddField("id")
        objDec.AddField("name")
        objDec.DecodeWithFields()
        Assert.Equal(2, objDec.RecordCount)
        Assert.Null(objDec.GetRecord(5))
    End Sub

    <Fact>
    Public Sub XmlDecoderFlattensPathsAndReportsBadXml()
        Dim objDec As New cSimpleXmlDecoder()
        Assert.False(objDec.Decode("<r><b x=""1"">t</b><b>u</b></r>").m_bError)
        Assert.Equal("t", objDec.GetString("\b", 0))
        Assert.Equal("u", objDec.GetString("\b\", 1))
        Assert.Equal("1", objDec.GetString("\b\x", 0))
        Assert.Equal("", objDec.GetString("\b", 7))
        Assert.True(objDec.Decode("<r><b></r>").m_bError)
    End Sub

End Class
