' Maps one line of an EFT transaction to the EFTTransactionsDet table and reads and writes it. The
' outer class describes the table's columns and its index to the cRecordset base class. The nested
' record class loads a row into plain fields, then writes it back. AddDetRec inserts or updates a
' row, matching on HeaderID plus LineNum. MarkAsProcessed sets the ProcessedOnPOS flag on the row
' matching ID. Each write method opens its own cEFTTransactionsDet, does its work and closes it
' before returning.
Imports System.Data.SqlServerCe

Public Class cEFTTransactionsDet
    Inherits cRecordset

    ''' <summary>
    ''' These collections are Shared, so every instance of this table class uses the same field,
    ''' program and index descriptions, and the constructor fills each one only once.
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
    ''' The first construction in a process builds the shared metadata. Later instances find the
    ''' collections already set and only set TableName.
    ''' </summary>
    Public Sub New()
        MyBase.new()

        Me.TableName = "EFTTransactionsDet"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection
        End If

        If (m_FieldInfo Is Nothing) Then
            m_FieldInfo = New cCollection
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6)
            AddField("HeaderID", cFieldInfo.enumdbFieldType.BIGINT, 0, 6)
            AddField("LineNum", cFieldInfo.enumdbFieldType.Int, 0, 6)
            AddField("DateTimeSent", cFieldInfo.enumdbFieldType.DateTime, 0, 6)
            AddField("ResponseCode", cFieldInfo.enumdbFieldType.VarCharField, 0, 10)
            AddField("TenderType", cFieldInfo.enumdbFieldType.VarCharField, 0, 6)
            AddField("TransactionType", cFieldInfo.enumdbFieldType.VarCharField, 0, 6)
            AddField("CurrencyCode", cFieldInfo.enumdbFieldType.VarCharField, 0, 6)
            ' TransactionValue, Gratuity and InitialValue are the only fields given 2 as the third
            ' AddField argument. They are read back through DecimalValue.
            AddField("TransactionValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
            AddField("AuthCode", cFieldInfo.enumdbFieldType.VarCharField, 0, 30)
            AddField("CardScheme", cFieldInfo.enumdbFieldType.VarCharField, 0, 50)
            AddField("Token", cFieldInfo.enumdbFieldType.VarCharField, 0, 80)
            AddField("AuthMessage", cFieldInfo.enumdbFieldType.VarCharField, 0, 80)
            AddField("PanIIN", cFieldInfo.enumdbFieldType.VarCharField, 0, 30)
            AddField("PanLastFour", cFieldInfo.enumdbFieldType.VarCharField, 0, 30)
            AddField("Gratuity", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
            AddField("ProcessedOnPOS", cFieldInfo.enumdbFieldType.BitField, 0, 1)
            AddField("InitialValue", cFieldInfo.enumdbFieldType.NumericField, 2, 10)
        End If

        If (m_CollIndexes Is Nothing) Then
            m_CollIndexes = New cCollection
            ' This index covers the same HeaderID and LineNum pair that AddDetRec uses to find an
            ' existing row.
            AddIndex(1, New String() {"HeaderID", "LineNum"})
        End If

    End Sub

    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Holds one detail row in memory. cEFTTransactionHeadRec gathers these into its m_arrDetails
    ''' array and totals them.
    ''' </summary>
    Public Class cEFTTransactionDetRec
        Public m_lID As Long
        Public m_lHeaderID As Long
        Public m_iLineNum As Integer
        Public m_dtDateTimeSent As DateTime

        Public m_szResponseCode As String
        Public m_szTenderType As String
        Public m_szTransactionType As String
        Public m_szCurrencyCode As String
        Public m_dTransactionValue As Decimal
        Public m_szAuthCode As String
        Public m_szCardScheme As String
        Public m_szToken As String
        Public m_szAuthMessage As String
        Public m_szPanIIN As String
        Public m_szPanLastFour As String
        Public m_dGratuity As Decimal
        Public m_dInitialValue As Decimal
        Public m_bProcessedOnPOS As Boolean

        ''' <summary>
        ''' Copies each column into the matching field by name. The record can then be totalled or
        ''' written back without keeping the recordset open.
        ''' </summary>
        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_lID = dbRec.LongValue("ID")
            m_lHeaderID = dbRec.LongValue("HeaderID")
            m_iLineNum = dbRec.IntValue("LineNum")
            m_dtDateTimeSent = dbRec.DateValue("DateTimeSent")
            m_szResponseCode = dbRec.StringValue("ResponseCode")
            m_szTenderType = dbRec.StringValue("TenderType")
            m_szTransactionType = dbRec.StringValue("TransactionType")
            m_szCurrencyCode = dbRec.StringValue("CurrencyCode")
            m_dTransactionValue = dbRec.DecimalValue("TransactionValue")
            m_szAuthCode = dbRec.StringValue("AuthCode")
            m_szCardScheme = dbRec.StringValue("CardScheme")
            m_szToken = dbRec.StringValue("Token")
            m_szAuthMessage = dbRec.StringValue("AuthMessage")
            m_szPanIIN = dbRec.StringValue("PanIIN")
            m_szPanLastFour = dbRec.StringValue("PanLastFour")
            m_dGratuity = dbRec.DecimalValue("Gratuity")
            m_bProcessedOnPOS = dbRec.BoolValue("ProcessedOnPOS")
            m_dInitialValue = dbRec.DecimalValue("InitialValue")
        End Sub

        ''' <summary>
        ''' Looks up the row by m_lID and sets only ProcessedOnPOS. Returns False when the query
        ''' fails to open or Update fails. When no row has that ID, nothing is written and the
        ''' result stays True. The recordset is closed on every path.
        ''' </summary>
        Public Function MarkAsProcessed() As Boolean
            Dim bRet As Boolean = True

            Dim dbRec As New cEFTTransactionsDet
            If dbRec.Open("Select * From EFTTransactionsDet Where ID=" & m_lID) = True Then
                If dbRec.EOF = False Then
                    dbRec.Edit()
                    dbRec.Fields("ProcessedOnPOS") = True

                    If dbRec.Update = False Then
                        bRet = False
                    End If
                End If
            Else
                bRet = False
            End If

            dbRec.Close()

            Return bRet
        End Function

        ''' <summary>
        ''' Performs an upsert keyed on HeaderID and LineNum. Returns False only when the query
        ''' fails to open or Update fails. szSageRef is used only in the log text.
        ''' </summary>
        Public Function AddDetRec(ByVal szAppPath As String, ByVal szSageRef As String) As Boolean
            Dim bRet As Boolean = True

            Dim bAdding As Boolean = False

            Dim dbRec As New cEFTTransactionsDet
            If dbRec.Open("Select * From EFTTransactionsDet Where HeaderID=" & m_lHeaderID & " AND LineNum=" & m_iLineNum) = True Then
                ' An empty result means the line is new. HeaderID, LineNum, DateTimeSent,
                ' ProcessedOnPOS and InitialValue are written only on insert. A later call
                ' therefore keeps the first InitialValue and does not clear a ProcessedOnPOS flag
                ' set by MarkAsProcessed.
                If dbRec.EOF = True Then
                    bAdding = True

                    dbRec.AddNew()

                    dbRec.Fields("HeaderID") = m_lHeaderID
                    dbRec.Fields("LineNum") = m_iLineNum
                    dbRec.Fields("DateTimeSent") = m_dtDateTimeSent

                    dbRec.Fields("ProcessedOnPOS") = m_bProcessedOnPOS
                    dbRec.Fields("InitialValue") = m_dInitialValue
                Else
                    dbRec.Edit()
                End If

                ' These columns are written on both insert and update, so they always reflect the
                ' latest values from the EFT response.
                dbRec.Fields("Token") = m_szToken
                dbRec.Fields("ResponseCode") = m_szResponseCode
                dbRec.Fields("TenderType") = m_szTenderType
                dbRec.Fields("TransactionType") = m_szTransactionType
                dbRec.Fields("CurrencyCode") = m_szCurrencyCode
                dbRec.Fields("AuthCode") = m_szAuthCode
                dbRec.Fields("CardScheme") = m_szCardScheme
                dbRec.Fields("TransactionValue") = m_dTransactionValue
                dbRec.Fields("AuthMessage") = m_szAuthMessage
                dbRec.Fields("PanIIN") = m_szPanIIN
                dbRec.Fields("PanLastFour") = m_szPanLastFour
                dbRec.Fields("Gratuity") = m_dGratuity


                ' When every assigned value equals what is stored, no update is issued, nothing is
                ' logged and the call counts as a success.
                If dbRec.DataHasChanged = True Then
                    If bAdding = True Then
                        cLog.Log(szAppPath, cLog.eLogType.eBillManager, "SagePay Adding Details Line: " & m_iLineNum & " Ref: " & szSageRef & " RespCode: " & m_szResponseCode & " Value: " & m_dTransactionValue & " Grat: " & m_dGratuity)
                    Else
                        cLog.Log(szAppPath, cLog.eLogType.eBillManager, "SagePay Updating Details Line: " & m_iLineNum & " Ref: " & szSageRef & " RespCode: " & m_szResponseCode & " Value: " & m_dTransactionValue & " Grat: " & m_dGratuity)
                    End If

                    If dbRec.Update = False Then
                        bRet = False
                    End If
                Else
                    bRet = True
                End If

            Else
                bRet = False
            End If

            dbRec.Close()

            Return bRet
        End Function
    End Class
End Class
