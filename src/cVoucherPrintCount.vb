''' <summary>
''' Keeps one print-counter row per voucher number in the VoucherPrintCount table and hands out
''' counter values through the shared NextCount function. The constructor registers the table's
''' three fields once in shared collections, which every instance then reports through the
''' overridden properties. NextCount opens a fresh record set per call and either reads the counter
''' or adds to it, inserting the row on first use, all inside one process-wide lock.
''' </summary>
Public Class cVoucherPrintCount
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' Shared by all calls, so two threads in this process cannot read and update the same counter
    ''' at once.
    ''' </summary>
    Private Shared m_objLock As New Object

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return (m_CollIndexes)
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return (m_CollProgramInfo)
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return (m_FieldInfo)
        End Get
    End Property

    Public Sub New()
        TableName = "VoucherPrintCount"

        ' Only the first instance builds the shared field list; later instances reuse it.
        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)       'ID
            AddField("VoucherNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("Counter", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
        End If
    End Sub


    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' An iIncBy of 0 only reads the counter, giving 0 when there is no row. Otherwise iIncBy is
    ''' added, e.g. a stored 3 plus 1 stores and returns 4, and a missing row is inserted with
    ''' Counter equal to iIncBy. The function returns 0 when the open fails.
    ''' </summary>
    Public Shared Function NextCount(ByVal lVoucherNo As Long, ByVal iIncBy As Integer) As Long
        Dim lNextNo As Long = 0

        SyncLock m_objLock
            Dim myVoucherPrintCount As New cVoucherPrintCount
            Try
                If (iIncBy = 0) Then
                    ' A request to retrieve the current value without updating it.
                    If myVoucherPrintCount.Open("Select * From " & myVoucherPrintCount.TableName & " Where VoucherNo=" & lVoucherNo, False) AndAlso (myVoucherPrintCount.EOF = False) Then
                        lNextNo = myVoucherPrintCount.LongValue("Counter")
                    End If
                    myVoucherPrintCount.Close()
                Else
                    If (myVoucherPrintCount.Open("Select * From " & myVoucherPrintCount.TableName & " Where VoucherNo=" & lVoucherNo, False) = True) Then
                        If (myVoucherPrintCount.EOF = False) Then
                            myVoucherPrintCount.Edit()
                            lNextNo = CLng(myVoucherPrintCount.LongValue("Counter")) + iIncBy
                            myVoucherPrintCount.Fields("Counter", Nothing) += iIncBy
                        Else
                            myVoucherPrintCount.AddNew()
                            lNextNo = iIncBy
                            myVoucherPrintCount.Fields("VoucherNo", Nothing) = lVoucherNo
                            myVoucherPrintCount.Fields("Counter", Nothing) = iIncBy
                        End If
                        myVoucherPrintCount.Update()
                    End If
                    myVoucherPrintCount.Close()

                    ' Once the new value comes within 2 of Long.MaxValue, the stored counter is
                    ' reset to iIncBy, though this call still returns the large value.
                    If (lNextNo > (Long.MaxValue - 2)) Then
                        If (myVoucherPrintCount.Open("Select * From " & myVoucherPrintCount.TableName & " Where VoucherNo=" & lVoucherNo, False) = True) AndAlso (myVoucherPrintCount.EOF = False) Then
                            myVoucherPrintCount.Edit()
                            myVoucherPrintCount.Fields("Counter", Nothing) = iIncBy
                            myVoucherPrintCount.Update()
                        End If
                        myVoucherPrintCount.Close()
                    End If
                End If

                ' Cleared after the normal closes, so the Finally block closes the record set only
                ' when an exception skipped them.
                myVoucherPrintCount = Nothing
            Finally
                If (myVoucherPrintCount IsNot Nothing) Then myVoucherPrintCount.Close()
            End Try
        End SyncLock

        Return (lNextNo)
    End Function

End Class
