' Stores the detail rows of media prompt groups, where each row is one button with its text, an OK
' or Cancel type and an offset, tied to its group by PromptGroupNo. The table layout, program
' entry and index live in shared collections that the first constructor call builds and the
' overriding properties return. RenvaDexGetDataPreFetch empties the table and DecodeRenvaDexLine
' writes one row per delimited text line, so calling them in that order replaces the table's
' contents. The nested record class copies one row's button settings into plain fields.
Imports CustomControl
Public Class cMediaPrompGroupsDetail
    Inherits cRecordset

    Public Enum ePromptType
      eCloseDialogOK
      eCloseDialogCancel
   End Enum

   ''' <summary>
   ''' Plain copy of one detail row's button settings; initFromDatabase reads from whichever row the
   ''' given recordset is positioned on.
   ''' </summary>
   Public Class cMediaPrompGroupsDetailRec
      Public m_ePromptType As ePromptType
      Public m_lOffset As Long
      Public m_szButtonText As String = String.Empty


      Public Sub New()

         
      End Sub

      Public Sub initFromDatabase(ByVal objRec As cMediaPrompGroupsDetail)
         m_ePromptType = objRec.Fields("ButtonType")
         m_lOffset = objRec.Fields("ButtonOffset")
         m_szButtonText = objRec.Fields("ButtonText")
      End Sub

      Public ReadOnly Property PromptTypeDesc() As String
         Get
            ' Any stored value outside the two enum members falls through to the empty string.
            Select Case m_ePromptType
               Case ePromptType.eCloseDialogOK
                  Return "Close Dialog OK"

               Case ePromptType.eCloseDialogCancel
                  Return "Close Dialog Cancel"

            End Select

            Return String.Empty
         End Get
      End Property
   End Class

   Public Sub InitPromptTypesCombo(ByRef objCombo As ComboBoxEx)
      objCombo.Items.Clear()
      objCombo.AddCol(1, 400)

      ' Each item carries the enum value as its data, 0 for OK and 1 for Cancel, which are the
      ' values initFromDatabase expects in ButtonType.
      objCombo.Items.Add(New ComboBoxExItem("Close Dialog OK", ePromptType.eCloseDialogOK))
      objCombo.Items.Add(New ComboBoxExItem("Close Dialog Cancel", ePromptType.eCloseDialogCancel))
   End Sub


   Public Overrides Sub UpdateCache()

   End Sub

   Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cProgInfo) As Boolean
      ' Deletes every row of the table; the result is True only when Execute reports True.
      If Execute("Delete From " & TableName, True) = True Then
         Return True
      End If
      Return False
   End Function


   Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)

      ' A null or empty line writes nothing.
      If szLine Is Nothing = True OrElse szLine.Length <= 0 Then Exit Sub

      ' Fields are separated by character code 3, and a line whose part count differs from
      ' arrFields.Count is dropped whole, e.g. 5 parts against 6 fields writes no row.
      Dim arrThisLine() As String = szLine.Split(CChar(Chr(3)))
      Dim objFieldInfo As cFieldInfo
      Dim strBuff As String = String.Empty

      If arrThisLine.Length = arrFields.Count Then

         ' The ID = -1 query opens the table for writing; when it returns no row EOF is true and a
         ' new row is added, otherwise the single returned row is edited.
         If Open("Select * From " & Me.TableName & " WHERE ID = -1", False) = True Then
            If Me.RecordCount <= 1 Then
               If Me.EOF = True Then
                  AddNew()
               Else
                  Edit()
               End If
               ' Parts and field definitions are matched by position, so part i goes to field i,
               ' and a Nothing entry leaves that column unset.
               For i As Integer = 0 To arrFields.Count - 1
                  objFieldInfo = arrFields.Item(i)
                  If objFieldInfo Is Nothing = False Then
                     strBuff = arrThisLine(i)

                     Select Case objFieldInfo.Type

                        Case cFieldInfo.enumdbFieldType.DateTime
                           ' The value must be day/month/year, one space, then
                           ' hours:minutes:seconds; text without exactly one space is skipped and
                           ' the column is not written.
                           Dim arrDateTime() As String = strBuff.Split(CChar(" "))
                           If arrDateTime.Length <> 2 Then Continue For

                           Dim strDate As String = arrDateTime(0)
                           Dim strTime As String = arrDateTime(1)

                           Dim arrDate() As String = strDate.Split(CChar("/"))
                           Dim arrTime() As String = strTime.Split(CChar(":"))

                           Dim iDay As Integer
                           Dim iMonth As Integer
                           Dim iYear As Integer
                           Dim iHour As Integer
                           Dim iMinute As Integer
                           Dim iSecond As Integer
                           Dim dt As Date

                           ' A part that CInt cannot convert stays 0, and a date or time that does
                           ' not split into exactly three parts leaves all three of its numbers at
                           ' 0; whatever results is passed to MakeDate unchecked.
                           If arrDate.Length = 3 Then
                              Try
                                 iDay = CInt(arrDate(0))
                              Catch ex As Exception
                              End Try
                              Try
                                 iMonth = CInt(arrDate(1))
                              Catch ex As Exception
                              End Try
                              Try
                                 iYear = CInt(arrDate(2))
                              Catch ex As Exception
                              End Try
                           End If

                           If arrTime.Length = 3 Then
                              Try
                                 iHour = CInt(arrTime(0))
                              Catch ex As Exception
                              End Try
                              Try
                                 iMinute = CInt(arrTime(1))
                              Catch ex As Exception
                              End Try
                              Try
                                 iSecond = CInt(arrTime(2))
                              Catch ex As Exception
                              End Try
                           End If

                           dt = cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)

                           Me.Fields(objFieldInfo.FieldName) = dt

                        Case cFieldInfo.enumdbFieldType.BitField

                           ' Only the exact text "1" sets True; "0", "true" or an empty part all
                           ' give False.
                           If arrThisLine(i) = "1" Then
                              Fields(objFieldInfo.FieldName) = True
                           Else
                              Fields(objFieldInfo.FieldName) = False
                           End If

                        Case Else
                           Fields(objFieldInfo.FieldName) = strBuff

                     End Select

                  End If
               Next
               ' A single Update saves the row after every column has been set.
               Update()
            End If
         End If
         ' Close runs whether or not Open succeeded, but only for lines whose part count matched.
         Close()
      End If

   End Sub


