Imports System
Imports System.IO.Compression
Imports CustomControl
Imports System.ServiceProcess

''' <summary>
''' Holds one IntervalAreas row plus its kitchen printer (KP) and kitchen video (KV) routing,
''' unpacked from the flag fields.
''' </summary>
Public Class cIntervalAreasRec
    Public m_lAreaNo As Integer
    Private m_szDescription As String
    Public m_bKPRedirect As Boolean
    Public m_bKVRedirect As Boolean
    Public m_lKPFlag As Long
    Public m_lKVFlag As Long
    ''' <summary>
    ''' Declared with upper bound 16, so each array has 17 elements. Element 0 is never filled;
    ''' targets 1 to 16 come from the flag value.
    ''' </summary>
    Public m_arrSendTOKP(16) As Boolean
    Public m_arrSendTOKV(16) As Boolean
    Public m_szJournalDesc As String
    Public m_bAddOrderNumber As Boolean

    ''' <summary>
    ''' An empty or missing description reads as "Interval " plus the area number, for example
    ''' "Interval 7" for AreaNo 7.
    ''' </summary>
    Public Property Description() As String
        Get
            If m_szDescription Is Nothing Then
                Return "Interval " & m_lAreaNo
            ElseIf m_szDescription.Length = 0 Then
                Return "Interval " & m_lAreaNo
            End If

            Return m_szDescription
        End Get
        Set(ByVal Value As String)
            m_szDescription = Value
        End Set
    End Property

    ''' <summary>
    ''' This returns the stored text without the "Interval n" fallback, so an empty description
    ''' shows as empty.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return m_szDescription
    End Function

    ''' <summary>
    ''' This falls back to the raw description, not to the "Interval n" text. A missing description
    ''' is stored back as an empty string.
    ''' </summary>
    Public ReadOnly Property JournalDesc() As String
        Get
            If m_szJournalDesc IsNot Nothing AndAlso m_szJournalDesc.Length > 0 Then
                Return m_szJournalDesc
            Else
                If (m_szDescription Is Nothing) Then m_szDescription = String.Empty

                Return m_szDescription
            End If
        End Get
    End Property

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lAreaNo = dbRec.LongValue("AreaNo")
        m_szDescription = dbRec.StringValue("Description")
        m_bKPRedirect = dbRec.BoolValue("KPRedirect")
        m_bKVRedirect = dbRec.BoolValue("KVRedirect")
        m_bAddOrderNumber = dbRec.BoolValue("AddBillNumber")
        m_lKPFlag = dbRec.LongValue("KPFlag")
        m_lKVFlag = dbRec.LongValue("KVFlag")
        m_szJournalDesc = dbRec.StringValue("JournalDescription")

        ' Spreads the 16 bits of each flag value over elements 1 to 16. This has to run after the
        ' flags are read from the row.
        cRecordset.ConvertDecimalToFlag(m_lKPFlag,
                                        m_arrSendTOKP(1), m_arrSendTOKP(2), m_arrSendTOKP(3), m_arrSendTOKP(4),
                                        m_arrSendTOKP(5), m_arrSendTOKP(6), m_arrSendTOKP(7), m_arrSendTOKP(8),
                                        m_arrSendTOKP(9), m_arrSendTOKP(10), m_arrSendTOKP(11), m_arrSendTOKP(12),
                                        m_arrSendTOKP(13), m_arrSendTOKP(14), m_arrSendTOKP(15), m_arrSendTOKP(16))
        cRecordset.ConvertDecimalToFlag(m_lKVFlag,
                                        m_arrSendTOKV(1), m_arrSendTOKV(2), m_arrSendTOKV(3), m_arrSendTOKV(4),
                                        m_arrSendTOKV(5), m_arrSendTOKV(6), m_arrSendTOKV(7), m_arrSendTOKV(8),
                                        m_arrSendTOKV(9), m_arrSendTOKV(10), m_arrSendTOKV(11), m_arrSendTOKV(12),
                                        m_arrSendTOKV(13), m_arrSendTOKV(14), m_arrSendTOKV(15), m_arrSendTOKV(16))

    End Sub

    ''' <summary>
    ''' Valid indexes are 0 to 16. Index 0 is always False, and any other index throws
    ''' IndexOutOfRangeException.
    ''' </summary>
    Default Public ReadOnly Property SendToKP(ByVal iKPNO As Integer) As Boolean
        Get
            Return m_arrSendTOKP(iKPNO)
        End Get
    End Property

    Public ReadOnly Property SendToKV(ByVal iKPNO As Integer) As Boolean
        Get
            Return m_arrSendTOKV(iKPNO)
        End Get
    End Property
End Class
