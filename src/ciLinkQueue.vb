Imports System.Collections

''' <summary>
''' Table of pending card-payment link items. A row is identified by RecType plus Ref1 and Ref2,
''' which is the key that AddUpdateItem and RemoveItem match on.
''' </summary>
Public Class ciLinkQueue

    Inherits cRecordset

    ''' <summary>
    ''' One queue row. The string properties return "" instead of Nothing, so callers can
    ''' compare them without a null check.
    ''' </summary>
    Public Class ciLinkQueueRec

        Public Enum eType
            eUnknown
            eWorldPay
            eSagePay
        End Enum

        Private m_eType As eType

        Private m_szRef1 As String
        Private m_szRef2 As String
        Private m_dAmount As Double
        Private m_szTransGuid As String
        Private m_iTransPOS As Integer

        Public Property Ref1() As String
            Get
                if m_szRef1 is nothing then return ""
                Return m_szRef1
            End Get
            Set(ByVal Value As String)
                m_szRef1 = Value
            End Set
        End Property

        Public Property TransValue() As Double
            Get
                Return m_dAmount
            End Get
            Set(ByVal Value As Double)
                m_dAmount = Value
            End Set
        End Property

        Public Property Ref2() As String
            Get
                if m_szRef2 is nothing then return ""
                Return m_szRef2
            End Get
            Set(ByVal Value As String)
                m_szRef2 = Value
            End Set
        End Property

        Public Property TransPOS() As Integer
            Get
                Return m_iTransPOS
            End Get
            Set(ByVal Value As Integer)
                m_iTransPOS = value
            End Set
        End Property

        public property TransGUID() as string
            get
                if m_szTransGuid is nothing then return ""
                return m_szTransGuid
            end get
            set(byVAl Value as string)
                m_szTransGuid = value
            end set
        end Property

        Public Sub InitFromDataBase(ByVal rst As cRecordset)

            ' An integer that is not one of the eType members is kept as it is. It is not
            ' mapped to eUnknown.
            m_eType = rst.IntValue("RecType")
            m_szRef1 = rst.StringValue("Ref1")
            m_szRef2 = rst.StringValue("Ref2")
            m_dAmount = rst.DoubleValue("SentValue")
            m_szTransGuid = rst.StringValue("TransGUID")
            m_iTransPOS = rst.IntValue("TransPOS")

        End Sub

    End Class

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

    Public Overrides Sub UpdateCache()

    End Sub

    Public Sub New()

        MyBase.New()

        'Save the name
        TableName = "iLinkQueue"

        ' Field and index definitions are shared by all instances. Only the first constructor
        ' call builds them, and later instances reuse them.
        If m_FieldInfo Is Nothing Then

            m_FieldInfo = New cCollection

            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False)
            AddField("RecType", cFieldInfo.enumdbFieldType.Int, 0, 20, False)
            AddField("Ref1", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False)
            AddField("Ref2", cFieldInfo.enumdbFieldType.nVarCharField, 0, 30, False)
            AddField("SentValue", cFieldInfo.enumdbFieldType.NumericField, 2, 16, False)
            AddField("TransGUID", cFieldInfo.enumdbFieldType.nVarCharField, 0, 45, False)
            AddField("TransPOS", cFieldInfo.enumdbFieldType.Int, 0, 20, False)


        End If

        If m_CollIndexes Is Nothing Then

            m_CollIndexes = New cCollection

            AddIndex(1, New String() {"RecType"}, False)
            ' This index covers the three columns used by the lookups in AddUpdateItem and
            ' RemoveItem.
            AddIndex(2, New String() {"RecType", "Ref1", "Ref2"}, False)

        End If

    End Sub

    ''' <summary>
    ''' Returns every row of one type. The list is empty, never Nothing, when there are no rows
    ''' or Open fails.
    ''' </summary>
    Public function GetQueue(byVal eType As ciLinkQueue.ciLinkQueueRec.eType) As ArrayList

        Dim arrList As New ArrayList

        ' The lock is on this instance only. It keeps two threads from sharing this
        ' recordset's cursor.
        SyncLock Me

            ' Joining the enum with & writes its numeric value into the SQL. For example,
            ' eSagePay becomes RecType=2.
            If Open("Select * From " & TableName & " Where RecType=" & eType, False) Then

                While Not EOF

                    Dim TranRec As New ciLinkQueueRec

                    TranRec.InitFromDataBase(Me)

                    arrList.Add(TranRec)

                    MoveNext
                End While
            End If

            ' Close runs whether or not Open succeeded.
            Close()

        End SyncLock

        return arrList

    End Function

    ''' <summary>
    ''' Inserts or updates the row for type, Ref1 and Ref2. The key columns are written only on
    ''' insert. Value, GUID and POS are overwritten every time. Returns the result of Update, or
    ''' False when Open fails.
    ''' </summary>
    public function AddUpdateItem(byVal eType As ciLinkQueue.ciLinkQueueRec.eType, byVal szRef1 As String, _
                                    byVal szRef2 As String, _
                                    byVal dValue As Double, _
                                    byVal szTransGUID As String, _
                                    byVal iTransPOS As integer) As Boolean


        Dim rVal As Boolean = False
        SyncLock Me

            ' Doubling the quotes keeps apostrophes inside the literal. For example, O'Neil
            ' becomes 'O''Neil'.
            If Open("Select * From " & TableName & " Where RecType=" & eType & " AND Ref1='" & Replace(szRef1, "'", "''") & "' AND Ref2='" & Replace(szRef2, "'", "''") & "'", false) Then

                If EOF Then

                    AddNew()
                    Fields("RecType") = eType
                    Fields("Ref1") = szRef1
                    Fields("Ref2") = szRef2

                Else

                    Edit()

                End If

                ' These run for both the new and the edited row.
                Fields("SentValue") = dValue
                Fields("TransGUID") = szTransGUID
                Fields("TransPOS") = iTransPOS

                rVal = Update()

            End If
            
            Close()
        
        End SyncLock

        return rVal

    End function

    ''' <summary>
    ''' Deletes every row that matches all three keys.
    ''' </summary>
    public Function RemoveItem(byVal eType As ciLinkQueue.ciLinkQueueRec.eType, _
                                byVal szRef1 As String, byVal szRef2 As String) As Boolean

        Dim bRes As Boolean = False

        SyncLock Me

            If Execute("DELETE From " & TableName & " Where RecType=" & eType & " AND Ref1='" & Replace(szRef1, "'", "''") & "' AND Ref2='" & Replace(szRef2, "'", "''") & "'", True ) Then
                bRes = True
            End If

            close()

        End SyncLock

        return bRes

    end function

End Class
