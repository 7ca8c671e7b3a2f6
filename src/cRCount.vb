''' <summary>
''' One-row table holding the next running count stamped on a sale's journal lines (RCount).
''' Unlike the transaction number it never resets.
''' </summary>
Public Class cRCount
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    ''' <summary>
    ''' Serialises read-increment-write between threads of this process.
    ''' </summary>
    Private Shared m_objLock As New Object

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()
        Me.TableName = "RCount"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("NextNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If
    End Sub

    ''' <summary>
    ''' Returns the stored number and stores the one after it; the first call creates the row and
    ''' returns 1. Gives 0 when the table cannot be read.
    ''' </summary>
    Public Shared Function NextRCount() As Long
        Dim lRet As Long = 0

        SyncLock m_objLock
            Try
                Dim objRCount As New cRCount
                If objRCount.Open("Select * From " & objRCount.TableName, False) Then
                    If objRCount.EOF Then
                        objRCount.AddNew()
                        lRet = 1
                    Else
                        objRCount.Edit()
                        lRet = objRCount.LongValue("NextNo")
                    End If
                    objRCount.Fields("NextNo", Nothing) = lRet + 1
                    objRCount.Update()
                End If
                objRCount.Close()
            Catch ex As Exception

            End Try
        End SyncLock

        Return lRet
    End Function

End Class
