''' <summary>
''' The start-up a host program does: takes an app folder on its command line, then reads a
''' kiosk order reply there with the library's decoder.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Example <app folder>")
            Return 1
        End If
        Dim szAppPath As String = System.IO.Path.GetFullPath(args(0))
        System.IO.Directory.CreateDirectory(szAppPath)
        Console.WriteLine("App folder: " & szAppPath)
        Dim objDec As New cJSONDecoderEx("{""plu"":""12"",""qty"":2}")
        objDec.Decode()
        Console.WriteLine("PLU " & objDec.GetString("plu") & " x " & objDec.GetLong("qty"))
        Return 0
    End Function

End Module
