Option Strict On
Imports CustomControl

''' <summary>
''' Holds one print group row in memory. It also serves as an IComparer that orders records by
''' PrintOrder, in the direction set by SortOrder on the comparer instance itself.
''' </summary>
Public Class cPrintGroupRec
    Implements IComparer

    Enum eSortType
        eSortPrintOrderAssending
        eSortPrintOrderDesending
    End Enum

    ''' <summary>
    ''' Defaults to eSortPrintOrderAssending, the enum's first member with value 0.
    ''' </summary>
    Private m_eSortType As eSortType

    ''' <summary>
    ''' These public flags are filled from bits of the Flags1 column in InitFromDatabase.
    ''' </summary>
    Public m_lPrintGroupNo As Integer
    Private m_szDescription As String = String.Empty
    Public m_bPrintDblHeight As Boolean
    Public m_bPrintDblWidth As Boolean
    Public m_bPrintBold As Boolean
    Public m_bPrintRed As Boolean
    Public m_bUpdateCourseStatus As Boolean
    Private m_szJournalText As String = String.Empty
    Private m_lStatusColour As Long
    Private m_eResStatusCode As cTransaction.eNumResStatus
    Private m_bOverridePLUKPSetting As Boolean
    Private m_bOverridePLUKVSetting As Boolean
    ''' <summary>
    ''' Only KP and KV numbers set to True are stored, as CInt(True), which is -1 in Visual Basic.
    ''' An absent key reads as False.
    ''' </summary>
    Private m_arrSendToKP As New Dictionary(Of Byte, Integer)
    Private m_arrSendToKV As New Dictionary(Of Byte, Integer)
    '
    Private m_iPrintOrder As Integer
    Private m_iKVTicketType As Integer
    '
    Public ReadOnly Property PrintOrder() As Integer
        Get
            Return m_iPrintOrder
        End Get
    End Property
    '
    Public ReadOnly Property KVTicketType() As Integer
        Get
            Return m_iKVTicketType
        End Get
    End Property
    '
    Public Property SortOrder() As eSortType
        Get
            Return m_eSortType
        End Get
        Set(ByVal value As eSortType)
            m_eSortType = value
        End Set
    End Property
    '
    Public ReadOnly Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return String.Empty
            End If
            '
            Return m_szDescription
        End Get
    End Property
    '
    Public ReadOnly Property OverridePLUKPSetting() As Boolean
        Get
            Return m_bOverridePLUKPSetting
        End Get
    End Property
    '
    Public ReadOnly Property OverridePLUKVSetting() As Boolean
        Get
            Return m_bOverridePLUKVSetting
        End Get
    End Property
    '
    Default Public Property SendToKP(ByVal iKpNo As Byte) As Boolean
        Get
            If m_arrSendToKP.ContainsKey(iKpNo) Then
                Return CBool(m_arrSendToKP.Item(iKpNo))
            End If

            Return False
        End Get
        Set(ByVal value As Boolean)
            If m_arrSendToKP.ContainsKey(iKpNo) Then
                ' Storing the same value again does nothing. Since only True is stored, this exits
                ' when True is set on a key already present.
                If CInt(value) = m_arrSendToKP.Item(iKpNo) Then
                    Exit Property
                End If

                If value Then
                    m_arrSendToKP.Item(iKpNo) = CInt(value)
                Else
                    ' False removes the key rather than storing 0, so the dictionary holds only
                    ' enabled KPs. For example, SendToKP(3) = True adds 3 and SendToKP(3) = False
                    ' removes it.
                    m_arrSendToKP.Remove(iKpNo)
                End If
            Else
                If CBool(value) = True Then
                    m_arrSendToKP.Add(iKpNo, CInt(value))
                End If
            End If
        End Set
    End Property
    '
    Public Property SendToKV(ByVal iKvNo As Byte) As Boolean
        Get
            If m_arrSendToKV.ContainsKey(iKvNo) Then
                Return CBool(m_arrSendToKV.Item(iKvNo))
            End If

            Return False
        End Get
        Set(ByVal value As Boolean)
            ' Same storage rules as SendToKP, applied to KV numbers.
            If m_arrSendToKV.ContainsKey(iKvNo) Then
                If CInt(value) = m_arrSendToKV.Item(iKvNo) Then
                    Exit Property
                End If

                If value Then
                    m_arrSendToKV.Item(iKvNo) = CInt(value)
                Else
                    m_arrSendToKV.Remove(iKvNo)
                End If
            Else
                If CBool(value) = True Then
                    m_arrSendToKV.Add(iKvNo, CInt(value))
                End If
            End If
        End Set
    End Property
    '
    Public Property ResStatusCode() As cTransaction.eNumResStatus
        Get
            Return m_eResStatusCode
        End Get
        Set(ByVal value As cTransaction.eNumResStatus)
            m_eResStatusCode = value
        End Set
    End Property
    Public Property StatusColour() As Long
        Get
            Return m_lStatusColour
        End Get
        Set(ByVal value As Long)
            m_lStatusColour = value
        End Set
    End Property
    '
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        Dim lFlags1 As Long
        '
        m_lPrintGroupNo = CInt(dbRec.LongValue("PrintGroupNo"))
        m_szDescription = dbRec.StringValue("Description")
        '
        lFlags1 = dbRec.LongValue("Flags1")
        ' The seven Flags1 bits map in order to double height, double width, bold, red, course
        ' status, KP override and KV override. The remaining nine slots are passed False.
        cRecordset.ConvertDecimalToFlag(lFlags1, m_bPrintDblHeight, m_bPrintDblWidth, m_bPrintBold, m_bPrintRed, m_bUpdateCourseStatus, m_bOverridePLUKPSetting, m_bOverridePLUKVSetting, False, False, False, False, False, False, False, False, False)
        '
        m_szJournalText = dbRec.StringValue("JournalText")
        m_lStatusColour = dbRec.LongValue("StatusColour")
        '
        m_eResStatusCode = CType(dbRec.LongValue("ResStatusCode"), cTransaction.eNumResStatus)
        '
        'KP flags
        Dim lKPFlag As Long = dbRec.LongValue("KPFlag")
        ' The current KP settings 1 to 16 are captured, passed through ConvertDecimalToFlag with
        ' KPFlag, and written back through the setter. The setter drops every False entry, so a
        ' reused object keeps no stale KP from an earlier row.
        Dim bKpFlag16 As Boolean = Me.SendToKP(16)
        Dim bKpFlag15 As Boolean = Me.SendToKP(15)
        Dim bKpFlag14 As Boolean = Me.SendToKP(14)
        Dim bKpFlag13 As Boolean = Me.SendToKP(13)
        Dim bKpFlag12 As Boolean = Me.SendToKP(12)
        Dim bKpFlag11 As Boolean = Me.SendToKP(11)
        Dim bKpFlag10 As Boolean = Me.SendToKP(10)
        Dim bKpFlag9 As Boolean = Me.SendToKP(9)
        Dim bKpFlag8 As Boolean = Me.SendToKP(8)
        Dim bKpFlag7 As Boolean = Me.SendToKP(7)
        Dim bKpFlag6 As Boolean = Me.SendToKP(6)
        Dim bKpFlag5 As Boolean = Me.SendToKP(5)
        Dim bKpFlag4 As Boolean = Me.SendToKP(4)
        Dim bKpFlag3 As Boolean = Me.SendToKP(3)
        Dim bKpFlag2 As Boolean = Me.SendToKP(2)
        Dim bKpFlag1 As Boolean = Me.SendToKP(1)
        cRecordset.ConvertDecimalToFlag(lKPFlag, bKpFlag1, bKpFlag2, bKpFlag3, bKpFlag4, bKpFlag5, bKpFlag6, bKpFlag7, bKpFlag8, bKpFlag9, bKpFlag10, bKpFlag11, bKpFlag12, bKpFlag13, bKpFlag14, bKpFlag15, bKpFlag16)
        Me.SendToKP(16) = bKpFlag16
        Me.SendToKP(15) = bKpFlag15
        Me.SendToKP(14) = bKpFlag14
        Me.SendToKP(13) = bKpFlag13
        Me.SendToKP(12) = bKpFlag12
        Me.SendToKP(11) = bKpFlag11
        Me.SendToKP(10) = bKpFlag10
        Me.SendToKP(9) = bKpFlag9
        Me.SendToKP(8) = bKpFlag8
        Me.SendToKP(7) = bKpFlag7
        Me.SendToKP(6) = bKpFlag6
        Me.SendToKP(5) = bKpFlag5
        Me.SendToKP(4) = bKpFlag4
        Me.SendToKP(3) = bKpFlag3
        Me.SendToKP(2) = bKpFlag2
        Me.SendToKP(1) = bKpFlag1
        '
        'KV flags
        Dim lKVFlag As Long = dbRec.LongValue("KVFlag")
        ' KV works the same way for numbers 1 to 8, with the upper eight slots passed False.
        Dim bKvFlag8 As Boolean = Me.SendToKV(8)
        Dim bKvFlag7 As Boolean = Me.SendToKV(7)
        Dim bKvFlag6 As Boolean = Me.SendToKV(6)
        Dim bKvFlag5 As Boolean = Me.SendToKV(5)
        Dim bKvFlag4 As Boolean = Me.SendToKV(4)
        Dim bKvFlag3 As Boolean = Me.SendToKV(3)
        Dim bKvFlag2 As Boolean = Me.SendToKV(2)
        Dim bKvFlag1 As Boolean = Me.SendToKV(1)
        cRecordset.ConvertDecimalToFlag(lKVFlag, bKvFlag1, bKvFlag2, bKvFlag3, bKvFlag4, bKvFlag5, bKvFlag6, bKvFlag7, bKvFlag8, False, False, False, False, False, False, False, False)
        Me.SendToKV(8) = bKvFlag8
        Me.SendToKV(7) = bKvFlag7
        Me.SendToKV(6) = bKvFlag6
        Me.SendToKV(5) = bKvFlag5
        Me.SendToKV(4) = bKvFlag4
        Me.SendToKV(3) = bKvFlag3
        Me.SendToKV(2) = bKvFlag2
        Me.SendToKV(1) = bKvFlag1
        '
        m_iPrintOrder = dbRec.IntValue("PrintOrder")
        m_iKVTicketType = dbRec.IntValue("KVTicketType")
        '
    End Sub
    '
    Public ReadOnly Property JournalText() As String
        Get
            ' Falls back to the description when no journal text is set, and never returns
            ' Nothing.
            If m_szJournalText IsNot Nothing AndAlso m_szJournalText.Length > 0 Then
                Return m_szJournalText
            End If
            '
            If m_szDescription IsNot Nothing Then
                Return m_szDescription
            End If
            '
            Return String.Empty
        End Get
    End Property
    '
    Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer _
                     Implements System.Collections.IComparer.Compare

        ' If either argument is not a cPrintGroupRec, including Nothing, an ArgumentException is
        ' raised.
        If Not (TypeOf x Is cPrintGroupRec And TypeOf y Is cPrintGroupRec) Then
            Throw New ArgumentException("Objects to compare must be of type 'cPrintGroupRec'")
        End If

        Dim xAccessRight As cPrintGroupRec = CType(x, cPrintGroupRec)
        Dim yAccessRight As cPrintGroupRec = CType(y, cPrintGroupRec)

        Select Case m_eSortType
            Case eSortType.eSortPrintOrderAssending
                ' In ascending order, PrintOrder 2 against 5 returns a negative value, so 2 sorts
                ' first.
                Return xAccessRight.PrintOrder.CompareTo(yAccessRight.PrintOrder)
            Case eSortType.eSortPrintOrderDesending
                Return yAccessRight.PrintOrder.CompareTo(xAccessRight.PrintOrder)
            Case Else
                ' Any other sort type falls back to descending order.
                Return yAccessRight.PrintOrder.CompareTo(xAccessRight.PrintOrder)
        End Select

    End Function
    '
End Class
