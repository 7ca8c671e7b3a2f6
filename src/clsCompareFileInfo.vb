''' <summary>
''' Orders FileInfo entries by their last write time, for Array.Sort in cUtilities.GetFiles.
''' Files written at the same moment compare as equal.
''' </summary>
Public Class clsCompareFileInfo
    Implements IComparer

    Public Enum eSortOrder
        eOldestFirst = 0
        eLatestFirst = 1
    End Enum

    Private m_eSortOrder As eSortOrder = eSortOrder.eOldestFirst

    Public Property SortOrder() As eSortOrder
        Get
            Return m_eSortOrder
        End Get
        Set(ByVal Value As eSortOrder)
            m_eSortOrder = Value
        End Set
    End Property

    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
        If Not (TypeOf x Is System.IO.FileInfo And TypeOf y Is System.IO.FileInfo) Then
            Throw New ArgumentException("Objects to compare must be of type 'FileInfo'")
        End If

        Dim objX As System.IO.FileInfo = CType(x, System.IO.FileInfo)
        Dim objY As System.IO.FileInfo = CType(y, System.IO.FileInfo)

        If m_eSortOrder = eSortOrder.eLatestFirst Then
            Return objY.LastWriteTime.CompareTo(objX.LastWriteTime)
        End If
        Return objX.LastWriteTime.CompareTo(objY.LastWriteTime)
    End Function

End Class
