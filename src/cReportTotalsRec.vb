''' <summary>
''' This holds an individual report record.
''' </summary>
''' <remarks>This is the main unit of 'sales' info.</remarks>
<Serializable()>
Public Class cReportTotalsRec

    ''' <summary>
    ''' A ReportType of 0 marks a record that holds no identity yet; AddTotals relies on this to
    ''' adopt the identity of the first record merged into it.
    ''' </summary>
    Private m_ReportType As cReportTotals.eNumReports
    Private m_ReportOffset As Long
    Private m_SubReportType As cReportTotals.eNumReports
    Private m_SubReportOffset As Long
    Private m_SubReportOffset2 As Long
    ''' <summary>
    ''' Quantity, value and weight are summed by AddTotals on every merge.
    ''' </summary>
    Private m_RepQuantity As Double
    Private m_RepValue As Double
    Private m_RepWeight As Double
    ''' <summary>
    ''' Copied only when the record takes its identity in AddTotals; later merges do not change it.
    ''' </summary>
    Private m_iEcrNo As Integer
    Private m_dCashDecMediaTotal As Double
    Private m_szJournalText As String = String.Empty

    ''' <summary>
    ''' The JournalText holds un-used ( not prcesed by Reporting System )
    ''' </summary>
    Public Property JournalText() As String
        Get
            Return m_szJournalText
        End Get
        Set(ByVal value As String)
            m_szJournalText = value
        End Set
    End Property

    ''' <summary>
    ''' This is used to accumulate Media cash totals.
    ''' </summary>
    Public Property CashDecMediaTotal() As Double
        Get
            Return m_dCashDecMediaTotal
        End Get
        Set(ByVal value As Double)
            m_dCashDecMediaTotal = value
        End Set
    End Property
    Public Property EcrNo() As Integer
        Get
            Return m_iEcrNo
        End Get
        Set(ByVal value As Integer)
            m_iEcrNo = value
        End Set
    End Property
    Public Property RepWeight() As Double
        Get
            Return m_RepWeight
        End Get
        Set(ByVal value As Double)
            m_RepWeight = value
        End Set
    End Property
    Public Property RepValue() As Double
        Get
            Return m_RepValue
        End Get
        Set(ByVal value As Double)
            m_RepValue = value
        End Set
    End Property
    Public Property RepQuantity() As Double
        Get
            Return m_RepQuantity
        End Get
        Set(ByVal value As Double)
            m_RepQuantity = value
        End Set
    End Property
    Public Property SubReportOffset2() As Long
        Get
            Return m_SubReportOffset2
        End Get
        Set(ByVal value As Long)
            m_SubReportOffset2 = value
        End Set
    End Property
    Public Property SubReportOffset() As Long
        Get
            Return m_SubReportOffset
        End Get
        Set(ByVal value As Long)
            m_SubReportOffset = value
        End Set
    End Property
    Public Property SubReportType() As cReportTotals.eNumReports
        Get
            Return m_SubReportType
        End Get
        Set(ByVal value As cReportTotals.eNumReports)
            m_SubReportType = value
        End Set
    End Property
    Public Property ReportOffset() As Long
        Get
            Return m_ReportOffset
        End Get
        Set(ByVal value As Long)
            m_ReportOffset = value
        End Set
    End Property
    Public Property ReportType() As cReportTotals.eNumReports
        Get
            Return m_ReportType
        End Get
        Set(ByVal value As cReportTotals.eNumReports)
            m_ReportType = value
        End Set
    End Property
    Public ReadOnly Property Key() As String
        Get
            ' The type is written as its number, followed by three offsets each zero-padded to 15
            ' characters and separated by colons. For example, type 3, offset 12 and zero sub
            ' offsets give "3:000000000000012:000000000000000:000000000000000". SubReportType and
            ' EcrNo are not part of the key. A negative offset pads ahead of its sign, so -1 gives
            ' "0000000000000-1".
            Return CStr(m_ReportType) & ":" & _
                m_ReportOffset.ToString.PadLeft(15, "0"c) & ":" & _
                m_SubReportOffset.ToString.PadLeft(15, "0"c) & ":" & _
                m_SubReportOffset2.ToString.PadLeft(15, "0"c)
        End Get
    End Property

    Public Sub AddTotals(ByVal objRec As cReportTotalsRec)
        ' When ReportType is still 0, the identity fields are copied from objRec. After that,
        ' later merges keep the first identity, and objRec's keys are not compared with this
        ' record's keys.
        If m_ReportType = 0 Then
            m_ReportType = objRec.ReportType
            m_ReportOffset = objRec.ReportOffset

            m_SubReportType = objRec.m_SubReportType
            m_SubReportOffset = objRec.SubReportOffset
            m_SubReportOffset2 = objRec.SubReportOffset2
            m_iEcrNo = objRec.EcrNo
        End If
        ' The totals are added on every call, including the first, so an empty record ends up with
        ' objRec's totals after one merge.
        m_RepQuantity += objRec.RepQuantity
        m_RepValue += objRec.RepValue
        m_RepWeight += objRec.RepWeight
        m_dCashDecMediaTotal += objRec.CashDecMediaTotal
    End Sub

End Class
