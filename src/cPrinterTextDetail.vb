''' <summary>
''' Table class for PrinterTextDetail: the lines of each printer text type listed in
''' cPrinterTextHead, one row per TextType and LineNum.
''' </summary>
Public Class cPrinterTextDetail
    Inherits cRecordset

    ''' <summary>
    ''' One line of printer text with its print attributes.
    ''' </summary>
    Public Class cPrinterTextDetailRec
        Public m_eTextType As cPrinterTextHead.eNumTextType
        Public m_iLineNum As Integer
        Public m_szText As String = String.Empty
        Public m_eJustification As cOptionsRec.ePrintAlign
        Public m_bDBLWidth As Boolean
        Public m_bDBLHeight As Boolean
        Public m_bBold As Boolean

        Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
            m_eTextType = CType(dbRec.IntValue("TextType"), cPrinterTextHead.eNumTextType)
            m_iLineNum = dbRec.IntValue("LineNum")
            m_szText = dbRec.StringValue("LineText")
            m_eJustification = CType(dbRec.IntValue("Justification"), cOptionsRec.ePrintAlign)
            m_bDBLWidth = dbRec.BoolValue("DBLWidth")
            m_bDBLHeight = dbRec.BoolValue("DBLHeight")
            m_bBold = dbRec.BoolValue("Bold")
        End Sub

        ''' <summary>
        ''' Writes the line into the row for its TextType and LineNum, adding the row when there is
        ''' none. Returns False when the table cannot be opened.
        ''' </summary>
        Public Function UpdateRec() As Boolean
            Dim objDet As New cPrinterTextDetail
            Dim bResult As Boolean = False

            If objDet.Open("Select * From " & objDet.TableName & " Where TextType=" & CInt(m_eTextType) & " AND LineNum=" & m_iLineNum, False) Then
                If objDet.EOF Then
                    objDet.AddNew()
                    objDet.Fields("TextType") = m_eTextType
                    objDet.Fields("LineNum") = m_iLineNum
                Else
                    objDet.Edit()
                End If
                objDet.Fields("LineText") = m_szText
                objDet.Fields("Justification") = m_eJustification
                objDet.Fields("DBLWidth") = m_bDBLWidth
                objDet.Fields("DBLHeight") = m_bDBLHeight
                objDet.Fields("Bold") = m_bBold
                bResult = objDet.Update()
            End If
            objDet.Close()
            Return bResult
        End Function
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

    Public Sub New()
        TableName = "PrinterTextDetail"
        RenvaDexTableName = "PrinterTextDetail"

        If m_CollProgramInfo Is Nothing Then
            m_CollProgramInfo = New cCollection()
            AddProg(cProgramItems.enumProgramOptions.ePrinterText, "Printer Text", "frmPrinterText", 0, True, True, False, True, False, True, True, False, String.Empty, False, String.Empty)
        End If

        If m_FieldInfo Is Nothing Then
            m_FieldInfo = New cCollection()
            ' These column names must match cPrinterTextDetailRec.InitFromDatabase and UpdateRec.
            AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
            AddField("TextType", cFieldInfo.enumdbFieldType.Int, 0, 6, True, String.Empty)
            AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, String.Empty)
            AddField("LineText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 100, False, String.Empty)
            AddField("Justification", cFieldInfo.enumdbFieldType.Int, 0, 6, False, String.Empty)
            AddField("DBLWidth", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            AddField("DBLHeight", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
            AddField("Bold", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, String.Empty)
        End If

        If m_CollIndexes Is Nothing Then
            m_CollIndexes = New cCollection()
            Dim szFields(0) As String
            szFields(0) = "TextType"
            AddIndex(1, szFields, False)
        End If
    End Sub
End Class
