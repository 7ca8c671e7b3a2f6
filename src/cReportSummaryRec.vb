''' <summary>
''' Accumulates report total records in one keyed collection, merging records that share the same
''' three offsets by adding or subtracting their quantity, value, weight and cash-media totals.
''' AddRec and SubTractRec build the colon-joined offset key that GetRec later looks up. A record
''' with non-empty journal text is never merged; it is appended under the collection's current
''' count. ReportLines hands out the whole collection.
''' </summary>
<Serializable()> _
Public Class cReportSummaryRec
    Private m_ArrLines As New cCollection
    Private m_objReport As cReportTotals.cReports
    Private m_iReportSeq As Integer
    Public Property ReportSequence() As Integer
        Get
            Return m_iReportSeq
        End Get
        Set(ByVal value As Integer)
            m_iReportSeq = value
        End Set
    End Property
    Public Property Report() As cReportTotals.cReports
        Get
            Return m_objReport
        End Get
        Set(ByVal value As cReportTotals.cReports)
            m_objReport = value
        End Set
    End Property
    Public Function GetRec(ByVal lReportOffset As Long, ByVal lSubReportOffset As Long, ByVal lSubReportOffset2 As Long) As cReportTotalsRec
        Dim objRec As cReportTotalsRec = Nothing
        ' Offsets 2, 0 and 5 give the key "2:0:5"; Nothing is returned when no record has that
        ' key.
        Dim strkey As String = CStr(lReportOffset) & ":" & CStr(lSubReportOffset) & ":" & CStr(lSubReportOffset2)
        If m_ArrLines.Contains(strkey) = True Then
            objRec = CType(m_ArrLines.Item(strkey), cReportTotalsRec)
        End If
        Return objRec
    End Function
    Public Sub AddRec(ByVal objRec As cReportTotalsRec)
        Dim strKey As String = CStr(objRec.ReportOffset) & ":" & CStr(objRec.SubReportOffset) & ":" & CStr(objRec.SubReportOffset2)
        If objRec.JournalText.Length > 0 Then
            ' The key is the current count, so the third line gets "2"; such keys hold no colon,
            ' so GetRec never finds journal lines.
            m_ArrLines.AddItem(m_ArrLines.Count.ToString(), objRec)
        Else
            If m_ArrLines.Contains(strKey) = True Then
                Dim objRecX As cReportTotalsRec = CType(m_ArrLines.Item(strKey), cReportTotalsRec)
                ' Merging changes the record already stored, not the incoming one; a stored
                ' quantity of 3 plus an incoming 2 becomes 5.
                objRecX.RepQuantity = objRecX.RepQuantity + objRec.RepQuantity
                objRecX.RepValue = objRecX.RepValue + objRec.RepValue
                objRecX.RepWeight = objRecX.RepWeight + objRec.RepWeight
                objRecX.CashDecMediaTotal = objRecX.CashDecMediaTotal + objRec.CashDecMediaTotal
            Else
                m_ArrLines.AddItem(strKey, objRec)
            End If
        End If
    End Sub
    Public Sub SubTractRec(ByVal objRec As cReportTotalsRec)
        Dim strKey As String = CStr(objRec.ReportOffset) & ":" & CStr(objRec.SubReportOffset) & ":" & CStr(objRec.SubReportOffset2)
        If objRec.JournalText.Length > 0 Then
            m_ArrLines.AddItem(m_ArrLines.Count.ToString(), objRec)
        Else
            If m_ArrLines.Contains(strKey) = True Then
                Dim objRecX As cReportTotalsRec = CType(m_ArrLines.Item(strKey), cReportTotalsRec)
                objRecX.RepQuantity = objRecX.RepQuantity - objRec.RepQuantity
                objRecX.RepValue = objRecX.RepValue - objRec.RepValue
                objRecX.RepWeight = objRecX.RepWeight - objRec.RepWeight
                objRecX.CashDecMediaTotal = objRecX.CashDecMediaTotal - objRec.CashDecMediaTotal
            Else
                ' With no stored match, the incoming record itself is negated and stored, so a
                ' value of 10 becomes -10 in the caller's object too.
                objRec.RepQuantity = -objRec.RepQuantity
                objRec.RepValue = -objRec.RepValue
                objRec.RepWeight = -objRec.RepWeight
                objRec.CashDecMediaTotal = -objRec.CashDecMediaTotal
                m_ArrLines.AddItem(strKey, objRec)
            End If
        End If
    End Sub
    Public ReadOnly Property ReportLines() As cCollection
        Get
            ' The live collection is returned, so callers' changes show up in this summary.
            Return m_ArrLines
        End Get
    End Property
End Class
