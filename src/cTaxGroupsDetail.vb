''' <summary>
''' Stores the tax lines of each tax group in the TaxGroupsDetail table: which tax rate applies, in
''' what order, and whether the tax is added on top of a price or taken out of it. The nested record
''' class holds one row's values and does the arithmetic. CalcTax picks a rate from the tax rate
''' cache by shift number, CalcVat applies it, and RoundTaxValue can round the result by the rate's
''' method before a final rounding to 6 places. An import empties the table and adds one row per
''' line, and InitStaticEntrys seeds one default line when the table is empty.
''' </summary>
Public Class cTaxGroupsDetail
    Inherits cRecordset

#Region "Class to hold cache record"
    ''' <summary>
    ''' A plain copy of one detail row. CalcTax reads m_lTaxNo and m_bAddOn from it, so
    ''' InitFromDatabase or direct assignment must set those before any calculation.
    ''' </summary>
    Public Class cTaxGroupsDetailRec
        Public m_lTaxGroupNo As Long
        Public m_lTaxOrder As Integer
        Public m_lLineNum As Integer
        Public m_lTaxNo As Long
        Public m_bAddOn As Boolean

        Public Sub New()

        End Sub

        ''' <summary>
        ''' Reads the current row of any open recordset by field name, so dbRec must be positioned
        ''' on a row that has all five of these columns.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lTaxGroupNo = dbRec.Fields("TaxGroupNo")
            m_lTaxOrder = dbRec.Fields("TaxOrder")
            m_lLineNum = dbRec.Fields("LineNum")
            m_lTaxNo = dbRec.Fields("TaxNo")
            m_bAddOn = dbRec.Fields("AddOn")
        End Sub

        ''' <summary>
        ''' Returns the tax amount, not the total. When bAddOn is False the gross already includes
        ''' tax and the tax part is extracted: rate 20 on 120 gives 20/120 x 120 = 20. When it is
        ''' True the tax is charged on top: rate 20 on 100 gives 20. A zero rate returns 0 at once.
        ''' </summary>
        Public Function CalcVat(ByVal dGross As Double, ByVal dVatRate As Double, ByVal bAddOn As Boolean) As Double
            If (dVatRate = 0) Then
                Return 0
            End If
            Dim dReturn As Double
            If Not bAddOn Then
                'Remove vat
                dReturn = dVatRate / (100 + dVatRate) * dGross
            Else
                dReturn = dVatRate / 100 * dGross
            End If
            Return dReturn
        End Function

        ''' <summary>
        ''' Rounds half up to 2 places by reading the decimal digits as text instead of calling
        ''' Math.Round. The absolute value is formatted in the invariant culture and cut to 2
        ''' decimals, and 0.01 is added when the third decimal is 5 or more. The sign is put back
        ''' last, so halves round away from zero: 1.125 gives 1.12 + 0.01 = 1.13, 1.1249 gives 1.12,
        ''' and -1.125 gives -1.13.
        ''' </summary>
        Public Shared Function Round54(ByVal dVal As Double) As Double
            Dim dReturn As Double = 0
            If Not dVal = 0 Then
                Dim bNeg As Boolean = False
                If dVal < 0 Then
                    bNeg = True
                    dReturn = dVal * -1
                Else
                    dReturn = dVal
                End If

                ' A whole number such as 3 formats as "3" with no point, which gives one part, and
                ' the Else branch then treats its decimals as "0".
                Dim sValParts() As String = Split(dReturn.ToString("#0.#######################################", System.Globalization.CultureInfo.InvariantCulture), ".", -1, CompareMethod.Binary)
                Dim strValDPs As String
                If sValParts.Length = 2 Then
                    strValDPs = sValParts(1)
                Else
                    strValDPs = "0"
                End If
                ' Pads or cuts the decimals to exactly three digits, so "5" becomes "500" and
                ' "12345" becomes "123".
                If strValDPs.Length < 3 Then strValDPs = strValDPs.PadRight(3, "0")
                If strValDPs.Length > 3 Then strValDPs = Mid(strValDPs, 1, 3)

                If strValDPs.Length = 3 Then
                    ' strFourthDP holds the decimal at index 2, the third one, which decides the
                    ' rounding; strNewDPVal holds the first two.
                    Dim strFourthDP As String = strValDPs(2)
                    Dim dFourthDP As String = strValDPs(0)
                    Dim dFifthDP As String = strValDPs(1)
                    Dim strNewDPVal As String = strValDPs(0) & strValDPs(1)
                    Dim bRoundUp As Boolean = False

                    Dim iFourthDP As Long
                    Try
                        iFourthDP = CInt(strFourthDP)
                    Catch
                    End Try
                    If iFourthDP >= 5 Then bRoundUp = True

                    Dim strFinalValue As String = sValParts(0) & "." & strNewDPVal
                    Try
                        dReturn = Double.Parse(strFinalValue, System.Globalization.CultureInfo.InvariantCulture)
                    Catch

                    End Try

                    If bRoundUp Then
                        dReturn = dReturn + 0.01
                        ' Rounding to 2 places after the addition lands the sum on a clean 2-place
                        ' value.
                        dReturn = System.Math.Round(dReturn, 2)
                    End If
                End If

                If bNeg Then
                    dReturn = dReturn * -1
                End If
            End If
            Return dReturn
        End Function

        ''' <summary>
        ''' Applies the tax rate's rounding method to a tax amount. eNone, and any method not
        ''' listed, returns dVal unchanged. The rounded-up method moves any amount with digits past
        ''' the second decimal to the next cent away from zero. The discarded method cuts everything
        ''' past the second decimal, toward zero.
        ''' </summary>
        Public Shared Function RoundTaxValue(ByVal dVal As Double, ByVal eRoundMethod As cTaxRatesRec.eRoundMethod) As Double
            Select Case eRoundMethod
                Case cTaxRatesRec.eRoundMethod.eNone
                    ' NOTHING - NOT ROUND
                    System.Threading.Thread.Sleep(0)

                Case cTaxRatesRec.eRoundMethod.e54Method
                    dVal = Round54(dVal)

                Case cTaxRatesRec.eRoundMethod.eRoundedUp
                    If Not dVal = 0 Then
                        Dim bNeg As Boolean = False
                        Dim dReturn As Double = 0
                        If dVal < 0 Then
                            bNeg = True
                            dReturn = dVal * -1
                        Else
                            dReturn = dVal
                        End If
                        Dim sValParts() As String = Split(dReturn.ToString("#0.#######################################", System.Globalization.CultureInfo.InvariantCulture), ".", -1, CompareMethod.Binary)
                        Dim strValDPs As String
                        If sValParts.Length = 2 Then
                            strValDPs = sValParts(1)
                        Else
                            strValDPs = "0"
                        End If
                        ' Padding to ten digits means Mid below always has at least two digits, so
                        ' 4.5 gives "5000000000" and the 2-place part "50".
                        strValDPs = strValDPs.PadRight(10, "0")

                        Dim strSecondDP As String = Mid(strValDPs, 1, 2)
                        ' Any nonzero digit after the second decimal counts, however small, so
                        ' 1.1201 leaves a nonzero remainder and becomes 1.13.
                        Dim strRemainder As Long = Val(Mid(strValDPs, 3))

                        Dim dValue As Double = Double.Parse(sValParts(0) & "." & strSecondDP, System.Globalization.CultureInfo.InvariantCulture)
                        ' With no remainder, dReturn keeps the absolute input, which already has
                        ' at most two decimals, so 1.12 stays 1.12.
                        If strRemainder > 0 Then dReturn = dValue + 0.01


                        If bNeg Then
                            dReturn = dReturn * -1
                        End If
                        dVal = System.Math.Round(dReturn, 2)
                    End If

                Case cTaxRatesRec.eRoundMethod.eDiscarded
                    If Not dVal = 0 Then
                        ' The sign stays in the whole-number part, so cutting the text truncates
                        ' negatives toward zero as well: -1.129 gives -1.12.
                        Dim sValParts() As String = Split(dVal.ToString("#0.#######################################", System.Globalization.CultureInfo.InvariantCulture), ".", -1, CompareMethod.Binary)
                        Dim strValDPs As String
                        If sValParts.Length = 2 Then
                            strValDPs = sValParts(1)
                        Else
                            strValDPs = "0"
                        End If
                        strValDPs.PadRight(10, "0")

                        Dim strSecondDP As String = Mid(strValDPs, 1, 2)

                        ' A value with one decimal such as 2.5 gives the text "2.5", which parses
                        ' back unchanged.
                        dVal = Double.Parse(sValParts(0) & "." & strSecondDP, System.Globalization.CultureInfo.InvariantCulture)

                        dVal = System.Math.Round(dVal, 2)

                    End If
            End Select

            Return dVal
        End Function

        ''' <summary>
        ''' Returns both the rate chosen for the shift and the tax amount. Both stay 0 when the tax
        ''' rate is not found.
        ''' </summary>
        Public Class cCalcTaxResult
            Public m_dTaxRateUsed As Double
            Public m_dResult As Double

            Public Sub New()

            End Sub
        End Class

        ''' <summary>
        ''' Looks up this line's rate in the cTaxRates cache by m_lTaxNo and picks the rate for
        ''' iTaxShiftNo: 1 to 4 use the matching shift rate, and 0 or any other value uses the
        ''' normal rate. CalcVat computes the amount with this line's add-on flag. The rate's own
        ''' method rounds it only when bUseRoundMethod is True, and it is then always rounded to 6
        ''' places. Base 118.6 at rate 5 with tax included gives 5.647619, or 5.65 under the 5/4
        ''' method.
        ''' </summary>
        Public Function CalcTax(ByVal dBaseVal As Double, ByVal bUseRoundMethod As Boolean, ByVal iTaxShiftNo As Integer) As cCalcTaxResult

            Dim rtn As New cCalcTaxResult
            Dim dbRates As New cTaxRates
            Dim dbTaxRate As cTaxRatesRec

            dbTaxRate = dbRates.FindCache(m_lTaxNo)
            If (Not (dbTaxRate Is Nothing)) Then
                Select Case iTaxShiftNo
                    Case 0
                        rtn.m_dTaxRateUsed = dbTaxRate.TaxRate
                    Case 1
                        rtn.m_dTaxRateUsed = dbTaxRate.m_dShiftTaxRate1
                    Case 2
                        rtn.m_dTaxRateUsed = dbTaxRate.m_dShiftTaxRate2
                    Case 3
                        rtn.m_dTaxRateUsed = dbTaxRate.m_dShiftTaxRate3
                    Case 4
                        rtn.m_dTaxRateUsed = dbTaxRate.m_dShiftTaxRate4
                    Case Else
                        rtn.m_dTaxRateUsed = dbTaxRate.TaxRate
                End Select
                rtn.m_dResult = CalcVat(dBaseVal, rtn.m_dTaxRateUsed, m_bAddOn)
                If bUseRoundMethod Then
                    rtn.m_dResult = RoundTaxValue(rtn.m_dResult, dbTaxRate.m_eRoundMethod)
                End If
                ' This runs even after a 2-place rounding method and trims floating point
                ' leftovers from the arithmetic.
                rtn.m_dResult = System.Math.Round(rtn.m_dResult, 6)
            End If

            Return rtn
        End Function

    End Class

    ''' <summary>
    ''' An empty override: no row of this table is put in a cache, so cTaxGroupsDetailRec values
    ''' come from InitFromDatabase on an open recordset.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

