' Stands in for the OPOS line display control object (ProgID Opos.LineDisplay): a customer display
' of rows of text with no glass. The rows hold what the program displayed.

Imports System.Runtime.InteropServices

Namespace Opos

    <ProgId("Opos.LineDisplay")>
    Public Class OposLineDisplay
        Inherits OposDevice

        Private m_arrRows As New Dictionary(Of Integer, String)

        ''' <summary>
        ''' The text shown on a row (0 is the top one); empty for a blank row.
        ''' </summary>
        Public ReadOnly Property Row(ByVal iRow As Integer) As String
            Get
                If m_arrRows.ContainsKey(iRow) Then Return m_arrRows(iRow)
                Return String.Empty
            End Get
        End Property

        ''' <summary>
        ''' Writes the text on a row from the column given, over what the row showed there.
        ''' </summary>
        Public Function DisplayTextAt(ByVal iRow As Integer, ByVal iColumn As Integer, ByVal szData As String, ByVal iAttribute As Integer) As Integer
            Dim iRes As Integer = ReadyCode()
            If iRes = OPOS_SUCCESS Then
                Dim szRow As String = Row(iRow).PadRight(iColumn + szData.Length)
                m_arrRows(iRow) = szRow.Remove(iColumn, szData.Length).Insert(iColumn, szData)
            End If
            Return iRes
        End Function

        Public Function ClearText() As Integer
            Dim iRes As Integer = ReadyCode()
            If iRes = OPOS_SUCCESS Then m_arrRows.Clear()
            Return iRes
        End Function

    End Class

End Namespace
