' Stands in for the barcode scanner maker's driver wrapper (assembly HoneywellDriver), which no
' package registry serves. There is no scanner here: the stand-in keeps the open / scanning state
' that cKeyboardInput drives (InitScanner, ScanBarcode, CancelScanBarcode, CloseScanner, InScan)
' and raises OnScanBarcode with a barcode handed to it through SimulateScan.

Namespace HoneywellDriver

    ''' <summary>
    ''' One scanner. A scan runs from ScanBarcode until a barcode arrives, CancelScanBarcode is
    ''' called or the scanner is closed.
    ''' </summary>
    Public Class cHoneywellDriver

        ''' <summary>
        ''' Carries the barcode text of one scan.
        ''' </summary>
        Public Class ScanEventArgs
            Inherits EventArgs

            Private m_szBarCode As String

            Public Sub New(ByVal szBarCode As String)
                m_szBarCode = szBarCode
            End Sub

            Public ReadOnly Property BarCode() As String
                Get
                    If m_szBarCode Is Nothing Then
                        Return String.Empty
                    End If
                    Return m_szBarCode
                End Get
            End Property
        End Class

        Public Event OnScanBarcode(ByVal sender As Object, ByVal e As ScanEventArgs)

        Private m_bOpen As Boolean = False
        Private m_bInScan As Boolean = False

        ''' <summary>
        ''' Opens the scanner. True when it is ready to scan.
        ''' </summary>
        Public Function InitScanner() As Boolean
            m_bOpen = True
            m_bInScan = False
            Return m_bOpen
        End Function

        ''' <summary>
        ''' Starts a scan on an open scanner that is not already scanning.
        ''' </summary>
        Public Sub ScanBarcode()
            If m_bOpen Then
                m_bInScan = True
            End If
        End Sub

        Public Sub CancelScanBarcode()
            m_bInScan = False
        End Sub

        Public Sub CloseScanner()
            m_bInScan = False
            m_bOpen = False
        End Sub

        Public ReadOnly Property InScan() As Boolean
            Get
                Return m_bInScan
            End Get
        End Property

        Public ReadOnly Property IsOpen() As Boolean
            Get
                Return m_bOpen
            End Get
        End Property

        ''' <summary>
        ''' Hands the scanner a barcode as if it had been read. Like a real read it ends the scan in
        ''' progress and raises OnScanBarcode; a closed scanner reads nothing and returns False.
        ''' </summary>
        Public Function SimulateScan(ByVal szBarCode As String) As Boolean
            If m_bOpen = False Then
                Return False
            End If
            m_bInScan = False
            RaiseEvent OnScanBarcode(Me, New ScanEventArgs(szBarCode))
            Return True
        End Function

    End Class

End Namespace
