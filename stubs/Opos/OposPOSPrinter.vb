' Stands in for the OPOS POS printer control object (ProgID Opos.POSPrinter): a receipt printer
' with no paper. What the program prints is kept as text, printed bitmaps by file name, and the
' bitmaps stored on the printer by number.

Imports System.Runtime.InteropServices

Namespace Opos

    <ProgId("Opos.POSPrinter")>
    Public Class OposPOSPrinter
        Inherits OposDevice

        Private m_objPrinted As New Text.StringBuilder
        Private m_arrBitmaps As New List(Of String)
        Private m_arrStored As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' Everything PrintNormal has printed, in order.
        ''' </summary>
        Public ReadOnly Property Printed() As String
            Get
                Return m_objPrinted.ToString
            End Get
        End Property

        ''' <summary>
        ''' The files PrintBitmap has printed, in order.
        ''' </summary>
        Public ReadOnly Property PrintedBitmaps() As List(Of String)
            Get
                Return m_arrBitmaps
            End Get
        End Property

        ''' <summary>
        ''' The files SetBitmap stored, by bitmap number.
        ''' </summary>
        Public ReadOnly Property StoredBitmaps() As Dictionary(Of Integer, String)
            Get
                Return m_arrStored
            End Get
        End Property

        Public Property CharacterSet() As Integer = 437
        Public Property RecLineChars() As Integer = 42

        Public ReadOnly Property CapRecBitmap() As Boolean
            Get
                Return True
            End Get
        End Property

        Public Function PrintNormal(ByVal iStation As Integer, ByVal szData As String) As Integer
            Dim iRes As Integer = ReadyCode()
            If iRes = OPOS_SUCCESS Then m_objPrinted.Append(szData)
            Return iRes
        End Function

        Public Function PrintBitmap(ByVal iStation As Integer, ByVal szFileName As String, ByVal iWidth As Integer, ByVal iAlignment As Integer) As Integer
            Dim iRes As Integer = ReadyCode()
            If iRes = OPOS_SUCCESS Then m_arrBitmaps.Add(szFileName)
            Return iRes
        End Function

        Public Function SetBitmap(ByVal iBitmapNo As Integer, ByVal iStation As Integer, ByVal szFileName As String, ByVal iWidth As Integer, ByVal iAlignment As Integer) As Integer
            Dim iRes As Integer = ReadyCode()
            If iRes = OPOS_SUCCESS Then m_arrStored(iBitmapNo) = szFileName
            Return iRes
        End Function

    End Class

End Namespace
