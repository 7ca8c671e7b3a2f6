' Wraps the BatchReportsDet table, which holds the detail lines of each batch report keyed by
' ReportNo and ReportSeq. The first instance builds the field, program and index collections,
' which are Shared, and every later instance returns the same ones through the overridden
' properties. An import runs in two steps. RenvaDexGetDataPreFetch first empties the table, then
' DecodeRenvaDexLine is called once per incoming line and writes it as a row. The pieces of a line
' are matched to arrFields by position, with date-time and bit fields converted on the way.
' initCustomOperatorCombo is separate from the import and fills a combo with seven operator
' choices valued 0 to 6.
Imports CustomControl
Public Class cBatchReportsDet
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance of the class; filled once by the first constructor call and handed
    ''' out by FieldInfo.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection


    ''' <summary>
    ''' Returns the Shared index collection, which the constructor has always filled by the time any
    ''' instance can read it.
    ''' </summary>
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
    ''' Empty override, so calling it on this table has no effect.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub
    ''' <summary>
    ''' Deletes every row so that the lines DecodeRenvaDexLine writes next replace the table's
    ''' contents instead of adding to them. objProgInfo is not used, and the result is simply
    ''' whether Execute succeeded.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If Execute("Delete From " & TableName, True) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Writes one incoming line as a row. Piece i of the Chr(3)-split line goes to entry i of
    ''' arrFields. A line that is Nothing or empty is ignored, and so is one whose piece count
    ''' differs from arrFields.Count.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As System.Collections.ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        Dim arrStock() As String

        If szLine IsNot Nothing Then
            If szLine.Length > 0 Then
                ' A trailing separator adds an extra empty piece, and that extra piece makes the
                ' count check below reject the line.
                arrStock = szLine.Split(Chr(3))
                Dim szPLU As String = String.Empty
                Dim i As Integer
                Dim szData As String
                Dim fld As cFieldInfo
                Dim strDateParts() As String
                Dim strTimeValue As String, strTimeParts() As String
                Dim strDateValue As String, strDateValueParts() As String
                Dim lHour As Integer, lMin As Integer, lSec As Integer
                Dim lYear As Integer, lMonth As Integer, lDay As Integer
                Dim dat As Date

                ' Example: with 17 entries in arrFields, a line holding 16 separators splits into
                ' 17 pieces and is written; one holding 17 separators gives 18 pieces and is
                ' dropped without any error.
                If arrStock.Length = arrFields.Count Then
                    ' When no row has ID -1, EOF is true and AddNew starts a fresh row, so each
                    ' accepted line normally becomes a new record. A single matching row would be
                    ' edited instead, and more than one skips the write entirely.
                    If Open("Select * From " & TableName & " WHERE ID = -1", False) Then
                        If RecordCount <= 1 Then
                            If Me.EOF Then
                                AddNew()
                            Else
                                Edit()
                            End If

                            For i = 0 To arrFields.Count - 1
                                fld = DirectCast(arrFields.Item(i), cFieldInfo)
                                ' A Nothing entry in arrFields skips its piece, but the piece
                                ' still takes up its position, so the later pieces stay aligned.
                                If fld IsNot Nothing Then
                                    szData = arrStock(i)
                                    Select Case fld.Type
                                        Case cFieldInfo.enumdbFieldType.DateTime
                                            ' The value must be a date and a time separated by
                                            ' exactly one space; any other shape skips the field
                                            ' and leaves it unset.
                                            strDateParts = szData.Split(" "c)

                                            If strDateParts.Length <> 2 Then
                                                Continue For
                                            End If

                                            strDateValue = strDateParts(0)
                                            strTimeValue = strDateParts(1)

                                            ' The date parts are read in year/month/day order and
                                            ' the time parts in hour:minute:second order.
                                            strDateValueParts = strDateValue.Split("/"c)
                                            strTimeParts = strTimeValue.Split(":"c)

                                            ' A part that fails to parse skips the field and
                                            ' leaves it unset. A date or time without exactly
                                            ' three parts keeps its previous value. That is 0,
                                            ' or the value from an earlier date-time field on
                                            ' the same line, because these locals are shared
                                            ' by all fields in the call.
                                            If strDateValueParts.Length = 3 Then
                                                Try
                                                    lYear = CInt(strDateValueParts(0))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try

                                                Try
                                                    lMonth = CInt(strDateValueParts(1))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try

                                                Try
                                                    lDay = CInt(strDateValueParts(2))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            If strTimeParts.Length = 3 Then
                                                Try
                                                    lHour = CInt(strTimeParts(0))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try

                                                Try
                                                    lMin = CInt(strTimeParts(1))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try

                                                Try
                                                    lSec = CInt(strTimeParts(2))
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            ' MakeDate takes its arguments as day, month, year, so
                                            ' the year read first from the text is passed third.
                                            dat = cUtilities.MakeDate(lDay, lMonth, lYear, lHour, lMin, lSec)
                                            Me.Fields(fld.FieldName) = dat
                                        ' Only the exact text "1" gives True; "0", an empty piece,
                                        ' "true" or " 1" all store False.
                                        Case cFieldInfo.enumdbFieldType.BitField
                                            If arrStock(i) = "1" Then
                                                'True
                                                Fields(fld.FieldName) = True
                                            Else
                                                Fields(fld.FieldName) = False
                                            End If
                                        ' Numeric and text fields get the raw piece text, and any
                                        ' conversion is left to the Fields assignment.
                                        Case Else
                                            Fields(fld.FieldName) = szData
                                    End Select
                                End If
                            Next i

                            ' Commits the added or edited row; it is reached only when the
                            ' RecordCount check passed.
                            Update()
                        End If
                    End If
                    ' Runs whenever the piece count matched, including after a failed Open or a
                    ' skipped write.
                    Close()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets the table name and then fills the Shared collections. Each block runs only while its
    ''' collection is still Nothing, so only the first instance builds them.
    ''' </summary>
    Public Sub New()

        MyBase.New()
        Me.TableName = "BatchReportsDet"


        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            'New
            'ReportNo
            'ReportSeq
            'ReportDesc
            'ReportType
            'ReportOffset
            'ReportSubOffset
            'ReportSubOffset2
            'ShowTotal
            'ShowPercent
            Me.AddProg(cProgramItems.enumProgramOptions.eBatchReports, "Batch Reports", "frmBatchReports", 0, True, True, True, True, True, True, True, False, String.Empty, True, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            ' Seventeen fields are registered, starting with the key ID; every bit field is given
            ' a width of 1.
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("ReportNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "ReportNo")
            Me.AddField("ReportSeq", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReportSeq")
            Me.AddField("ReportDesc", cFieldInfo.enumdbFieldType.nVarCharField, 0, 35, False, "ReportDesc")
            Me.AddField("ReportType", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReportType")
            Me.AddField("ReportOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReportOffset")
            Me.AddField("ReportSubOffset", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReportSubOffset")
            Me.AddField("ReportSubOffset2", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "ReportSubOffset2")
            Me.AddField("ShowTotal", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ShowTotal")
            Me.AddField("ShowPercent", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "ShowPercent")
            Me.AddField("CustomOperator", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CustomOperator")
            Me.AddField("CustomTotalizer", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, "CustomTotalizer")
            Me.AddField("HideSection", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "HideSection")
            Me.AddField("MultiSelectOffset1", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "MultiSelectOffset1")
            Me.AddField("MultiSelectOffset2", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "MultiSelectOffset2")
            Me.AddField("MultiSelectOffset3", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "MultiSelectOffset3")
            Me.AddField("HideQty", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "HideQty")

        End If

        ' Index 1 sorts by ReportNo and then ReportSeq within each report.
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Fields(1) declares two elements, 0 and 1, and this local hides the Fields property
            ' inside this block.
            Dim Fields(1) As String
            Fields(0) = "ReportNo"
            Fields(1) = "ReportSeq"
            AddIndex(1, Fields, False)
        End If

    End Sub

    ''' <summary>
    ''' Clears the combo, sets a single column of width 600 and adds seven items. The value of each
    ''' item is its code: 0 for "None", then 1 to 6 for the add and subtract choices on QtyVal, Val
    ''' and Qty.
    ''' </summary>
    Public Sub initCustomOperatorCombo(ByRef objCombo As ComboBoxEx)
        With objCombo
            .Items.Clear()
            .AddCol(1, 600)
        End With

        Dim itm As ComboBoxExItem

        itm = New ComboBoxExItem("None", 0)
        objCombo.Items.Add(itm)

        itm = New ComboBoxExItem("Add QtyVal To", 1)
        objCombo.Items.Add(itm)

        itm = New ComboBoxExItem("Subtract QtyVal From", 2)
        objCombo.Items.Add(itm)

        itm = New ComboBoxExItem("Add Val To", 3)
        objCombo.Items.Add(itm)

        itm = New ComboBoxExItem("Subtract Val From", 4)
        objCombo.Items.Add(itm)

        itm = New ComboBoxExItem("Add Qty To", 5)
        objCombo.Items.Add(itm)

        itm = New ComboBoxExItem("Subtract Qty From", 6)
        objCombo.Items.Add(itm)

    End Sub

End Class
