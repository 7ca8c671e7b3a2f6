''' <summary>
''' Maps the PluStockQtyBalance table, which holds a running stock balance per PLU, and nests a row
''' record plus an engine that keeps the balance in step with the detail, adjustment and wastage
''' tables. MakeBalance sums quantity made, adjustments and wastage for one PLU and hands the totals
''' to UpdateBalance, which upserts the row and recomputes Balance as OpenBalance + Adjustments -
''' QuantitySold - Wastage. SaveChange applies single events: sales go straight into the balance
''' row, adjustments and wastage go into their own tables, and a reset deletes from all four tables.
''' Both record classes travel as comma-separated strings decoded by position, so both ends must
''' share the field order.
''' </summary>
Public Class cPluStockQtyBalance
    Inherits cRecordset

#Region "Field Data"
    ''' <summary>
    ''' Shared by all instances. The first constructor call builds the column list and every later
    ''' instance reuses it.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection

#End Region

#Region "Indexes Info Data"
    ''' <summary>
    ''' Created empty by the constructor and handed out by ProgramInfo. Nothing in this class adds
    ''' entries to it.
    ''' </summary>
    Private Shared m_CollProgramInfo As cCollection
#End Region

#Region "Property Accessors"

#End Region

#Region "Collection Info"
    ''' <summary>
    ''' Holds the single PluNo index that is registered on first construction. It is shared across
    ''' instances like the field list.
    ''' </summary>
    Private Shared m_CollIndexes As cCollection
#End Region

#Region "Cache"
    Private Shared m_Cache As Hashtable = Nothing
#End Region

#Region "Collection access methods"

#End Region

#Region "Object Info Methods"

    ''' <summary>
    ''' Returns the shared index list, which stays Nothing until the first instance has been
    ''' constructed.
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

    ''' <summary>
    ''' Return field info
    ''' </summary>
    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Sets the table name on every instance but fills the shared field and index lists only while
    ''' they are still Nothing. The column definitions therefore come from whichever instance is
    ''' built first. Each collection is created just before the AddField or AddIndex calls that fill
    ''' it.
    ''' </summary>
    Public Sub New()

        TableName = "PluStockQtyBalance"

        ' Object collections
        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
        End If

        ' Field Information
        If m_FieldInfo Is Nothing Then
            ' Columns are registered in table order. ID is the key field, and PluNo is the column
            ' that the engine's balance queries filter on.
            m_FieldInfo = New cCollection()
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False)
            AddField("OpenBalance", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("QuantitySold", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("Adjustments", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("Wastage", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("Balance", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("PrevBalance", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False)
            AddField("PrevBalanceDate", cFieldInfo.enumdbFieldType.DateTime, 0, 10, False)
            ' Stored as an Int and read back into cBalanceRec.eNotifyApiState, whose members are 0
            ' (eNotSet), 1 (eNotifyEnable) and 2 (eNotifyDisable).
            AddField("NotifyApiState", cFieldInfo.enumdbFieldType.Int, 0, 6, False)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()

            ' In VB, asFields(0) declares a one-element array, so this index covers PluNo alone.
            Dim asFields(0) As String

            asFields(0) = "PluNo"
            AddIndex(1, asFields, False)

        End If

    End Sub

#End Region

    ''' <summary>
    ''' Both cache hooks are overridden with empty bodies, so no record cache is maintained for this
    ''' table.
    ''' </summary>
    Public Overrides Sub UpdateCache()
        '' do nothing
    End Sub

    Public Overrides Sub DeleteCacheRec()
        '' do nothing
    End Sub

    ''' <summary>
    ''' Plain copy of one balance row. It is filled either from an open recordset or from the string
    ''' built by TCPSendString. Its string field order differs from cBalanceRec's, so the two
    ''' formats cannot be decoded by each other.
    ''' </summary>
    Public Class cPluStockQtyBalanceRec

        Public m_lPluNo As Long
        Public m_dOpenBalance As Double
        Public m_dQuantitySold As Double
        Public m_dAdjustments As Double
        Public m_dWastage As Double
        Public m_dBalance As Double
        Public m_dPrevBalance As Double
        Public m_dtPrevBalanceDate As DateTime
        Public m_eNotifyApiState As cPluStockQtyBalance.cEngine.cBalanceRec.eNotifyApiState

        ''' <summary>
        ''' The row key. It is not part of TCPSendString, so a decoded record keeps whatever ID it
        ''' already had, which is 0 for a new instance.
        ''' </summary>
        Public m_lID As Long

        Sub New()
            ' do nothing
        End Sub

        ''' <summary>
        ''' Adds the carried-forward PrevBalance to the current Balance and converts the Double sum
        ''' to Decimal. For example, PrevBalance 3.5 and Balance 10 give 13.5.
        ''' </summary>
        Public ReadOnly Property TotalBalance() As Decimal
            Get
                Return m_dPrevBalance + m_dBalance
            End Get
        End Property

        ''' <summary>
        ''' Reads the current row of rst by column name. rst must therefore be positioned on a row
        ''' whose query returns all these columns, as Select * on PluStockQtyBalance does.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal rst As cRecordset)
            m_lPluNo = rst.LongValue("PluNo")
            m_dOpenBalance = rst.DoubleValue("OpenBalance")
            m_dQuantitySold = rst.DoubleValue("QuantitySold")
            m_dAdjustments = rst.DoubleValue("Adjustments")
            m_dWastage = rst.DoubleValue("Wastage")
            m_dBalance = rst.DoubleValue("Balance")
            m_dPrevBalance = rst.DoubleValue("PrevBalance")
            m_dtPrevBalanceDate = rst.DateValue("PrevBalanceDate")
            m_eNotifyApiState = rst.IntValue("NotifyApiState")

            m_lID = rst.LongValue("ID")
        End Sub

        ''' <summary>
        ''' Builds 14 comma-separated fields in a fixed order: PluNo, the six quantities, the six
        ''' parts of PrevBalanceDate from day to second, and the notify state as its integer. For
        ''' example, PLU 12 with opening 10, sold 3, no adjustments, wastage 1, balance 6 and no
        ''' previous balance starts as "12,10,3,0,1,6,0,".
        ''' </summary>
        Public ReadOnly Property TCPSendString() As String
            Get
                Dim szReturn As String = ""

                szReturn = szReturn & m_lPluNo & ","
                szReturn = szReturn & m_dOpenBalance & ","
                szReturn = szReturn & m_dQuantitySold & ","
                szReturn = szReturn & m_dAdjustments & ","
                szReturn = szReturn & m_dWastage & ","
                szReturn = szReturn & m_dBalance & ","
                szReturn = szReturn & m_dPrevBalance & ","
                szReturn = szReturn & m_dtPrevBalanceDate.Day & ","
                szReturn = szReturn & m_dtPrevBalanceDate.Month & ","
                szReturn = szReturn & m_dtPrevBalanceDate.Year & ","
                szReturn = szReturn & m_dtPrevBalanceDate.Hour & ","
                szReturn = szReturn & m_dtPrevBalanceDate.Minute & ","
                szReturn = szReturn & m_dtPrevBalanceDate.Second & ","
                szReturn = szReturn & m_eNotifyApiState

                Return szReturn
            End Get
        End Property

        ''' <summary>
        ''' Splits on commas and assigns by position 0 to 13, so any extra items are ignored.
        ''' Missing trailing items leave their members unchanged. Unlike cBalanceRec's decoder,
        ''' empty items are still passed to the cUtilities converters.
        ''' </summary>
        Public Sub DecodeTCPSendString(ByVal szData As String)
            Dim items As String() = szData.Split(New [Char]() {","c})

            Dim lday As Int32
            Dim lmonth As Int32
            Dim lyear As Int32

            Dim lhour As Int32
            Dim lminute As Int32
            Dim lsecond As Int32

            For i As Int32 = 0 To items.Length - 1
                Select Case i
                    Case 0
                        m_lPluNo = cUtilities.StringToLong(items(i))

                    Case 1
                        m_dOpenBalance = cUtilities.StringToDouble(items(i))

                    Case 2
                        m_dQuantitySold = cUtilities.StringToDouble(items(i))

                    Case 3
                        m_dAdjustments = cUtilities.StringToDouble(items(i))

                    Case 4
                        m_dWastage = cUtilities.StringToDouble(items(i))

                    Case 5
                        m_dBalance = cUtilities.StringToDouble(items(i))

                    Case 6
                        m_dPrevBalance = cUtilities.StringToDouble(items(i))

                    Case 7
                        lday = cUtilities.StringToInt(items(i))

                    Case 8
                        lmonth = cUtilities.StringToInt(items(i))

                    Case 9
                        lyear = cUtilities.StringToInt(items(i))

                    Case 10
                        lhour = cUtilities.StringToInt(items(i))

                    Case 11
                        lminute = cUtilities.StringToInt(items(i))

                    Case 12
                        lsecond = cUtilities.StringToInt(items(i))

                    Case 13
                        m_eNotifyApiState = cUtilities.StringToInt(items(i))

                End Select
            Next

            ' The date is rebuilt from the six parts every time. If the string was too short to
            ' supply them, the missing parts are still 0 when they reach MakeDate.
            m_dtPrevBalanceDate = cUtilities.MakeDate(lday, lmonth, lyear, lhour, lminute, lsecond)

        End Sub

    End Class

    ''' <summary>
    ''' Has no fields of its own. Its shared methods read and write the balance, adjustment, wastage
    ''' and detail tables directly.
    ''' </summary>
    Public Class cEngine
        ''' <summary>
        ''' Upserts one PLU's balance row with new totals and returns a cBalanceRec copied from the
        ''' recalculated row. A PLU of zero or below skips the database and returns an all-zero
        ''' record. QuantitySold is not a parameter, so the sales already stored on the row are
        ''' kept.
        ''' </summary>
        Private Shared Function UpdateBalance(ByVal lPLUNo As Long, ByVal dOpenBalance As Double, ByVal dWastage As Double, ByVal dAdjustments As Double) As cBalanceRec

            Dim retBalance As New cBalanceRec()
            If lPLUNo > 0 Then

                Dim bNewRecord As Boolean = False
                Dim rstBalance As New cPluStockQtyBalance()
                Dim strQuery As String = "Select * From PluStockQtyBalance Where PluNo=" & lPLUNo
                ' If Open fails, nothing is written and the returned record stays all zeros with
                ' m_bError still False, so the caller cannot tell this case from a PLU with no
                ' stock.
                If rstBalance.Open(strQuery, False) = True Then
                    If rstBalance.EOF Then
                        rstBalance.AddNew()
                        rstBalance.Fields("PluNo") = lPLUNo
                        bNewRecord = True
                    Else
                        rstBalance.Edit()
                    End If

                    rstBalance.Fields("OpenBalance") = dOpenBalance
                    rstBalance.Fields("Wastage") = dWastage
                    rstBalance.Fields("Adjustments") = dAdjustments

                    ' Recomputed through the recordset from the three values just set plus the
                    ' stored QuantitySold. For example, OpenBalance 20, Adjustments 2,
                    ' QuantitySold 5 and Wastage 1 give Balance 16.
                    rstBalance.Fields("Balance") = rstBalance.DoubleValue("OpenBalance") + rstBalance.DoubleValue("Adjustments") - rstBalance.DoubleValue("QuantitySold") - rstBalance.DoubleValue("Wastage")
                    ' The record is copied before Update, so it shows the recomputed Balance even
                    ' when the save is skipped below.
                    retBalance.Init(rstBalance)

                    ' An existing row is written only when DataHasChanged reports a change. A new
                    ' row must also pass the AnyData check, so a PLU whose totals are all zero
                    ' never gets a balance row from here.
                    If rstBalance.DataHasChanged = True Then
                        Dim bUpdateBalance As Boolean = True
                        If bNewRecord = True Then
                            If retBalance.AnyData = False Then bUpdateBalance = False
                        End If

                        If bUpdateBalance = True Then
                            rstBalance.Update()
                        End If
                    End If
                End If

                ' Close runs whether or not Open succeeded.
                rstBalance.Close()

            End If

            Return retBalance
        End Function

        ''' <summary>
        ''' Rebuilds a PLU's balance by summing three source tables in turn, then saves the totals
        ''' through UpdateBalance. Each step runs only while m_bError is False. The first failed
        ''' query therefore stops the rest, including the save, and the caller gets that query's
        ''' error text with the totals gathered so far. On success, the record returned by
        ''' UpdateBalance replaces the working one. A PLU of zero or below returns a record holding
        ''' only that number.
        ''' </summary>
        Public Shared Function MakeBalance(ByVal lPLUNo As Long) As cBalanceRec

            Dim retBalance As New cBalanceRec()
            retBalance.m_lPLUNo = lPLUNo

            If lPLUNo > 0 Then

                ' One plain cRecordset serves all three read queries and is closed after each
                ' query before it is reopened.
                Dim rstTemp As New cRecordset()
                Dim strQuery As String

                ' opening balance
                If retBalance.m_bError = False Then
                    strQuery = "Select sum(QuantityMade) as TotalQuantityMade From PluStockQtyDet Where PLUNo=" & lPLUNo
                    If rstTemp.Open(strQuery, True) = True Then
                        If rstTemp.EOF = False Then
                            ' An aggregate with no GROUP BY returns one row even when no detail
                            ' rows match, and the sum in that row is NULL. The value stored in
                            ' that case is whatever DoubleValue gives for NULL.
                            retBalance.m_dOpeningBalance = rstTemp.DoubleValue("TotalQuantityMade")
                        End If
                    Else
                        retBalance.m_bError = True
                        retBalance.m_szError = rstTemp.GetLastError().Description
                    End If

                    rstTemp.Close()
                End If

                ' quantity adjustments
                If retBalance.m_bError = False Then
                    strQuery = "Select sum(Quantity) as TotalQuantity From PluStockQtyAdjustments Where PLUNo=" & lPLUNo
                    If rstTemp.Open(strQuery, True) = True Then
                        If rstTemp.EOF = False Then
                            retBalance.m_dAdjustments = rstTemp.DoubleValue("TotalQuantity")
                        End If
                    Else
                        retBalance.m_bError = True
                        retBalance.m_szError = rstTemp.GetLastError().Description
                    End If

                    rstTemp.Close()
                End If

                ' quantity wasted 
                If retBalance.m_bError = False Then
                    strQuery = "Select sum(Quantity) as TotalQuantity From PluStockQtyWasted Where PLUNo=" & lPLUNo
                    If rstTemp.Open(strQuery, True) = True Then
                        If rstTemp.EOF = False Then
                            retBalance.m_dWastage = rstTemp.DoubleValue("TotalQuantity")
                        End If
                    Else
                        retBalance.m_bError = True
                        retBalance.m_szError = rstTemp.GetLastError().Description
                    End If

                    rstTemp.Close()
                End If


                If retBalance.m_bError = False Then
                    ' The arguments follow UpdateBalance's parameter order (opening, wastage,
                    ' adjustments), which is not the order in which the totals were gathered
                    ' above.
                    retBalance = UpdateBalance(retBalance.m_lPLUNo, retBalance.m_dOpeningBalance, retBalance.m_dWastage, retBalance.m_dAdjustments)
                End If

            End If

            Return retBalance
        End Function


        ''' <summary>
        ''' Chooses the branch that SaveChange takes. eNone matches no Case, so it changes nothing
        ''' and returns Nothing.
        ''' </summary>
        Public Enum ePLUItemType
            eNone
            eAdjustment
            eWastage
            eSales
            eReset
            ePluStockArrived
        End Enum


        ''' <summary>
        ''' Engine result for one PLU and the payload sent as a comma string. Besides the balance
        ''' figures, it carries an error flag and message, so a failed rebuild can be told apart
        ''' from a zero balance.
        ''' </summary>
        Public Class cBalanceRec
            Public m_bError As Boolean = False
            Public m_szError As String = ""

            Public m_lPLUNo As Long
            Public m_dWastage As Double
            Public m_dAdjustments As Double
            Public m_dQuantitySold As Double
            Public m_dBalance As Double
            Public m_dPrevBalance As Double
            Public m_dOpeningBalance As Double

            Public m_bPhohibitSaleBelowZero As Boolean
            Public m_dtPrevBalanceDate As DateTime
            ''' <summary>
            ''' Set only by the sales branch of SaveChange, to PrevBalance + Balance as they stood
            ''' before the sale. Init leaves it alone.
            ''' </summary>
            Public m_dPrevBalanceQty As Double

            Public m_eNotifyApiState As eNotifyApiState

            Public Sub New()
                ' do nothing
            End Sub

            ''' <summary>
            ''' The same sum as cPluStockQtyBalanceRec.TotalBalance: PrevBalance plus Balance,
            ''' converted to Decimal.
            ''' </summary>
            Public ReadOnly Property TotalBalance() As Decimal
                Get
                    Return m_dPrevBalance + m_dBalance
                End Get
            End Property

            ''' <summary>
            ''' True when any of six quantity fields is non-zero. Unlike AnyData it also counts
            ''' OpeningBalance. For example, a record whose only non-zero field is an opening
            ''' balance of 4 gives AnyBalance True but AnyData False.
            ''' </summary>
            Public ReadOnly Property AnyBalance() As Boolean
                Get
                    If m_dWastage <> 0 Then Return True
                    If m_dAdjustments <> 0 Then Return True
                    If m_dQuantitySold <> 0 Then Return True
                    If m_dBalance <> 0 Then Return True
                    If m_dPrevBalance <> 0 Then Return True
                    If m_dOpeningBalance <> 0 Then Return True


                    Return False
                End Get
            End Property

            ''' <summary>
            ''' UpdateBalance uses this to decide whether a new row is worth writing. It ignores
            ''' OpeningBalance and m_dPrevBalanceQty.
            ''' </summary>
            Public ReadOnly Property AnyData() As Boolean
                Get
                    If m_dWastage <> 0 Then Return True
                    If m_dAdjustments <> 0 Then Return True
                    If m_dQuantitySold <> 0 Then Return True
                    If m_dBalance <> 0 Then Return True
                    If m_dPrevBalance <> 0 Then Return True

                    Return False
                End Get
            End Property

            ''' <summary>
            ''' Writes 17 fields in a fixed order: PLU, opening, wastage, adjustments, sold,
            ''' balance, error flag, error text, previous balance, six date parts from day to
            ''' second, carried-forward quantity and notify state. The error text must contain no
            ''' comma, because the decoder splits on every comma and matches fields by position.
            ''' </summary>
            Public ReadOnly Property TCPSendString() As String
                Get
                    Dim szReturn As String = ""

                    szReturn = szReturn & m_lPLUNo & ","
                    szReturn = szReturn & m_dOpeningBalance & ","
                    szReturn = szReturn & m_dWastage & ","
                    szReturn = szReturn & m_dAdjustments & ","
                    szReturn = szReturn & m_dQuantitySold & ","
                    szReturn = szReturn & m_dBalance & ","
                    ' The Boolean is written as the text True or False, which StringToBool reads
                    ' back.
                    szReturn = szReturn & m_bError & ","
                    szReturn = szReturn & m_szError & ","
                    szReturn = szReturn & m_dPrevBalance & ","
                    szReturn = szReturn & m_dtPrevBalanceDate.Day & ","
                    szReturn = szReturn & m_dtPrevBalanceDate.Month & ","
                    szReturn = szReturn & m_dtPrevBalanceDate.Year & ","
                    szReturn = szReturn & m_dtPrevBalanceDate.Hour & ","
                    szReturn = szReturn & m_dtPrevBalanceDate.Minute & ","
                    szReturn = szReturn & m_dtPrevBalanceDate.Second & ","
                    szReturn = szReturn & m_dPrevBalanceQty & ","
                    szReturn = szReturn & m_eNotifyApiState

                    Return szReturn
                End Get
            End Property

            ''' <summary>
            ''' Uses the same positions as TCPSendString, 0 to 16. Null or empty items are skipped,
            ''' so their members keep their prior values. Missing date parts stay 0 and are still
            ''' passed to MakeDate.
            ''' </summary>
            Public Sub DecodeTCPSendString(ByVal szData As String)
                Dim items As String() = szData.Split(New [Char]() {","c})

                Dim lday As Int32
                Dim lmonth As Int32
                Dim lyear As Int32

                Dim lhour As Int32
                Dim lminute As Int32
                Dim lsecond As Int32

                For i As Int32 = 0 To items.Length - 1
                    If items(i) IsNot Nothing AndAlso items(i).Length > 0 Then
                        Select Case i
                            Case 0
                                m_lPLUNo = cUtilities.StringToLong(items(i))

                            Case 1
                                m_dOpeningBalance = cUtilities.StringToDouble(items(i))

                            Case 2
                                m_dWastage = cUtilities.StringToDouble(items(i))

                            Case 3
                                m_dAdjustments = cUtilities.StringToDouble(items(i))

                            Case 4
                                m_dQuantitySold = cUtilities.StringToDouble(items(i))

                            Case 5
                                m_dBalance = cUtilities.StringToDouble(items(i))

                            Case 6
                                m_bError = cUtilities.StringToBool(items(i))

                            Case 7
                                m_szError = cUtilities.StringtoString(items(i))

                            Case 8
                                m_dPrevBalance = cUtilities.StringToDouble(items(i))

                            Case 9
                                lday = cUtilities.StringToInt(items(i))

                            Case 10
                                lmonth = cUtilities.StringToInt(items(i))

                            Case 11
                                lyear = cUtilities.StringToInt(items(i))

                            Case 12
                                lhour = cUtilities.StringToInt(items(i))

                            Case 13
                                lminute = cUtilities.StringToInt(items(i))

                            Case 14
                                lsecond = cUtilities.StringToInt(items(i))

                            Case 15
                                m_dPrevBalanceQty = cUtilities.StringToDouble(items(i))

                            Case 16
                                m_eNotifyApiState = cUtilities.StringToInt(items(i))

                        End Select
                    End If

                Next

                m_dtPrevBalanceDate = cUtilities.MakeDate(lday, lmonth, lyear, lhour, lminute, lsecond)

            End Sub

            ''' <summary>
            ''' Copies a balance row's columns into the record. The error fields, m_dPrevBalanceQty
            ''' and m_bPhohibitSaleBelowZero are left untouched.
            ''' </summary>
            Public Sub Init(ByVal rstPluStockQtyBalance As cPluStockQtyBalance)

                m_lPLUNo = rstPluStockQtyBalance.LongValue("PLUNo")
                m_dWastage = rstPluStockQtyBalance.DoubleValue("Wastage")
                m_dAdjustments = rstPluStockQtyBalance.DoubleValue("Adjustments")
                m_dQuantitySold = rstPluStockQtyBalance.DoubleValue("QuantitySold")
                m_dBalance = rstPluStockQtyBalance.DoubleValue("Balance")
                m_dOpeningBalance = rstPluStockQtyBalance.DoubleValue("OpenBalance")
                m_dPrevBalance = rstPluStockQtyBalance.DoubleValue("PrevBalance")
                m_dtPrevBalanceDate = rstPluStockQtyBalance.DateValue("PrevBalanceDate")
                m_eNotifyApiState = rstPluStockQtyBalance.IntValue("NotifyApiState")
            End Sub

            ''' <summary>
            ''' Stored as its integer value (0, 1 or 2) in the NotifyApiState column, both by
            ''' UpdateApiState and through the record fields.
            ''' </summary>
            Public Enum eNotifyApiState
                eNotSet
                eNotifyEnable
                eNotifyDisable
            End Enum

        End Class


        ''' <summary>
        ''' Sets OpenBalance for one PLU to the total QuantityMade in PluStockQtyDet and recomputes
        ''' Balance, creating the balance row if it is missing. The WHERE and GROUP BY leave at most
        ''' one group, so the loop runs at most once. It runs not at all when the PLU has no detail
        ''' rows, and then the balance row is not touched. Unlike UpdateBalance, it calls Update on
        ''' a new row without an AnyData check.
        ''' </summary>
        Public Shared Sub CalcArivedTotals(ByVal lpluNo As Long)
            Dim szSQL As String = "SELECT PLUNo, SUM(QuantityMade) AS Quantity FROM PluStockQtyDet Where PLUNo=" & lpluNo & " GROUP BY PLUNo"
            Dim rstQueue As New cPluStockQtyDet
            If rstQueue.Open(szSQL, False) = True Then
                While rstQueue.EOF = False

                    Dim rstBalance As New cPluStockQtyBalance()
                    If rstBalance.Open("Select * From PluStockQtyBalance where PLUNo=" & rstQueue.LongValue("PLUNo"), False) = True Then
                        If rstBalance.EOF = True Then
                            rstBalance.AddNew()
                            rstBalance.Fields("PLUNO") = rstQueue.LongValue("PLUNo")
                        Else
                            rstBalance.Edit()
                        End If
                        rstBalance.Fields("OpenBalance") = rstQueue.DoubleValue("Quantity")
                        ' For example, a QuantityMade sum of 12 with Adjustments 3, QuantitySold 4
                        ' and Wastage 1 gives Balance 10.
                        rstBalance.Fields("Balance") = rstBalance.DoubleValue("OpenBalance") + rstBalance.DoubleValue("Adjustments") - rstBalance.DoubleValue("QuantitySold") - rstBalance.DoubleValue("Wastage")
                        rstBalance.Update()
                    End If
                    rstBalance.Close()
                    rstQueue.MoveNext()
                End While
            End If
            rstQueue.Close()

        End Sub


        ''' <summary>
        ''' Writes the state's integer straight into NotifyApiState with one UPDATE statement,
        ''' without loading the row. A PLU with no balance row is left as it is, since the statement
        ''' matches nothing.
        ''' </summary>
        Public Shared Sub UpdateApiState(ByVal lPluNo As Long, ByVal eAPIState As cBalanceRec.eNotifyApiState)
            Dim rst As New cPluStockQtyBalance()
            rst.Execute("Update PluStockQtyBalance SET NotifyApiState = " & eAPIState & " Where PLUNo=" & lPluNo, True)
            rst.Close()
        End Sub

        ''' <summary>
        ''' Applies one stock event according to eType. Only the sales branch returns a record;
        ''' every other branch returns Nothing. dtDateTime and lReasonCode matter only for
        ''' adjustments and wastage. szAppPath is used only for logging sales.
        ''' </summary>
        Public Shared Function SaveChange(ByVal szAppPath As String, ByVal eType As ePLUItemType, ByVal dtDateTime As Date, ByVal lPLU As Long, ByVal dQty As Double, ByVal lReasonCode As Long, ByVal lStockBufferQty As Long) As cBalanceRec
            Dim retRecord As cBalanceRec = Nothing
            Select Case eType
                Case ePLUItemType.ePluStockArrived
                    ' No write is done for arrived stock. Sleep(0) only gives up the rest of the
                    ' thread's time slice.
                    System.Threading.Thread.Sleep(0)

                ' Deletes the balance, adjustment, wastage and detail rows for one PLU. When lPLU
                ' is zero or negative, each DELETE has no WHERE clause and empties its whole
                ' table.
                Case ePLUItemType.eReset

                    Dim szSql As String = "DELETE FROM PluStockQtyBalance"
                    If lPLU > 0 Then
                        szSql = szSql & " WHERE PLUNo=" & lPLU
                    End If

                    Dim rstClearPLUStockQtyBalance As New cPluStockQtyBalance()
                    rstClearPLUStockQtyBalance.Execute(szSql, True)

                    szSql = "DELETE FROM PluStockQtyAdjustments"
                    If lPLU > 0 Then
                        szSql = szSql & " WHERE PLUNo=" & lPLU
                    End If

                    Dim rstClearPLUStockQtyAdjustments As New cPluStockQtyAdjustments()
                    rstClearPLUStockQtyAdjustments.Execute(szSql, True)

                    szSql = "DELETE FROM PluStockQtyWasted"
                    If lPLU > 0 Then
                        szSql = szSql & " WHERE PLUNo=" & lPLU
                    End If

                    Dim rstClearPLUStockQtyWasted As New cPluStockQtyWasted()
                    rstClearPLUStockQtyWasted.Execute(szSql, True)

                    szSql = "DELETE FROM PluStockQtyDet"
                    If lPLU > 0 Then
                        szSql = szSql & " WHERE PLUNo=" & lPLU
                    End If

                    Dim rstClearPLUStockQtyDet As New cPluStockQtyDet()
                    rstClearPLUStockQtyDet.Execute(szSql, True)

                ' Adds dQty to QuantitySold on the balance row, creating the row if it is missing,
                ' so a positive quantity lowers Balance. For example, PrevBalance 0 and Balance 8
                ' with dQty 3 give a carry-forward of 8, QuantitySold up by 3 and a new Balance of
                ' 5.
                Case ePLUItemType.eSales
                    Dim rstBalance As New cPluStockQtyBalance()
                    If rstBalance.Open("Select * From PluStockQtyBalance where PLUNo=" & lPLU, False) = True Then
                        If rstBalance.EOF = True Then
                            rstBalance.AddNew()
                            rstBalance.Fields("PLUNO") = lPLU
                        Else
                            rstBalance.Edit()
                        End If
                        ' Read before the sale is applied, so it is the stock the sale was taken
                        ' from.
                        Dim dCarryForward As Double = rstBalance.DoubleValue("PrevBalance") + rstBalance.DoubleValue("Balance")
                        rstBalance.Fields("QuantitySold") = rstBalance.DoubleValue("QuantitySold") + dQty
                        rstBalance.Fields("Balance") = rstBalance.DoubleValue("OpenBalance") + rstBalance.DoubleValue("Adjustments") - rstBalance.DoubleValue("QuantitySold") - rstBalance.DoubleValue("Wastage")
                        ' The record is built before Update, so it is returned even when the
                        ' update fails; only the log line tells the two cases apart. If Open
                        ' fails, retRecord stays Nothing.
                        retRecord = New cBalanceRec()
                        retRecord.Init(rstBalance)
                        retRecord.m_dPrevBalanceQty = dCarryForward
                        If rstBalance.Update() = True Then
                            cLog.Log(szAppPath, cLog.eLogType.ePLUStock, "Deduct eSales Save Qty: " & dQty & " Prev Bal: " & dCarryForward)
                        Else
                            cLog.Log(szAppPath, cLog.eLogType.ePLUStock, "Deduct eSales FAILED UPDATE Save Qty: " & dQty & " Prev Bal: " & dCarryForward)
                        End If
                    Else
                        cLog.Log(szAppPath, cLog.eLogType.ePLUStock, "Deduct eSales FAILED OPEN Save Err: " & rstBalance.GetLastError.Description)
                    End If
                    rstBalance.Close()

                ' Adjustments are grouped by exact timestamp and PLU. A repeat call with the same
                ' dtDateTime adds dQty to that row's Quantity and overwrites its ReasonCode, so
                ' calls with 2 and then -1 leave Quantity 1. A new time creates an unsubmitted
                ' row. The balance row is not changed here; MakeBalance picks the change up on its
                ' next sum.
                Case ePLUItemType.eAdjustment
                    Dim rstAdjustment As New cPluStockQtyAdjustments()
                    If rstAdjustment.Open("Select * From PluStockQtyAdjustments where DateTimeChanged=" & cRecordset.MakeSqlDateTime(dtDateTime, True) & " AND PLUNO=" & lPLU, False) = True Then
                        If rstAdjustment.EOF = True Then
                            rstAdjustment.AddNew()
                            rstAdjustment.Fields("DateTimeChanged") = dtDateTime
                            rstAdjustment.Fields("PLUNO") = lPLU
                            rstAdjustment.Fields("Submitted") = False
                        Else
                            rstAdjustment.Edit()
                        End If
                        rstAdjustment.Fields("ReasonCode") = lReasonCode
                        rstAdjustment.Fields("Quantity") = rstAdjustment.DoubleValue("Quantity") + dQty
                        rstAdjustment.Update()
                    End If
                    rstAdjustment.Close()

                ' Works like the adjustment branch but on PluStockQtyWasted: rows are grouped by
                ' time and PLU, Quantity accumulates, ReasonCode takes the last value written, and
                ' the balance row is not changed until MakeBalance runs.
                Case ePLUItemType.eWastage
                    Dim rstWastage As New cPluStockQtyWasted()
                    If rstWastage.Open("Select * From PluStockQtyWasted where DateTimeChanged=" & cRecordset.MakeSqlDateTime(dtDateTime, True) & " AND PLUNO=" & lPLU, False) = True Then
                        If rstWastage.EOF = True Then
                            rstWastage.AddNew()
                            rstWastage.Fields("DateTimeChanged") = dtDateTime
                            rstWastage.Fields("PLUNO") = lPLU
                            rstWastage.Fields("Submitted") = False
                        Else
                            rstWastage.Edit()
                        End If
                        rstWastage.Fields("ReasonCode") = lReasonCode
                        rstWastage.Fields("Quantity") = rstWastage.DoubleValue("Quantity") + dQty
                        rstWastage.Update()
                    End If
                    rstWastage.Close()
            End Select
            ' Nothing unless the sales branch managed to open the balance row.
            Return retRecord
        End Function


    End Class


End Class
