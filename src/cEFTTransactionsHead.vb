' Maps EFT transaction headers to the EFTTransactionsHead table and gathers their detail lines
' from EFTTransactionsDet. The outer class describes the columns and the PosReference index, and
' can empty the header, detail and complete tables together. The nested record loads a header row
' and fills m_arrDetails through InitDetails. It then answers questions about the lines: amounts
' left to pay, totals, and whether any line needs or has had processing. Update inserts a header
' and captures its new ID, which InitDetails and UpdateTotalValue use as HeaderID. The mark and
' update methods find the row by EFTReference.
Imports System.Data.SqlServerCe


Public Class cEFTTransactionsHead
    Inherits cRecordset

    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollProgramInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    Private Shared m_Cache As Hashtable = Nothing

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
    ''' The first construction fills the shared field and index collections. Later instances reuse
    ''' them.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        Me.TableName = "EFTTransactionsHead"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("DateTimeSent", cFieldInfo.enumdbFieldType.DateTime, 0, 6)
            AddField("TenderType", cFieldInfo.enumdbFieldType.Int, 0, 40)
            AddField("ValueSent", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
            AddField("PosReference", cFieldInfo.enumdbFieldType.VarCharField, 0, 40)
            AddField("EFTReference", cFieldInfo.enumdbFieldType.VarCharField, 0, 40)

            AddField("TrackType", cFieldInfo.enumdbFieldType.Int, 0, 1)
            AddField("TrackOffset", cFieldInfo.enumdbFieldType.Int, 0, 1)
            AddField("TrackPOS", cFieldInfo.enumdbFieldType.Int, 0, 1)
            AddField("Deleted", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("TransGUID", cFieldInfo.enumdbFieldType.VarCharField, 0, 50)
            AddField("Complete", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("TransType", cFieldInfo.enumdbFieldType.Int, 0, 40)
            AddField("FailCount", cFieldInfo.enumdbFieldType.Int, 0, 40)
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            AddIndex(1, New String() {"PosReference"})
        End If

    End Sub


    ''' <summary>
    ''' Empties three tables in turn: this header table, then EFTTransactionsDet, then the table
    ''' behind cEFTTransactionsComplete.
    ''' </summary>
    Public Sub ClearAllTables()

        DeleteALL()

        Dim dbRecDet As New cEFTTransactionsDet
        dbRecDet.DeleteALL()

        Dim dbRecComp As New cEFTTransactionsComplete
        dbRecComp.DeleteALL()

    End Sub

    Public Overrides Sub UpdateCache()

    End Sub

    Public Class cEFTTransactionHeadRec
        Public m_lID As Long
        Public m_dtDateTimeSent As Date
        Public m_eTenderType As eTenderTypes
        Public m_eTransType As eTransType
        Public m_dValue As Decimal

        Public m_szPosReference As String = String.Empty
        Public m_szEFTRef As String = String.Empty
        Public m_eTrackType As cTransaction.eTrackType
        Public m_lTrackOffset As Long
        Public m_iTrackPOS As Integer
        Public m_bDeleted As Boolean
        Public m_szTransGUID As String = String.Empty
        Public m_bComplete As Boolean = False
        Public m_arrDetails() As cEFTTransactionsDet.cEFTTransactionDetRec
        Public m_iFailCount As Integer = 0

        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_dtDateTimeSent = dbRec.DateValue("DateTimeSent")
            ' TenderType, TrackType and TransType are stored as integers and assigned straight
            ' into enum fields, so their stored values must match the enum members.
            m_eTenderType = dbRec.IntValue("TenderType")
            m_dValue = dbRec.DecimalValue("ValueSent")
            m_szPosReference = dbRec.StringValue("PosReference")
            m_szEFTRef = dbRec.StringValue("EFTReference")
            m_eTrackType = dbRec.IntValue("TrackType")
            m_lTrackOffset = dbRec.LongValue("TrackOffset")
            m_iTrackPOS = dbRec.IntValue("TrackPOS")
            m_bDeleted = dbRec.BoolValue("Deleted")
            m_szTransGUID = dbRec.StringValue("TransGUID")
            m_bComplete = dbRec.BoolValue("Complete")
            m_eTransType = dbRec.IntValue("TransType")
            m_iFailCount = dbRec.IntValue("FailCount")
        End Sub

        Public Class cLeftToPayValues
            Public m_dTransVal As Decimal
            Public m_dGratuityValue As Decimal
        End Class

        ''' <summary>
        ''' Sums across all detail lines. It takes TransactionValue minus InitialValue from each
        ''' line and adds up Gratuity separately. For example, lines (20, 15, tip 2) and (10, 10,
        ''' tip 0) give a m_dTransVal of 5 and a m_dGratuityValue of 2. With no details, both are 0.
        ''' </summary>
        Public Function LeftToPay() As cLeftToPayValues
            Dim objAns As New cLeftToPayValues

            objAns.m_dGratuityValue = 0
            objAns.m_dTransVal = 0

            If m_arrDetails Is Nothing = False Then
                For Each objDet In m_arrDetails
                    objAns.m_dTransVal += objDet.m_dTransactionValue - objDet.m_dInitialValue
                    objAns.m_dGratuityValue += objDet.m_dGratuity
                Next
            End If

            Return objAns
        End Function


        ''' <summary>
        ''' Checks lines in array order and skips any already processed on the POS. The first
        ''' unprocessed line with code A returns True, and one with code X returns False. Code N
        ''' returns True only when the whole header's LeftToPay is non-zero; otherwise the scan
        ''' moves on. Other codes are passed over.
        ''' </summary>
        Public ReadOnly Property AnyProcessingNeeded() As Boolean
            Get
                If m_arrDetails Is Nothing = False Then
                    For Each objDet In m_arrDetails
                        If objDet.m_bProcessedOnPOS = False Then
                            Select Case objDet.m_szResponseCode
                                Case "N"
                                    If Me.LeftToPay.m_dTransVal <> 0 Then
                                        Return True
                                    End If
                                Case "A"
                                    Return True
                                Case "X"
                                    Return False
                            End Select
                        End If
                    Next
                End If

                Return False
            End Get
        End Property

        Public ReadOnly Property EFTPaymentsTotal() As Decimal
            Get
                Dim objAns As Decimal = 0

                If m_arrDetails Is Nothing = False Then
                    For Each objDet In m_arrDetails
                        objAns += objDet.m_dTransactionValue
                    Next
                End If

                Return objAns
            End Get
        End Property

        ''' <summary>
        ''' Lines with response codes D, E, X or C are left out of this total. Every other code,
        ''' including N and A, counts in full.
        ''' </summary>
        Public ReadOnly Property EFTPaymentsTotalNotDeclined() As Decimal
            Get
                Dim objAns As Decimal = 0

                If m_arrDetails Is Nothing = False Then
                    For Each objDet In m_arrDetails
                        If objDet.m_szResponseCode <> "D" AndAlso
                           objDet.m_szResponseCode <> "E" AndAlso
                           objDet.m_szResponseCode <> "X" AndAlso
                           objDet.m_szResponseCode <> "C" Then

                            objAns += objDet.m_dTransactionValue
                        End If
                    Next
                End If

                Return objAns
            End Get
        End Property

        Public ReadOnly Property EFTTipsTotal() As Decimal
            Get
                Dim objAns As Decimal = 0

                If m_arrDetails Is Nothing = False Then
                    For Each objDet In m_arrDetails
                        objAns += objDet.m_dGratuity
                    Next
                End If

                Return objAns
            End Get
        End Property

        ''' <summary>
        ''' Uses the same rules as AnyProcessingNeeded but ignores ProcessedOnPOS, so lines already
        ''' processed also count.
        ''' </summary>
        Public ReadOnly Property AnyProcessingDone() As Boolean
            Get
                If m_arrDetails Is Nothing = False Then
                    For Each objDet In m_arrDetails
                        Select Case objDet.m_szResponseCode
                            Case "N"
                                If Me.LeftToPay.m_dTransVal <> 0 Then
                                    Return True
                                End If

                            Case "A"
                                Return True

                            Case "X"
                                Return False

                        End Select
                    Next
                End If

                Return False
            End Get
        End Property


        ''' <summary>
        ''' Appends every detail row for m_lID in LineNum order, growing the array by one per row. A
        ''' second call appends the same rows again. Returns True whenever the query opens, even
        ''' with no rows, in which case m_arrDetails stays Nothing.
        ''' </summary>
        Public Function InitDetails() As Boolean

            Dim bRet As Boolean = False

            Dim dbRec As New cEFTTransactionsDet
            If dbRec.Open("Select * From EFTTransactionsDet Where HeaderID=" & m_lID & " Order By LineNum") = True Then
                Do While dbRec.EOF = False

                    Dim objDet As New cEFTTransactionsDet.cEFTTransactionDetRec
                    objDet.InitFromDatabase(dbRec)

                    Dim iLen As Integer = 0
                    If m_arrDetails Is Nothing Then
                        iLen = 0
                    Else
                        iLen = m_arrDetails.Length
                    End If

                    ReDim Preserve m_arrDetails(iLen)
                    m_arrDetails(iLen) = objDet

                    dbRec.MoveNext()
                Loop
                bRet = True
            End If

            dbRec.Close()

            Return bRet
        End Function

        ''' <summary>
        ''' Writes each supplied line through AddDetRec, passing this header's EFT reference for
        ''' logging. A failure does not stop the loop. The result is False if any line failed, and
        ''' True for a Nothing or empty array.
        ''' </summary>
        Public Function UpdateDetails(ByVal szAppPath As String, ByVal arrDetails() As cEFTTransactionsDet.cEFTTransactionDetRec) As Boolean
            Dim bRet As Boolean = True


            If arrDetails Is Nothing = False AndAlso arrDetails.Length > 0 Then
                For Each objDet In arrDetails
                    If objDet.AddDetRec(szAppPath, m_szEFTRef) = False Then
                        bRet = False
                    End If
                Next
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' bRet starts False, so it stays False when the query fails to open or no header has this
        ''' EFTReference. The detail reset below then does not run.
        ''' </summary>
        Public Function UpdateTotalValue(ByVal dValue As Decimal, ByVal objTrans As cTransaction) As Boolean

            Dim bRet As Boolean

            Dim dbRec As New cEFTTransactionsHead
            If dbRec.Open("Select * From EFTTransactionsHead Where EFTReference='" & Replace(m_szEFTRef, "'", "''") & "'") = True Then
                If dbRec.EOF = False Then
                    dbRec.Fields("ValueSent") = dValue

                    dbRec.Fields("TrackType") = objTrans.TrackType
                    dbRec.Fields("TrackOffset") = objTrans.Offset
                    dbRec.Fields("TrackPOS") = objTrans.TransactionPos
                    dbRec.Fields("TransGUID") = objTrans.TransactionGUID

                    If dbRec.DataHasChanged = True Then
                        bRet = dbRec.Update
                    Else
                        bRet = True
                    End If
                End If
            End If

            dbRec.Close()

            If bRet = True Then
                Dim dbRecDet As New cEFTTransactionsDet
                ' Sets both values to dValue only on unprocessed N lines of this header whose
                ' InitialValue still equals TransactionValue. The invariant culture makes 12.5
                ' become "12.5" in the SQL whatever the locale.
                dbRecDet.Execute("UPDATE EFTTransactionsDet SET InitialValue=" & dValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & ", TransactionValue=" & dValue.ToString(System.Globalization.CultureInfo.InvariantCulture) & " WHERE InitialValue = TransactionValue AND ProcessedOnPOS=0 AND HeaderID=" & m_lID & " AND ResponseCode='N'", True)
            End If

            Return bRet
        End Function

        ''' <summary>
        ''' Returns True when the flag is already set, without writing. Returns the Update result
        ''' when the flag was just set. Returns False when the query fails to open or no row
        ''' matches. Quotes in the reference are doubled for the SQL literal.
        ''' </summary>
        Public Function MarkAsDeleted() As Boolean

            Dim bRet As Boolean

            Dim dbRec As New cEFTTransactionsHead
            If dbRec.Open("Select * From EFTTransactionsHead Where EFTReference='" & Replace(m_szEFTRef, "'", "''") & "'") = True Then
                If dbRec.EOF = False Then
                    If dbRec.BoolValue("Deleted") = False Then
                        dbRec.Fields("Deleted") = True

                        bRet = dbRec.Update()
                    Else
                        bRet = True
                    End If
                End If
            End If

            dbRec.Close()

            Return bRet
        End Function

        ''' <summary>
        ''' Follows the same pattern as MarkAsDeleted, but for the Complete flag.
        ''' </summary>
        Public Function MarkAsComplete() As Boolean

            Dim bRet As Boolean

            Dim dbRec As New cEFTTransactionsHead
            If dbRec.Open("Select * From EFTTransactionsHead Where EFTReference='" & Replace(m_szEFTRef, "'", "''") & "'") = True Then
                If dbRec.EOF = False Then
                    If dbRec.BoolValue("Complete") = False Then
                        dbRec.Fields("Complete") = True

                        bRet = dbRec.Update()
                    Else
                        bRet = True
                    End If
                End If
            End If

            dbRec.Close()

            Return bRet
        End Function
        ''' <summary>
        ''' Inserts a header only when none has this EFTReference. If one exists, nothing is
        ''' written, a failure is logged and False is returned.
        ''' </summary>
        Public Function Update(ByVal szAppPath As String) As Boolean
            Dim bRet As Boolean

            Dim dbRec As New cEFTTransactionsHead
            If dbRec.Open("Select * From EFTTransactionsHead Where EFTReference='" & Replace(m_szEFTRef, "'", "''") & "'") = True Then
                If dbRec.EOF = True Then
                    dbRec.AddNew()
                    dbRec.Fields("DateTimeSent") = m_dtDateTimeSent
                    dbRec.Fields("TenderType") = m_eTenderType
                    dbRec.Fields("TransType") = m_eTransType
                    dbRec.Fields("ValueSent") = m_dValue
                    dbRec.Fields("PosReference") = m_szPosReference
                    dbRec.Fields("EFTReference") = m_szEFTRef
                    dbRec.Fields("TrackType") = m_eTrackType
                    dbRec.Fields("TrackOffset") = m_lTrackOffset
                    dbRec.Fields("TrackPOS") = m_iTrackPOS
                    dbRec.Fields("Deleted") = m_bDeleted
                    dbRec.Fields("TransGUID") = m_szTransGUID
                    dbRec.Fields("Complete") = m_bComplete
                    dbRec.Fields("FailCount") = m_iFailCount

                    bRet = dbRec.Update()
                    If bRet = True Then
                        cLog.Log(szAppPath, cLog.eLogType.eBillManager, "Added Header Ref: " & m_szEFTRef & " PosRef: " & m_szPosReference & " Value: " & m_dValue)

                        ' The new key is stored in m_lID, which InitDetails and UpdateTotalValue
                        ' use to find this header's detail rows.
                        m_lID = dbRec.GetID
                    Else
                        cLog.Log(szAppPath, cLog.eLogType.eBillManager, "Failed To Add Header Ref: " & m_szEFTRef & " PosRef: " & m_szPosReference & " Value: " & m_dValue)
                    End If
                Else
                    cLog.Log(szAppPath, cLog.eLogType.eBillManager, "Failed To Open EFTTransactionsHead Ref: " & m_szEFTRef & " PosRef: " & m_szPosReference & " Value: " & m_dValue)
                End If
            End If

            dbRec.Close()

            Return bRet
        End Function

        ''' <summary>
        ''' These values are stored as integers in the TenderType column.
        ''' </summary>
        Public Enum eTenderTypes
            eUnknown = 0
            eCard = 1
            eCASH = 2
        End Enum

        ''' <summary>
        ''' These values are stored as integers in the TransType column.
        ''' </summary>
        Public Enum eTransType
            eUnknown = 0
            eSale = 1
            eRefund = 2
        End Enum
    End Class
End Class
