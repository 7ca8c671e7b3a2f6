''' <summary>
''' The ASCII control characters that separate fields in the till's packets and stored lines.
''' </summary>
Public Class ASCII
    Public Const STX As Char = ChrW(2)
    Public Const ETX As Char = ChrW(3)
    Public Const US As Char = ChrW(31)
End Class
