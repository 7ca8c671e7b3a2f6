' Maps the WastageBookDet table, whose rows each belong to a header record through HeaderID, and
' moves those rows between the database, an in-memory record and a delimited text string. The
' outer recordset class registers its columns once in a shared field list. The nested record class
' loads itself from a positioned recordset, saves itself back through AddRecord, and converts to
' and from a string whose fields are separated by Chr(6) and which ends with Chr(7).
' cWastageBookHead builds its lines with these methods and embeds their strings in its own
' message, so the field order in TrackInfoReply and DecodeTrackInfoReply must stay in step.
Imports Newtonsoft.Json


Public Class cWastageBookDet : Inherits cRecordset

    ''' <summary>
    ''' Built by the first constructor call and then shared by every instance of the class.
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

    Public Overrides Sub UpdateCache()
    End Sub

    Public Overrides ReadOnly Property FieldInfo() As cCollection
        Get
            Return m_FieldInfo
        End Get
    End Property

    ''' <summary>
    ''' Sets the table name on each instance, but registers the twelve columns only while the shared
    ''' list is still Nothing, so later instances reuse the first instance's list.
    ''' </summary>
    Public Sub New()
        TableName = "WastageBookDet"
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("HeaderID", cFieldInfo.enumdbFieldType.BIGINT, 0, 6, False, String.Empty)
            Me.AddField("PluNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, True, String.Empty)
            Me.AddField("Quantity", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)
            Me.AddField("PriceLevel", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)
            Me.AddField("RetailPrice", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            Me.AddField("Description", cFieldInfo.enumdbFieldType.nVarCharField, 0, 60, False, String.Empty)
            Me.AddField("Weight", cFieldInfo.enumdbFieldType.NumericField, 4, 20, False, String.Empty)
            Me.AddField("TotalValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            Me.AddField("StockQty", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            Me.AddField("ModifierNo", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)
            Me.AddField("ModifierFactor", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
        End If

    End Sub

    ''' <summary>
    ''' In-memory copy of one row with public fields, filled by InitFromDataBase, by
    ''' DecodeTrackInfoReply or by the caller before AddRecord.
    ''' </summary>
    Public Class cWastageBookDetRec
        Public m_lID As Long
        Public m_lHeaderID As Long
        Public m_lPluNo As Long
        Public m_iQuantity As Integer
        Public m_dStockQty As Double
        Public m_iPriceLevel As Integer
        Public m_iModifierNo As Integer
        Public m_dRetailPrice As Double
        Public m_szDescription As String
        Public m_dWeight As Double
        Public m_dTotalValue As Double
        Public m_dModifierFactor As Double

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Copies all twelve values from objRec field by field; objRec must not be Nothing, or
        ''' reading its first member throws.
        ''' </summary>
        Public Sub Copy(ByVal objRec As cWastageBookDet.cWastageBookDetRec)
            m_lID = objRec.m_lID
            m_lHeaderID = objRec.m_lHeaderID
            m_lPluNo = objRec.m_lPluNo
            m_iQuantity = objRec.m_iQuantity
            m_iPriceLevel = objRec.m_iPriceLevel
            m_iModifierNo = objRec.m_iModifierNo
            m_dRetailPrice = objRec.m_dRetailPrice
            m_szDescription = objRec.m_szDescription
            m_dWeight = objRec.m_dWeight
            m_dTotalValue = objRec.m_dTotalValue
            m_dStockQty = objRec.m_dStockQty
            m_dModifierFactor = objRec.m_dModifierFactor
        End Sub

        ''' <summary>
        ''' Reads the current row of rst by column name without moving the cursor, so rst must
        ''' already be open and positioned, as it is in the loop in
        ''' cWastageBookHead.InitFromDataBase.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal rst As cWastageBookDet)
            m_lID = rst.LongValue("ID")
            m_lHeaderID = rst.LongValue("HeaderID")
            m_lPluNo = rst.LongValue("PLUNo")
            m_iQuantity = rst.IntValue("Quantity")
            m_iPriceLevel = rst.LongValue("PriceLevel")
            m_iModifierNo = rst.IntValue("ModifierNo")
            m_dRetailPrice = rst.DoubleValue("RetailPrice")
            m_szDescription = rst.StringValue("Description")
            m_dWeight = rst.DoubleValue("Weight")
            m_dTotalValue = rst.DoubleValue("TotalValue")
            m_dStockQty = rst.DoubleValue("StockQty")
            m_dModifierFactor = rst.DoubleValue("ModifierFactor")
        End Sub

        ''' <summary>
        ''' Parses one chunk made by TrackInfoReply: splitting on Chr(6) gives the marker at index 0
        ''' and the twelve values at indexes 1 to 12, in the order they were written. Empty or
        ''' missing parts are skipped, so those members keep their previous values, and parts past
        ''' index 12 are ignored.
        ''' </summary>
        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arr As String()
            arr = Split(szData, Chr(6))
            For Index As Integer = 0 To arr.Length - 1
                If arr(Index) IsNot Nothing AndAlso arr(Index).Length > 0 Then
                    Select Case Index
                        Case 0            'Marker Field
                        Case 1
                            m_lID = EposDatabase.cUtilities.StringToLong(arr(Index))
                        Case 2
                            m_lHeaderID = EposDatabase.cUtilities.StringToLong(arr(Index))
                        Case 3
                            m_lPluNo = EposDatabase.cUtilities.StringToLong(arr(Index))
                        Case 4
                            m_iQuantity = EposDatabase.cUtilities.StringToInt(arr(Index))
                        Case 5
                            m_iPriceLevel = EposDatabase.cUtilities.StringToInt(arr(Index))
                        Case 6
                            m_dRetailPrice = EposDatabase.cUtilities.StringToDouble(arr(Index))
                        Case 7
                            m_szDescription = EposDatabase.cUtilities.StringtoString(arr(Index))
                        Case 8
                            m_dWeight = EposDatabase.cUtilities.StringToDouble(arr(Index))
                        Case 9
                            m_dTotalValue = EposDatabase.cUtilities.StringToDouble(arr(Index))
                        Case 10
                            m_dStockQty = EposDatabase.cUtilities.StringToDouble(arr(Index))
                        Case 11
                            m_iModifierNo = EposDatabase.cUtilities.StringToInt(arr(Index))
                        Case 12
                            m_dModifierFactor = EposDatabase.cUtilities.StringToDouble(arr(Index))
                    End Select
                End If
            Next

        End Sub

        ''' <summary>
        ''' Writes "D" and then the twelve values, separated by Chr(6) and ended by Chr(7), so that
        ''' several records can be joined and split apart later. For example, ID 4, HeaderID 9 and
        ''' PluNo 120 give D, 4, 9, 120 joined by Chr(6). Nothing is escaped, so Description must
        ''' not contain Chr(6) or Chr(7).
        ''' </summary>
        Public Function TrackInfoReply() As String
            Dim szData As String
            'Send the data

            szData = ""
            szData += "D" & Chr(6) & m_lID & Chr(6)
            szData += CStr(m_lHeaderID) & Chr(6)
            szData += CStr(m_lPluNo) & Chr(6)
            szData += CStr(m_iQuantity) & Chr(6)
            szData += CStr(m_iPriceLevel) & Chr(6)
            ' CStr formats a Double using the current culture, so the decimal separator follows
            ' the machine's settings.
            szData += CStr(m_dRetailPrice) & Chr(6)
            szData += m_szDescription & Chr(6)
            szData += CStr(m_dWeight) & Chr(6)
            szData += CStr(m_dTotalValue) & Chr(6)
            szData += CStr(m_dStockQty) & Chr(6)
            szData += CStr(m_iModifierNo) & Chr(6)
            szData += CStr(m_dModifierFactor)

            TrackInfoReply = szData & Chr(7)

        End Function

        ''' <summary>
        ''' Returns the result of rst.Update, or False when the query does not open; rst is closed
        ''' in both cases. Without bConsolidate, the query matches no row unless a row has ID -1, so
        ''' a new row is normally added. With bConsolidate, the query looks for a row with the same
        ''' HeaderID, PluNo, PriceLevel and ModifierNo.
        ''' </summary>
        Public Function AddRecord(ByVal rst As cWastageBookDet, ByVal bConsolidate As Boolean) As Boolean
            Dim bReturn As Boolean
            Dim szSQL As String

            bReturn = False
            szSQL = "Select * From WastageBookDet Where ID=-1"
            If bConsolidate = True Then
                szSQL = "Select * From WastageBookDet Where HeaderID=" & CStr(m_lHeaderID) & " AND PluNo=" & CStr(m_lPluNo) & " AND PriceLevel=" & CStr(m_iPriceLevel) & " AND ModifierNo=" & CStr(m_iModifierNo)
            End If

            If rst.Open(szSQL, False) Then
                ' No matching row: every column except ID is written, because this method never
                ' sets ID.
                If rst.EOF() Then
                    rst.AddNew()
                    rst.Fields("HeaderID") = m_lHeaderID
                    rst.Fields("PluNo") = m_lPluNo
                    rst.Fields("Quantity") = m_iQuantity
                    rst.Fields("PriceLevel") = m_iPriceLevel
                    rst.Fields("RetailPrice") = m_dRetailPrice
                    rst.Fields("Description") = m_szDescription
                    rst.Fields("Weight") = m_dWeight
                    rst.Fields("TotalValue") = m_dTotalValue
                    rst.Fields("StockQty") = m_dStockQty
                    rst.Fields("ModifierNo") = m_iModifierNo
                    rst.Fields("ModifierFactor") = m_dModifierFactor
                Else
                    ' A match exists, so the current row (the first one returned if several match)
                    ' gets this record's Quantity, Weight, TotalValue and StockQty added to its
                    ' stored values, and its other columns stay as stored. Example: stored
                    ' Quantity 2 and Weight 1.5 plus incoming 3 and 0.25 give 5 and 1.75.
                    rst.Edit()
                    rst.Fields("Quantity") = rst.IntValue("Quantity") + m_iQuantity
                    rst.Fields("Weight") = rst.DoubleValue("Weight") + m_dWeight
                    rst.Fields("TotalValue") = rst.DoubleValue("TotalValue") + m_dTotalValue
                    rst.Fields("StockQty") = rst.DoubleValue("StockQty") + m_dStockQty
                End If
                bReturn = rst.Update
            End If
            rst.Close()

            Return bReturn

        End Function

    End Class

End Class
