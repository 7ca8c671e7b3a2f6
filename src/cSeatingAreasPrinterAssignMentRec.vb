''' <summary>
''' Kitchen printer (KP) and kitchen screen (KV) mappings for one seating area, with slots numbered
''' 1 to 16. Filled from a row by InitFromDatabase. Until then every slot is 0.
''' </summary>
Public Class cSeatingAreasPrinterAssignMentRec

    Private m_lAreaNo As Integer
    ''' <summary>
    ''' Sized 16, so the array has 17 elements. Slot 0 is never used, which lets the device number
    ''' serve directly as the index.
    ''' </summary>
    Private m_iKPMapping(16) As Integer
    Private m_iKVMapping(16) As Integer
    Private m_iUseIfBillDivide As Integer
    Private m_bOverrideKPAssignment As Boolean
    Private m_bOverrideKVAssignment As Boolean

    Public Property UseIfBillDivide() As Integer
        Get
            Return m_iUseIfBillDivide
        End Get
        Set(ByVal Value As Integer)
            m_iUseIfBillDivide = Value
        End Set
    End Property

    Public Property OverrideKPAssignment() As Boolean
        Get
            Return m_bOverrideKPAssignment
        End Get
        Set(ByVal Value As Boolean)
            m_bOverrideKPAssignment = Value
        End Set
    End Property

    Public Property OverrideKVAssignment() As Boolean
        Get
            Return m_bOverrideKVAssignment
        End Get
        Set(ByVal Value As Boolean)
            m_bOverrideKVAssignment = Value
        End Set
    End Property


    Public Property AreaNo() As Integer
        Get
            Return m_lAreaNo
        End Get
        Set(ByVal value As Integer)
            m_lAreaNo = value
        End Set
    End Property

    ''' <summary>
    ''' Default property, so rec(n) reads the KP mapping for slot n. An out-of-range n reads as 0
    ''' and writes are silently dropped.
    ''' </summary>
    Default Public Property KPMapping(ByVal iKpNo As Integer) As Integer
        Get
            If iKpNo >= 1 And iKpNo <= 16 Then
                Return m_iKPMapping(iKpNo)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If iKpNo >= 1 And iKpNo <= 16 Then
                m_iKPMapping(iKpNo) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same 1 to 16 range rule as KPMapping. Out-of-range reads give 0 and writes are ignored.
    ''' </summary>
    Public Property KVMapping(ByVal iKvNo As Integer) As Integer
        Get
            If iKvNo >= 1 And iKvNo <= 16 Then
                Return m_iKVMapping(iKvNo)
            Else
                Return 0
            End If
        End Get
        Set(ByVal value As Integer)
            If iKvNo >= 1 And iKvNo <= 16 Then
                m_iKVMapping(iKvNo) = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Reads the row the recordset is currently on. The caller positions it and keeps it open.
    ''' </summary>
    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lAreaNo = dbRec.IntValue("AreaNo")

        m_bOverrideKPAssignment = dbRec.BoolValue("OverRideKPAssignment")
        m_bOverrideKVAssignment = dbRec.BoolValue("OverRideKVAssignment")
        m_iUseIfBillDivide = dbRec.IntValue("UseIfBillDivide")

        ' Each column is read with -1 as the second argument to Fields. An in-range slot may
        ' therefore hold -1, which differs from the 0 an out-of-range slot number returns.
        m_iKPMapping(1) = dbRec.Fields("KP01MapsTo", -1)
        m_iKPMapping(2) = dbRec.Fields("KP02MapsTo", -1)
        m_iKPMapping(3) = dbRec.Fields("KP03MapsTo", -1)
        m_iKPMapping(4) = dbRec.Fields("KP04MapsTo", -1)
        m_iKPMapping(5) = dbRec.Fields("KP05MapsTo", -1)
        m_iKPMapping(6) = dbRec.Fields("KP06MapsTo", -1)
        m_iKPMapping(7) = dbRec.Fields("KP07MapsTo", -1)
        m_iKPMapping(8) = dbRec.Fields("KP08MapsTo", -1)
        m_iKPMapping(9) = dbRec.Fields("KP09MapsTo", -1)
        m_iKPMapping(10) = dbRec.Fields("KP10MapsTo", -1)
        m_iKPMapping(11) = dbRec.Fields("KP11MapsTo", -1)
        m_iKPMapping(12) = dbRec.Fields("KP12MapsTo", -1)
        m_iKPMapping(13) = dbRec.Fields("KP13MapsTo", -1)
        m_iKPMapping(14) = dbRec.Fields("KP14MapsTo", -1)
        m_iKPMapping(15) = dbRec.Fields("KP15MapsTo", -1)
        m_iKPMapping(16) = dbRec.Fields("KP16MapsTo", -1)

        m_iKVMapping(1) = dbRec.Fields("KV01MapsTo", -1)
        m_iKVMapping(2) = dbRec.Fields("KV02MapsTo", -1)
        m_iKVMapping(3) = dbRec.Fields("KV03MapsTo", -1)
        m_iKVMapping(4) = dbRec.Fields("KV04MapsTo", -1)
        m_iKVMapping(5) = dbRec.Fields("KV05MapsTo", -1)
        m_iKVMapping(6) = dbRec.Fields("KV06MapsTo", -1)
        m_iKVMapping(7) = dbRec.Fields("KV07MapsTo", -1)
        m_iKVMapping(8) = dbRec.Fields("KV08MapsTo", -1)
        m_iKVMapping(9) = dbRec.Fields("KV09MapsTo", -1)
        m_iKVMapping(10) = dbRec.Fields("KV10MapsTo", -1)
        m_iKVMapping(11) = dbRec.Fields("KV11MapsTo", -1)
        m_iKVMapping(12) = dbRec.Fields("KV12MapsTo", -1)
        m_iKVMapping(13) = dbRec.Fields("KV13MapsTo", -1)
        m_iKVMapping(14) = dbRec.Fields("KV14MapsTo", -1)
        m_iKVMapping(15) = dbRec.Fields("KV15MapsTo", -1)
        m_iKVMapping(16) = dbRec.Fields("KV16MapsTo", -1)

    End Sub

End Class
