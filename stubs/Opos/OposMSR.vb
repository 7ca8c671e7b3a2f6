' Stands in for the OPOS magnetic stripe reader control object (ProgID Opos.MSR): a card reader
' with no head. SimulateSwipe is a card swiped through it.

Imports System.Runtime.InteropServices

Namespace Opos

    <ProgId("Opos.MSR")>
    Public Class OposMSR
        Inherits OposInputDevice

        Public Property ParseDecodeData() As Boolean
        Public Property Track1Data() As String = String.Empty
        Public Property Track2Data() As String = String.Empty
        Public Property Track3Data() As String = String.Empty

        Public Function SimulateSwipe(ByVal szTrack1 As String, ByVal szTrack2 As String, ByVal szTrack3 As String) As Boolean
            Return AddRead(New String() {szTrack1, szTrack2, szTrack3})
        End Function

        Protected Overrides Sub Deliver(ByVal arrData() As String)
            Track1Data = arrData(0)
            Track2Data = arrData(1)
            Track3Data = arrData(2)
        End Sub

    End Class

End Namespace