#Region "Table Creation"
   ''' <summary>
   ''' Shared by all instances and built once, so every recordset of this table sees the same
   ''' definitions.
   ''' </summary>
   Private Shared m_FieldInfo As cCollection
   Private Shared m_CollProgramInfo As cCollection
   Private Shared m_CollIndexes As cCollection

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

   ''' <summary>
   ''' The table name is set on every instance, but the shared program, field and index collections
   ''' are filled only while they are Nothing, i.e. on the first construction in the process.
   ''' </summary>
   Public Sub New()
      TableName = "MediaPromptGroupsDetail"

      If m_CollProgramInfo Is Nothing Then
         m_CollProgramInfo = New cCollection
         AddProg(cProgramItems.enumProgramOptions.eMediaPromptGroups, "Media Prompt Groups Det", "frmMediaPromptGroups", 0, True, False, True, True, True, True, True, False, String.Empty, True, String.Empty)
      End If


      If m_FieldInfo Is Nothing Then
         m_FieldInfo = New cCollection

         AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
         AddField("PromptGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "PromptGroupNo")
         AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
         AddField("ButtonText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "ButtonText")
         AddField("ButtonType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ButtonType")
         AddField("ButtonOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "ButtonOffset")
      End If

      If m_CollIndexes Is Nothing Then
         m_CollIndexes = New cCollection
         Dim arrstrKeyfields() As String = {"PromptGroupNo"}
         AddIndex(1, arrstrKeyfields, False)
      End If
   End Sub
#End Region
End Class
