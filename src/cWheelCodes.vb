Option Strict On
Option Explicit On
Imports System

''' <summary>
''' Holds one 16-character pattern and five integers, set together by AddPattern and read back by
''' index.
''' </summary>
Public Class cWheelCodes

    Private m_arrPattern() As Char
    Private ReadOnly m_arrBits() As Integer

    Public ReadOnly Property GetChar(ByVal lbit As Integer) As Char
        Get
            Return m_arrPattern(lbit)
        End Get
    End Property

    ''' <summary>
    ''' Valid indexes are 0 to 4, matching the five values AddPattern stores.
    ''' </summary>
    Default Public ReadOnly Property GetBit(ByVal lBit As Integer) As Integer
        Get
            Return m_arrBits(lBit)
        End Get
    End Property

    Public Sub AddPattern(ByVal szPattern As String, ByVal iBit1 As Integer, ByVal iBit2 As Integer, ByVal iBit3 As Integer, ByVal iBit4 As Integer, ByVal iBit5 As Integer)
        ' Shorter patterns are left-padded with '0'. PadLeft leaves longer ones unchanged, so they
        ' keep their full length.
        If szPattern.Length <> 16 Then
            szPattern = szPattern.PadLeft(16, "0"c)
        End If

        m_arrPattern = szPattern.ToCharArray

        m_arrBits(0) = iBit1
        m_arrBits(1) = iBit2
        m_arrBits(2) = iBit3
        m_arrBits(3) = iBit4
        m_arrBits(4) = iBit5

    End Sub


    Public Sub New()
        ' ReDim with upper bound 4 allocates the five slots AddPattern fills.
        ReDim m_arrBits(4)
    End Sub

End Class
