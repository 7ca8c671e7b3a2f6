' Stands in for the OPOS scanner control object (ProgID OPOS.Scanner): a barcode scanner with no
' laser. SimulateScan is a barcode read by the device.

Imports System.Runtime.InteropServices

Namespace Opos

    <ProgId("OPOS.Scanner")>
    Public Class OposScanner
        Inherits OposInputDevice

        Public Property ScanData() As String = String.Empty

        Public Function SimulateScan(ByVal szBarcode As String) As Boolean
            Return AddRead(New String() {szBarcode})
        End Function

        Protected Overrides Sub Deliver(ByVal arrData() As String)
            ScanData = arrData(0)
        End Sub

    End Class

End Namespace
