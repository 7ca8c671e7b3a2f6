' Maps the WastageBookHead table and its nested header record, which owns an array of
' cWastageBookDet line records. InitFromDataBase reads the current header row and then queries
' WastageBookDet for the rows whose HeaderID equals the header's ID. TrackInfoReply writes the
' header fields separated by Chr(31), appends each line's own Chr(6)/Chr(7) string and ends with
' Chr(10), and DecodeTrackInfoReply reverses this. The line strings contain no Chr(31), so
' everything after the ninth header separator lands in one part, which is then split again on
' Chr(7).
Imports Newtonsoft.Json

Public Class cWastageBookHead : Inherits cRecordset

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

    Public Sub New()
        TableName = "WastageBookHead"
        ' Columns are registered only on the first construction, and later instances share that
        ' list.
        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            Me.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            Me.AddField("Busdate", cFieldInfo.enumdbFieldType.SmallDateTime, 0, 40, False, String.Empty)
            Me.AddField("ClerkID", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("ReasonCode", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            Me.AddField("Comments", cFieldInfo.enumdbFieldType.nVarCharField, 0, 254, False, String.Empty)
            Me.AddField("ReasonDesc", cFieldInfo.enumdbFieldType.nVarCharField, 0, 80, False, String.Empty)
        End If

    End Sub

    Public Class cWastageBookHeadRec
        Public m_dtBusdate As Date
        Public m_lID As Long
        Public m_lClerkID As Long
        Public m_lReasonCode As Long
        Public m_szReasonDesc As String
        Public m_szComments As String

        ''' <summary>
        ''' Grows by one slot at a time through ReDim Preserve; it is Nothing until the first line
        ''' is added and is never left as an empty array by this class.
        ''' </summary>
        Public m_arrLines() As cWastageBookDet.cWastageBookDetRec

        Public Sub New()
        End Sub

        ''' <summary>
        ''' rst must be positioned on a header row. Loaded lines are appended to whatever m_arrLines
        ''' already holds, so a second call on the same object duplicates them; when no lines match,
        ''' the array is left unchanged.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal rst As cWastageBookHead)
            Dim RstLines As cWastageBookDet
            Dim Line As cWastageBookDet.cWastageBookDetRec
            Dim iThisIndex As Integer

            m_lID = rst.LongValue("ID")
            m_dtBusdate = rst.DateValue("BusDate")
            m_lClerkID = rst.LongValue("ClerkID")
            m_lReasonCode = rst.LongValue("ReasonCode")
            m_szReasonDesc = rst.StringValue("ReasonDesc")
            m_szComments = rst.StringValue("Comments")


            RstLines = New cWastageBookDet
            ' A second recordset keeps rst on its header row; if this Open fails, the header
            ' fields are still set and no lines are loaded.
            If RstLines.Open("Select * From WastageBookDet Where HeaderID=" & m_lID, True) Then
                Do While Not RstLines.EOF
                    If m_arrLines Is Nothing Then
                        iThisIndex = 0
                    Else
                        iThisIndex = m_arrLines.Length
                    End If
                    ' With three matching rows, the array goes from Nothing to lengths 1, 2 and
                    ' then 3.
                    ReDim Preserve m_arrLines(iThisIndex)

                    Line = New cWastageBookDet.cWastageBookDetRec
                    Line.InitFromDataBase(RstLines)
                    m_arrLines(iThisIndex) = Line

                    RstLines.MoveNext()
                Loop
            End If
            RstLines.Close()
        End Sub

        ''' <summary>
        ''' Returns an empty string when there are no lines, so a header without lines yields no
        ''' message. Otherwise the date is written as three parts (day, then month, then year), and
        ''' Chr(10) follows the last line's Chr(7).
        ''' </summary>
        Public Function TrackInfoReply() As String

            Dim szData As String = String.Empty
            If m_arrLines IsNot Nothing Then
                If m_arrLines.Length > 0 Then
                    szData += "H" & Chr(31)
                    szData += CStr(m_lID) & Chr(31)
                    szData += m_dtBusdate.Day & Chr(31)
                    szData += m_dtBusdate.Month & Chr(31)
                    szData += m_dtBusdate.Year & Chr(31)
                    szData += CStr(m_lClerkID) & Chr(31)
                    szData += CStr(m_lReasonCode) & Chr(31)
                    ' Comments and ReasonDesc must not contain Chr(31), or the later fields and
                    ' the lines would land in the wrong parts on decoding.
                    szData += m_szComments & Chr(31)
                    szData += m_szReasonDesc & Chr(31)
                    For Each Line In m_arrLines
                        szData += Line.TrackInfoReply
                    Next
                End If
            End If

            If szData.Length > 0 Then
                Return szData & Chr(10)
            Else
                Return String.Empty
            End If

        End Function

        ''' <summary>
        ''' Splits on Chr(31): index 0 is the marker, 1 is the ID, 2 to 4 are the date parts, 5 to 8
        ''' are the remaining header fields and 9 holds the joined line strings. Empty parts are
        ''' skipped and leave the member's previous value.
        ''' </summary>
        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim Lines() As String
            Dim LineDetail() As String
            Dim Line As cWastageBookDet.cWastageBookDetRec
            Dim iMonth As Integer
            Dim iDay As Integer
            Dim iYear As Integer
            Lines = Split(szData, Chr(31))

            For iCount As Integer = 0 To Lines.Length() - 1
                If Lines(iCount) IsNot Nothing AndAlso Lines(iCount).Length > 0 Then
                    Select Case iCount
                        Case 0
                            'Marker field = H
                        Case 1
                            m_lID = EposDatabase.cUtilities.StringToLong(Lines(iCount))
                        Case 2      'Day
                            iMonth = EposDatabase.cUtilities.StringToInt(Lines(iCount))
                        Case 3
                            iDay = EposDatabase.cUtilities.StringToInt(Lines(iCount))
                        Case 4
                            ' The date is built only here, once the year part is present; an empty
                            ' year leaves m_dtBusdate as it was, and an empty earlier part passes
                            ' 0.
                            iYear = EposDatabase.cUtilities.StringToInt(Lines(iCount))
                            m_dtBusdate = EposDatabase.cUtilities.MakeDate(iMonth, iDay, iYear)
                        Case 5
                            m_lClerkID = EposDatabase.cUtilities.StringToLong(Lines(iCount))
                        Case 6
                            m_lReasonCode = EposDatabase.cUtilities.StringToLong(Lines(iCount))
                        Case 7
                            m_szComments = EposDatabase.cUtilities.StringtoString(Lines(iCount))
                        Case 8
                            m_szReasonDesc = EposDatabase.cUtilities.StringtoString(Lines(iCount))
                        Case 9
                            'Now decode the Lines 
                            LineDetail = cUtilities.StringtoString(Lines(iCount)).Split(Chr(7))
                            ' Each non-empty chunk between Chr(7) terminators is decoded as a
                            ' line. A line whose PluNo is not above zero, such as a fragment
                            ' without a PLU, is discarded, and kept lines are appended to any
                            ' existing ones.
                            For Each szDetData In LineDetail
                                If szDetData IsNot Nothing AndAlso szDetData.Length > 0 Then
                                    Line = New cWastageBookDet.cWastageBookDetRec
                                    Line.DecodeTrackInfoReply(szDetData)
                                    If Line.m_lPluNo > 0 Then
                                        Dim iIndex As Integer
                                        If m_arrLines Is Nothing Then
                                            iIndex = 0
                                        Else
                                            iIndex = m_arrLines.Length
                                        End If
                                        ReDim Preserve m_arrLines(iIndex)
                                        m_arrLines(iIndex) = Line
                                    End If
                                End If
                            Next

                    End Select
                End If
            Next


        End Sub


    End Class
End Class
