' Records completed sales in the TransHistory table on top of the cRecordset base, and keeps a
' serialized copy of each sale on disk. StoreNewTrans writes the transaction to a .Bin file in the
' TodaysTransactions folder, named from the record's GUID and position. It then starts a
' low-priority thread that waits one second and calls AddRecord. AddRecord inserts or updates the
' row matching TransGUID and TransPos, trying up to five times. InitListView lists the rows newest
' ID first, with each list item carrying a cTransHistoryRec, and ClearAll empties both the table
' and the folder. Field and index definitions are shared by all instances and built by the first
' constructor call.
Imports System.Threading

Public Class cTransHistory
    Inherits cRecordset

    ''' <summary>
    ''' Shared by every instance and filled once by the first New; FieldInfo hands out this same
    ''' collection.
    ''' </summary>
    Private Shared m_FieldInfo As cCollection
    Private Shared m_CollIndexes As cCollection
    ''' <summary>
    ''' The record most recently built by StoreNewTrans; each call replaces it, and StoreTransThread
    ''' reads whatever it holds when the thread wakes.
    ''' </summary>
    Private m_objRec As cTransHistoryRec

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

    ''' <summary>
    ''' Returns Nothing, so this table supplies no program info collection, unlike cTransNo.
    ''' </summary>
    Public Overrides ReadOnly Property ProgramInfo() As cCollection
        Get
            Return Nothing
        End Get
    End Property

    Public Class cStoreNewTransResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
    End Class

    ''' <summary>
    ''' Builds six 110-wide columns, then walks every row in descending ID order, so the highest ID
    ''' shows first; Close runs only when Open succeeded.
    ''' </summary>
    Public Sub InitListView(ByVal objView As CustomControl.RoundedListview)

        objView.ClearItems()
        objView.ItemPadding = 10

        objView.AddCol(1, 1, 110, StringAlignment.Near, "TransNo")
        objView.AddCol(2, 1, 110, StringAlignment.Near, "Clerk No")
        objView.AddCol(3, 1, 110, StringAlignment.Near, "Date")
        objView.AddCol(4, 1, 110, StringAlignment.Near, "Time")
        objView.AddCol(5, 1, 110, StringAlignment.Near, "Total")
        objView.AddCol(6, 1, 110, StringAlignment.Near, "Items")

        If Me.Open("SELECT * FROM " & Me.TableName & " ORDER BY ID DESC", True) Then

            Do While EOF = False

                ' Built from the current row before MoveNext, so each list item's ItemData keeps a
                ' snapshot of its own row.
                Dim objRec As New cTransHistoryRec(Me)

                Dim objItem As New CustomControl.RoundedListview.RoundedListViewItem()

                ' One TransDate value feeds both the Date and Time columns.
                Dim dDate As Date = Me.DateValue("TransDate")

                objItem.Item(1, 1) = Me.LongValue("TransNo")
                objItem.Item(2, 1) = Me.LongValue("ClerkID")
                objItem.Item(3, 1) = cUtilities.FormatDateString(dDate, True, "/")
                objItem.Item(4, 1) = dDate.ToShortTimeString
                objItem.Item(5, 1) = Me.DoubleValue("SubTotal")
                objItem.Item(6, 1) = Me.IntValue("ItemCount")

                objItem.ItemData = objRec

                objView.AddItem(objItem)

                Me.MoveNext()

            Loop

            Me.Close()

        End If

    End Sub

    ''' <summary>
    ''' szAppPath is joined to the folder name with no separator, so it must already end with one,
    ''' as StoreNewTrans also assumes; the folder cleared is the same one StoreNewTrans writes to.
    ''' </summary>
    Public Sub ClearAll(ByVal szAppPath As String)

        Me.DeleteALL(String.Empty)
        cUtilities.DeleteFilesFromFolder(szAppPath & "TodaysTransactions", "*.*", 0)

    End Sub

    ''' <summary>
    ''' TableName is set on every instance, but the shared metadata is built only while it is still
    ''' Nothing, so later instances reuse it.
    ''' </summary>
    Public Sub New()

        Me.TableName = "TransHistory"

        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("TransGUID", cFieldInfo.enumdbFieldType.StringField, 0, 40, False, String.Empty)
            AddField("TransNo", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 10, False, String.Empty)
            AddField("TransDate", cFieldInfo.enumdbFieldType.DateTime, 0, 6, False, String.Empty)
            AddField("SubTotal", cFieldInfo.enumdbFieldType.NumericField, 2, 10, False, String.Empty)
            AddField("ItemCount", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("TransPos", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)

        End If

        If m_CollIndexes Is Nothing Then

            m_CollIndexes = New cCollection
            ' A single index on TransGUID; AddRecord looks rows up by TransGUID together with
            ' TransPos.
            Dim szFields() As String = {"TransGUID"}
            Me.AddIndex(1, szFields, False)

        End If

    End Sub

    Public Class cTransHistoryRec
        Public m_szTransGUID As String = String.Empty
        Public m_lTransNo As Long
        Public m_lClerkID As Long
        Public m_dtTransDate As Date
        Public m_dSubTotal As Double
        Public m_lItemCount As Long
        Public m_iTransPos As Integer

        ''' <summary>
        ''' GUID and position joined by a hyphen; for GUID "abc" at position 2 this gives "abc-2",
        ''' and StoreNewTrans appends ".Bin", so one GUID can have a file per position.
        ''' </summary>
        Public ReadOnly Property FileName() As String
            Get
                Return Me.m_szTransGUID & "-" & Me.m_iTransPos
            End Get
        End Property

        Public Sub InitFromDataBase(ByVal rst As cRecordset)

            Me.m_szTransGUID = rst.StringValue("TransGUID")
            Me.m_lTransNo = rst.LongValue("TransNo")
            Me.m_lClerkID = rst.LongValue("ClerkID")
            Me.m_dtTransDate = rst.DateValue("TransDate")
            Me.m_dSubTotal = rst.DoubleValue("SubTotal")
            ' ItemCount is read as an integer and widened into the Long field.
            Me.m_lItemCount = rst.IntValue("ItemCount")
            Me.m_iTransPos = rst.IntValue("TransPos")

        End Sub

        Public Sub New(ByVal rst As cRecordset)
            InitFromDataBase(rst)
        End Sub

        Public Sub New(ByVal objTrans As cTransaction, ByVal lTransNo As Long, ByVal iTransPos As Integer, ByVal objCurrentClerk As cClerkRec)

            m_iTransPos = iTransPos

            m_szTransGUID = objTrans.TransactionGUID
            m_lTransNo = lTransNo
            m_lClerkID = objTrans.ClerkCashedOffSale
            m_dtTransDate = objTrans.DateCashedOffSale
            m_dSubTotal = objTrans.SaleTotal(False, True)
            m_lItemCount = objTrans.PluCount(False, False)

            ' A sale with no cash-off clerk (ID below 1) takes the current clerk's ID when one is
            ' passed; with no current clerk the original value stays.
            If m_lClerkID < 1 Then
                If objCurrentClerk Is Nothing = False Then
                    m_lClerkID = objCurrentClerk.ClerkID
                End If
            End If

            ' Any date before year 2000, such as an unset Date (year 1), is treated as missing and
            ' replaced with the current time.
            If m_dtTransDate.Year < 2000 Then

                m_dtTransDate = Date.Now

            End If

        End Sub
    End Class

    ''' <summary>
    ''' Empty override: this table keeps no cache.
    ''' </summary>
    Public Overrides Sub UpdateCache()

    End Sub

    ''' <summary>
    ''' Returns m_bError False without writing anything when objTrans is Nothing, is an engineer
    ''' track or is flagged as wastage; only the file write and thread start can report an error.
    ''' </summary>
    Public Function StoreNewTrans(ByVal objTrans As cTransaction, ByVal szAppPath As String, ByVal lTransNo As Long, ByVal bUnattended As Boolean, ByVal iCurrentPos As Integer, ByVal objCurrentClerk As cClerkRec) As cTransHistory.cStoreNewTransResult

        Dim objRet As New cStoreNewTransResult

        If objTrans Is Nothing = False Then

            If objTrans.EngineerTrack = False Then

                If objTrans.WastageFlags.IsWastage = False Then

                    m_objRec = New cTransHistoryRec(objTrans, lTransNo, iCurrentPos, objCurrentClerk)

                    cUtilities.CreateFolder(szAppPath & "TodaysTransactions")

                    ' The return value is the written length; only a positive length moves on to
                    ' the database step.
                    Dim lLen As Long = objTrans.Serialize(szAppPath & "TodaysTransactions\" & m_objRec.FileName & ".Bin", objRet.m_szError)

                    If lLen > 0 Then

                        ' *** We can add the database record on a separate thread ***
                        Dim objRec As cTransHistoryRec = m_objRec
                        ' The lambda captures the local objRec, not m_objRec, so this call's
                        ' record is written even if a later call replaces m_objRec before the
                        ' thread wakes.
                        Dim thServerConnector As New System.Threading.Thread(Sub()
                                                                                 Thread.Sleep(1000)
                                                                                 AddRecord(objRec)
                                                                             End Sub)

                        thServerConnector.Name = "StoreTransThread"
                        thServerConnector.Priority = Threading.ThreadPriority.Lowest

                        ' Only a failure to start the thread is reported; whatever AddRecord
                        ' returns on that thread does not reach the caller.
                        Try
                            thServerConnector.Start()
                        Catch ex As Exception
                            objRet.m_bError = True
                            objRet.m_szError = ex.Message
                        End Try

                    Else

                        ' A non-positive length marks failure; the message is whatever Serialize
                        ' left in m_szError.
                        objRet.m_bError = True

                    End If

                End If

            End If

        End If

        Return objRet

    End Function

    ''' <summary>
    ''' Waits a second, then writes the shared m_objRec as it stands at that moment, which may
    ''' belong to a later call.
    ''' </summary>
    Private Sub StoreTransThread()

        Thread.Sleep(1000)

        If m_objRec Is Nothing = False Then
            AddRecord(m_objRec)
        End If

    End Sub

    ''' <summary>
    ''' Upsert keyed by TransGUID plus TransPos. Each of up to five attempts uses a fresh
    ''' cTransHistory and stops at the first successful Update. There is no pause between attempts.
    ''' A Nothing record returns False at once.
    ''' </summary>
    Public Function AddRecord(ByVal objRec As cTransHistoryRec) As Boolean

        Dim blnOK As Boolean = False

        If objRec Is Nothing = False Then

            ' *** Try up to 5 times ***
            For iCount As Integer = 1 To 5

                Dim objDB As New cTransHistory

                ' *** Make sure we don't add same record twice ***
                If objDB.Open("Select * From TransHistory Where TransGUID='" & Replace(objRec.m_szTransGUID, "'", "''") & "' AND TransPos=" & objRec.m_iTransPos, False) Then

                    ' An existing row is edited, so calling again for the same GUID and position
                    ' updates it rather than adding a duplicate; the key fields are set only on a
                    ' new row.
                    If objDB.EOF = False Then
                        objDB.Edit()
                    Else
                        objDB.AddNew()
                        objDB.Fields("TransGUID", Nothing) = objRec.m_szTransGUID
                        objDB.Fields("TransPos", Nothing) = objRec.m_iTransPos
                    End If

                    objDB.Fields("TransNo", Nothing) = objRec.m_lTransNo
                    objDB.Fields("ClerkID", Nothing) = objRec.m_lClerkID
                    objDB.Fields("TransDate", Nothing) = objRec.m_dtTransDate
                    objDB.Fields("SubTotal", Nothing) = objRec.m_dSubTotal
                    objDB.Fields("ItemCount", Nothing) = objRec.m_lItemCount

                    blnOK = objDB.Update()

                End If

                ' Close runs whether or not Open succeeded.
                objDB.Close()

                If blnOK = True Then
                    Exit For
                End If

            Next

        End If

        Return blnOK

    End Function
End Class