#End Region

#Region "Class Instancing"
    ''' <summary>
    ''' The first constructor call fills these, and every instance shares them through the
    ''' overridden properties below.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection

    ''' <summary>
    ''' Sets TableName on each instance. The program, field and index descriptions are added only
    ''' while their shared collection is still Nothing.
    ''' </summary>
    Public Sub New()

        TableName = "TaxGroupsDetail"

        If (m_CollProgramInfo Is Nothing) Then
            m_CollProgramInfo = New cCollection
            AddProg(cProgramItems.enumProgramOptions.eTaxGroups, "Tax Groups Detail", "frmTaxGroups", 0, True, False, True, True, _
    True, True, True, False, String.Empty, True, String.Empty)
        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("TaxGroupNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "TaxGroupNo")
            AddField("TaxOrder", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TaxOrder")
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
            AddField("TaxNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "TaxNo")
            AddField("AddOn", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "AddOn")
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection

            Dim szIndex() As String = {"TaxGroupNo"}
            AddIndex(1, szIndex, False)
        End If

    End Sub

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

    Public Overrides ReadOnly Property IndexInfo() As cCollection
        Get
            Return m_CollIndexes
        End Get
    End Property

#End Region

#Region "Class Standard Functions"
    ''' <summary>
    ''' Empties the table before an import so imported lines are not added alongside old ones, and
    ''' returns False when the delete fails. No cache is dropped here because UpdateCache keeps
    ''' none.
    ''' </summary>
    Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean
        If (Execute("Delete From " & TableName, True)) Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Follows the same import steps as the links table. The line is split on character 3 and needs
    ''' one part per entry of arrFields, matched by position. A line with a different part count is
    ''' ignored.
    ''' </summary>
    Public Overrides Sub DecodeRenvaDexLine(ByVal arrFields As ArrayList, ByVal objProgram As cRecordset.cProgInfo, ByVal szLine As String)
        If (Not (szLine Is Nothing) AndAlso szLine.Length > 0) Then

            ' SPLIT THE LINE
            Dim szItems() As String = szLine.Split(Chr(3))
            Dim szFile As String = String.Empty

            If (szItems.Length = arrFields.Count) Then
                ' ID -1 is queried, so the recordset normally opens empty and AddNew is used.
                If (Open("Select * From " & TableName & " WHERE ID = -1", False)) Then
                    If (Me.RecordCount <= 1) Then

                        If (EOF) Then
                            AddNew()
                        Else
                            Edit()
                        End If

                        Dim lIdx As Integer
                        Dim cField As cFieldInfo
                        For lIdx = 0 To arrFields.Count - 1

                            cField = DirectCast(arrFields.Item(lIdx), cFieldInfo)
                            If (Not cField Is Nothing) Then
                                Dim field As String = szItems.GetValue(lIdx)

                                ' HANDLE DATE FIELDS
                                Select Case cField.Type
                                    Case cFieldInfo.enumdbFieldType.DateTime
                                        Dim dateARR() As String = field.Split(Chr(32))
                                        ' A date is expected as "y/m/d h:m:s". A value without
                                        ' exactly one space is not written, and a part that fails
                                        ' to convert skips the field.
                                        If (dateARR.Length = 2) Then

                                            ' GET DATES
                                            Dim dARR() As String = dateARR(0).Split("/")
                                            Dim tARR() As String = dateARR(1).Split(":")

                                            Dim iYear As Integer = 0
                                            Dim iMonth As Integer = 0
                                            Dim iDay As Integer = 0
                                            If (dARR.Length = 3) Then
                                                Try
                                                    iYear = dARR(0)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iMonth = dARR(1)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iDay = dARR(2)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            ' GET TIMES
                                            Dim iHour As Integer = 0
                                            Dim iMinute As Integer = 0
                                            Dim iSecond As Integer = 0
                                            If (tARR.Length = 3) Then
                                                Try
                                                    iHour = tARR(0)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iMinute = tARR(1)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                                Try
                                                    iSecond = tARR(2)
                                                Catch ex As Exception
                                                    Continue For
                                                End Try
                                            End If

                                            'UPDATE FIELD
                                            Dim dDate As Date = cUtilities.MakeDate(iYear, iMonth, iDay, iHour, iMinute, iSecond)
                                            Fields(cField.FieldName) = dDate
                                        End If

                                        ' BIT FIELDS
                                    Case cFieldInfo.enumdbFieldType.BitField
                                        ' Only the exact text "1" becomes True; any other text,
                                        ' "true" included, becomes False.
                                        If (szItems(lIdx) = "1") Then
                                            Fields(cField.FieldName) = True
                                        Else
                                            Fields(cField.FieldName) = False
                                        End If

                                    Case Else
                                        ' Numeric and other parts are passed to Fields as raw
                                        ' text.
                                        Fields(cField.FieldName) = field
                                End Select
                            End If
                        Next

                        Update()

                    End If
                End If
                ' Close runs after every Open attempt, whether or not a row was written.
                Close()
            End If
        End If
    End Sub

    Public Overrides Sub InitStaticEntrys()
        'SET UP TAX RATE LINK 1 TO 1
        If (GetRecordCount("") = 0) Then
            Dim db As New cTaxGroupsDetail
            ' A separate instance does the find and the insert, and it is closed afterwards.
            If (db.Find("TaxGroupNo = 1", False)) Then
            Else
                db.AddNew()
                db.Fields("TaxGroupNo") = 1
                db.Fields("TaxOrder") = 1
                db.Fields("LineNum") = 0
                db.Fields("TaxNo") = 1
                db.Fields("AddOn") = False
                db.Update()
            End If

            db.Close()
        End If
    End Sub
#End Region

End Class
