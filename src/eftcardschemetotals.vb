''' <summary>
''' Keeps running count and value totals per card scheme in the EFTCardSchemeTotals table and turns
''' them into delimited text lines. cEFTCardSchemeTotals adds each payment to its scheme's row
''' through UpdateTotals and writes all rows to a back-office file. cEFTCardSchemeTotalsRec carries
''' one row and builds or parses the line format. Fields are separated by ChrW(31), with record type
''' 76 in position 0, then scheme, count and value, and a trailing delimiter.
''' </summary>
Public Class cEFTCardSchemeTotalsRec
    Private m_szCardScheme As String
    Private m_iTotalCount As Integer
    Private m_dTotalValue As Double

    Public Sub New()

    End Sub
    Public Sub InitFromDataBase(objRec As cRecordset)
        m_szCardScheme = objRec.StringValue("CardScheme")
        m_iTotalCount = objRec.IntValue("TotalCount")
        m_dTotalValue = objRec.DoubleValue("TotalValue")
    End Sub
    Public Property CardScheme() As String
        Get
            If m_szCardScheme Is Nothing Then Return String.Empty
            Return m_szCardScheme
        End Get
        Set(ByVal Value As String)
            m_szCardScheme = Value
        End Set
    End Property
    Public Property TotalCount() As Integer
        Get
            Return m_iTotalCount
        End Get
        Set(ByVal Value As Integer)
            m_iTotalCount = Value
        End Set
    End Property
    Public Property TotalValue() As Double
        Get
            Return m_dTotalValue
        End Get
        Set(ByVal Value As Double)
            m_dTotalValue = Value
        End Set
    End Property
    ''' <summary>
    ''' Expects the array from splitting a type-76 line: index 0 is the record type and is ignored.
    ''' For example, "76␟Visa␟3␟12.5␟" splits to "76", "Visa", "3", "12.5" and "", so index 3 gives
    ''' 12.5.
    ''' </summary>
    Public Sub InitFromReportTotalsString(ByVal arrbits() As String)
        CardScheme = arrbits(1)
        TotalCount = CInt(arrbits(2))
        TotalValue = CDbl(arrbits(3))
    End Sub
    ''' <summary>
    ''' Produces the same line as BackOfficeReplyString and the rows written by
    ''' CreateBackOfficeFile.
    ''' </summary>
    Public ReadOnly Property ReportTotalsString() As String
        Get
            Dim szDelim As String = ChrW(31)
            Dim S As String = CStr(76) & szDelim
            S &= CardScheme & szDelim
            S &= TotalCount & szDelim
            S &= TotalValue & szDelim
            Return S
        End Get
    End Property
    Public Function BackOfficeReplyString() As String
        Dim szDelim As String = ChrW(31)
        Dim S As String = CStr(76) & szDelim
        S &= CardScheme & szDelim
        S &= TotalCount & szDelim
        S &= TotalValue & szDelim
        Return S
    End Function

    ''' <summary>
    ''' The count and value are assigned from strings and converted implicitly, so a non-numeric
    ''' field throws, as does a line with fewer than four fields.
    ''' </summary>
    Public Sub DecodeBackOfficeReplyString(ByVal szData As String)
        Dim arrbits() As String
        arrbits = szData.Split(ChrW(31))

        Dim cnt As Integer = 1
        Me.CardScheme = arrbits(cnt)
        cnt += 1
        Me.TotalCount = arrbits(cnt)
        cnt += 1
        Me.TotalValue = arrbits(cnt)
    End Sub
End Class

Public Class cEFTCardSchemeTotals
    Inherits cRecordset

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
    ''' Scheme totals are never held in memory, so there is nothing to refresh.
    ''' </summary>
    Public Overrides Sub UpdateCache()
    End Sub
    Public Sub New()
        Me.TableName = "EFTCardSchemeTotals"

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()

            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty) 'Key Field    
            Me.AddField("CardScheme", cFieldInfo.enumdbFieldType.StringField, 0, 100, False, String.Empty)
            Me.AddField("TotalCount", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("TotalValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
        End If
        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection
            ' Index 1 on CardScheme matches UpdateTotals, which keeps one row per scheme.
            Dim szKeyFields() As String = {"CardScheme"}
            Me.AddIndex(1, szKeyFields, False)
        End If

    End Sub

    ''' <summary>
    ''' Adds iQty and dVal to the scheme's row, creating the row if none exists, and returns the
    ''' result of Update, or False if the query could not be opened.
    ''' </summary>
    Public Function UpdateTotals(szCardScheme As String, iQty As Integer, dVal As Double) As Boolean
        Dim bResult As Boolean = False

        ' Single quotes are doubled so the scheme name stays inside the SQL string literal.
        If Me.Open("Select * From EFTCardSchemeTotals Where CardScheme='" & Replace(szCardScheme, "'", "''") & "'", False) Then

            ' Edit keeps the stored totals to add to, while AddNew starts a fresh row holding only
            ' the scheme name.
            If Me.EOF = False Then
                Me.Edit()
            Else
                Me.AddNew()
                Me.Fields("CardScheme") = szCardScheme
            End If
            Dim iCount As Integer
            Dim dValue As Double

            iCount = Me.IntValue("TotalCount")
            dValue = Me.DoubleValue("TotalValue")

            iCount += iQty
            dValue += dVal
            ' Rounding to 2 places matches the field's two decimals and removes binary drift; for
            ' example 10.1 + 0.2 gives 10.299999999999999, which is stored as 10.3.
            dValue = Math.Round(dValue, 2)

            Me.Fields("TotalCount") = iCount
            Me.Fields("TotalValue") = dValue
            bResult = Me.Update()
        End If
        Me.Close()
        Return bResult

    End Function

    ''' <summary>
    ''' Writes a header line, then one line per scheme total. Returns the number of total rows
    ''' written, not counting the header.
    ''' </summary>
    Public Function CreateBackOfficeFile(cThisEcr As cECRRec, objFs As System.IO.StreamWriter) As Long
        Dim bu As New System.Text.StringBuilder
        Dim lTotalCount As Long = 0
        Dim objRec As cEFTCardSchemeTotalsRec

        Try
            Dim dtNow As DateTime = System.DateTime.Now
            ' The header is record type 0 with the ECR number, description, date and short time; a
            ' failure writing it is ignored and the totals are still written.
            objFs.WriteLine("0" & ChrW(31) & cThisEcr.EcrNo & ChrW(31) & cThisEcr.Description & ChrW(31) & cUtilities.FormatDateString(dtNow, False, "/") & ChrW(31) & dtNow.ToShortTimeString)

        Catch ex As Exception

        End Try
        objRec = New cEFTCardSchemeTotalsRec
        If Me.Find("", True) Then
            While Me.EOF = False
                objRec.InitFromDataBase(Me)
                ' The builder is emptied and reused for each row; the line matches
                ' ReportTotalsString.
                bu.Remove(0, bu.Length)
                bu.Append(76)
                bu.Append(ChrW(31))
                bu.Append(objRec.CardScheme)
                bu.Append(ChrW(31))
                bu.Append(objRec.TotalCount)
                bu.Append(ChrW(31))
                bu.Append(objRec.TotalValue)
                bu.Append(ChrW(31))

                ' A failed write skips the row without stopping the loop, and only successful
                ' writes are counted.
                Try
                    objFs.WriteLine(bu.ToString)
                    lTotalCount += 1
                Catch ex As Exception

                End Try

                Me.MoveNext()
            End While

        End If
        Me.Close()
        Return lTotalCount
    End Function
End Class
