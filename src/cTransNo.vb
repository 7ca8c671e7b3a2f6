''' <summary>
''' Keeps the transaction number counter in the first row of the TransNo table, whose LastDay and
''' NextNo fields are defined once and shared by all instances. NextTransNo returns the stored
''' NextNo and writes back NextNo + 1, or 1 when NextNo equals Long.MaxValue. On an empty table it
''' inserts a row holding NextNo 2 and returns 1. It returns 0 if Open fails or anything throws.
''' ResetTransNo does nothing when the TransactionNumberDoesNotReset option is set. Otherwise it
''' sets NextNo back to 1 and LastDay to today's day of the month, and leaves an empty table
''' untouched. Both hold the same shared lock, so in-process callers never read the same number
''' twice.
''' </summary>
Public Class cTransNo
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_objLock As New Object

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return m_CollProgramInfo
        End Get
    End Property

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    Public Sub New()

        Me.TableName = "TransNo"

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("LastDay", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("NextNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)

        End If

        If m_CollIndexes Is Nothing Then

            m_CollIndexes = New cCollection
            Dim szFields() As String = {"LastDay"}
            Me.AddIndex(1, szFields, False)

        End If

    End Sub

    Public Overrides Sub UpdateCache()

    End Sub

    Public Shared Sub ResetTransNo()

        If cGlobalFlags.GetOption(cGlobalFlags.eFlagOptions.TransactionNumberDoesNotReset) = False Then

            SyncLock m_objLock

                Dim objTransNo As cTransNo = Nothing
                Try

                    objTransNo = New cTransNo
                    If objTransNo.Open("Select * From " & objTransNo.TableName, False) = True Then
                        If objTransNo.EOF = False Then
                            objTransNo.Edit()
                            objTransNo.Fields("NextNo", Nothing) = 1
                            objTransNo.Fields("LastDay", Nothing) = Now.Day
                            objTransNo.Update()
                        End If
                    End If
                    objTransNo.Close()
                    objTransNo = Nothing

                Catch ex As Exception

                    If objTransNo IsNot Nothing Then
                        Try
                            objTransNo.Close()
                        Catch
                        End Try
                    End If

                End Try

            End SyncLock

        End If

    End Sub

    Public Shared Function NextTransNo() As Long

        Dim lRet As Long = 0

        SyncLock m_objLock

            Dim objTransNo As cTransNo = Nothing
            Try

                objTransNo = New cTransNo
                If objTransNo.Open("Select * From " & objTransNo.TableName, False) = True Then
                    If objTransNo.EOF = False Then
                        objTransNo.Edit()
                        lRet = objTransNo.Fields("NextNo", Nothing)
                        If lRet = Long.MaxValue Then
                            objTransNo.Fields("NextNo", Nothing) = 1
                        Else
                            objTransNo.Fields("NextNo", Nothing) = objTransNo.Fields("NextNo", Nothing) + 1
                        End If
                    Else
                        objTransNo.AddNew()
                        lRet = 1
                        objTransNo.Fields("LastDay", Nothing) = Now.Day
                        objTransNo.Fields("NextNo", Nothing) = 2
                    End If
                    objTransNo.Update()
                End If
                objTransNo.Close()
                objTransNo = Nothing

            Catch ex As Exception

                lRet = 0
                If objTransNo IsNot Nothing Then
                    Try
                        objTransNo.Close()
                    Catch
                    End Try
                End If

            End Try

        End SyncLock

        Return lRet

    End Function
End Class
