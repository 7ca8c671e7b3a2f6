''' <summary>
''' Keeps a set of PLU numbers for one group number, held as Long keys in a hashtable so lookups go
''' by key and each PLU is stored only once.
''' </summary>
Public Class cCountDownGroupRec
    Private m_arrPlus As Hashtable
    Private m_lGroupNo As Long

    Public ReadOnly Property GetPlus As Hashtable
        Get
            Return m_arrPlus
        End Get
    End Property

    Public Function HasPLU(ByVal lPluNo As Long) As Boolean
        Dim bReturn As Boolean
        If m_arrPlus.ContainsKey(lPluNo) Then
            bReturn = True
        Else
            bReturn = False
        End If
        Return bReturn
    End Function

    ''' <summary>
    ''' Adding a PLU that is already present does nothing, and removing an absent one does nothing,
    ''' so callers need not check first.
    ''' </summary>
    Public Sub AddPLU(ByVal lPlu As Long)
        If m_arrPlus.ContainsKey(lPlu) = False Then
            m_arrPlus.Add(lPlu, lPlu)
        End If
    End Sub

    Public Sub RemovePLU(ByVal lPlu As Long)
        If m_arrPlus.ContainsKey(lPlu) Then
            m_arrPlus.Remove(lPlu)
        End If
    End Sub

    Public Sub New(ByVal lGroupNo As Long)
        m_arrPlus = New Hashtable
        m_lGroupNo = lGroupNo
    End Sub
End Class
