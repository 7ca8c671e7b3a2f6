' Two classes handle the formatted text lines of a receipt voucher. cReceiptVoucherDetailRec holds
' one line: InitFromDatabase copies it from a recordset row, and its string properties give the
' line's settings as display text. cReceiptVoucherDetail is the recordset for the
' ReceiptVoucherDetail table. Its constructor fills the shared field, program and index
' descriptions when they are still Nothing. Its import hooks empty the table first, then turn each
' tab-separated line into one new row.
Imports System.Drawing
Public Class cReceiptVoucherDetailRec

  Public m_lID As Long
  Public m_lVoucherNo As Integer
  Public m_lLineNum As Integer
  Public m_bDblHeight As Boolean
  Public m_bDblWidth As Boolean
  Private m_szText As String = String.Empty
  Public m_eJustification As StringAlignment

  Public m_bBold As Boolean
  Public m_bUnderLine As Boolean
  Public m_bRed As Boolean

  ''' <summary>
  ''' The getter gives back an empty string in place of Nothing, because the setter accepts Nothing
  ''' and the column value is stored as it comes.
  ''' </summary>
  Public Property TextLine() As String
    Get
      If m_szText Is Nothing Then Return String.Empty
      Return m_szText
    End Get
    Set(ByVal value As String)
      m_szText = value
    End Set
  End Property

  Public Sub InitFromDatabase(ByVal dbRec As cRecordset)

    m_lID = dbRec.LongValue("ID")
    m_lVoucherNo = dbRec.LongValue("VoucherNo")
    m_lLineNum = dbRec.LongValue("LineNum")
    m_szText = dbRec.StringValue("ReceiptText")
    m_bDblHeight = dbRec.BoolValue("IsDoubleHeight")
    m_bDblWidth = dbRec.BoolValue("IsDoubleWidth")
    ' The stored integer is cast to StringAlignment with no range check, so a value outside the
    ' enum is kept and JustifyString then reports "None".
    m_eJustification = CType(dbRec.IntValue("Justification"), StringAlignment)

    m_bBold = dbRec.BoolValue("IsBold")
    m_bUnderLine = dbRec.BoolValue("IsUnderLine")

  End Sub

  Public ReadOnly Property JustifyString() As String
    Get

      ' Maps the alignment to display text: StringAlignment.Center (1) gives "Centre", Far (2)
      ' gives "Right" and Near (0) gives "Left".
      Select Case m_eJustification
        Case StringAlignment.Center

          Return "Centre"
        Case StringAlignment.Far
          Return "Right"
        Case StringAlignment.Near
          Return "Left"
        Case Else
          Return "None"
      End Select
    End Get
  End Property

  ''' <summary>
  ''' Like the other Yes/No properties below, this turns a flag into the text shown for it.
  ''' </summary>
  Public ReadOnly Property BoldString() As String
    Get
      If m_bBold = True Then
        Return "Yes"
      Else
        Return "No"
      End If
    End Get
  End Property

  Public ReadOnly Property DoubleWidthString() As String
    Get
      If m_bDblWidth = True Then
        Return "Yes"
      Else
        Return "No"
      End If

    End Get
  End Property

  Public ReadOnly Property DoubleHeightString() As String
    Get
      If m_bDblHeight = True Then
        Return "Yes"
      Else
        Return "No"
      End If

    End Get
  End Property


  Public ReadOnly Property UnderLineString() As String
    Get
      If m_bUnderLine = True Then
        Return "Yes"
      Else
        Return "No"
      End If
    End Get
  End Property


End Class


Public Class cReceiptVoucherDetail : Inherits cRecordset

  ''' <summary>
  ''' These collections are Shared, so every instance returns the same field, program and index
  ''' descriptions through the overrides below.
  ''' </summary>
  Private Shared m_FieldInfo As cCollection
  Private Shared m_CollProgramInfo As cCollection
  Private Shared m_CollIndexes As cCollection

#Region "Update Cache "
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
#End Region

  ''' <summary>
  ''' Before an import, this deletes every row in the table so that the decoded lines replace the
  ''' old contents. It returns True only when Execute reports success.
  ''' </summary>
  Public Overrides Function RenvaDexGetDataPreFetch(ByVal objProgInfo As cRecordset.cProgInfo) As Boolean

    If Execute("Delete From " & Me.TableName, True) = True Then
      Return True
    End If

    Return False
  End Function

  Public Overrides Sub DecodeRenvaDexLine(arrFields As System.Collections.ArrayList, objProgram As cRecordset.cProgInfo, ByVal szLine As String)

    ' A line is ignored when it is Nothing, empty, or has a different number of values than
    ' arrFields. For example, nine fields need exactly nine tab-separated values.
    If szLine Is Nothing Then Exit Sub
    If szLine.Length <= 0 Then Exit Sub
    Dim arrFieldList As String() = szLine.Split(vbTab)
    If arrFieldList.Length <> arrFields.Count Then Exit Sub
    Dim szID As String = String.Empty

    ' Selects on ID = -1. If no row has that ID, the recordset is at EOF and AddNew inserts a
    ' fresh row; otherwise the single matching row is edited.
    If Me.Open("Select * From " & TableName & " WHERE ID = -1", False) = True AndAlso Me.RecordCount <= 1 Then
      If Me.EOF = True Then
        Me.AddNew()
      Else
        Me.Edit()
      End If
      Dim iField As Integer

      For iField = 0 To arrFields.Count - 1
        Dim objFieldInfo As cFieldInfo = arrFields(iField)
        ' A Nothing entry skips its column, which keeps the value the row already has.
        If objFieldInfo Is Nothing = True Then
          Continue For
        End If
        Dim szFieldValue As String = arrFieldList(iField)

        Select Case objFieldInfo.Type
          Case cFieldInfo.enumdbFieldType.DateTime
            ' Expects the form "day/month/year hour:minute:second". A value that does not split
            ' into exactly two parts at a space is skipped.
            Dim arrdatetime As String() = szFieldValue.Split(" ")
            If arrdatetime.Length <> 2 Then
              Continue For
            End If
            Dim szDate As String = arrdatetime(0)
            Dim szTime As String = arrdatetime(1)
            Dim arrDate As String() = szDate.Split("/")
            Dim arrTime As String() = szTime.Split(":")
            Dim iMinutes, iHours, iSeconds As Integer
            Dim iDay, iMonth, iYear As Integer
            If arrDate.Length = 3 Then
              Try
                ' Each part is converted to an integer on its own, so a part that fails conversion
                ' stays 0 while the others keep their values.
                iDay = arrDate(0)
              Catch ex As Exception
              End Try
              Try
                iMonth = arrDate(1)
              Catch ex As Exception
              End Try
              Try
                iYear = arrDate(2)
              Catch ex As Exception
              End Try
            End If

            If arrTime.Length = 3 Then
              Try
                iHours = arrTime(0)
              Catch ex As Exception
              End Try
              Try
                iMinutes = arrTime(1)
              Catch ex As Exception
              End Try
              Try
                iSeconds = arrTime(2)
              Catch ex As Exception
              End Try
            End If
            Dim d As DateTime = cUtilities.MakeDate(iDay, iMonth, iYear, iHours, iMinutes, iSeconds)
            Me.Fields(objFieldInfo.FieldName) = d
          Case cFieldInfo.enumdbFieldType.BitField
            ' Only the exact text "1" sets the bit; any other text, such as "true", stores False.
            If arrFieldList(iField) = "1" Then
              Me.Fields(objFieldInfo.FieldName) = True
            Else
              Me.Fields(objFieldInfo.FieldName) = False
            End If
          ' All other field types get the raw text, and any conversion is left to the Fields
          ' assignment.
          Case Else : Me.Fields(objFieldInfo.FieldName) = szFieldValue
        End Select

      Next
      Me.Update()

    End If
    ' Close runs whether or not Open succeeded.
    Me.Close()
  End Sub

  Public Sub New()
    MyBase.New()

    MyBase.TableName = "ReceiptVoucherDetail"
    MyBase.RenvaDexTableName = "ReceiptVoucherDetail"

    ' Each shared collection is created and filled only while it is still Nothing, so the first
    ' instance fills it and later instances reuse it.
    If m_CollProgramInfo Is Nothing Then

      m_CollProgramInfo = New cCollection
      MyBase.AddProg(cProgramItems.enumProgramOptions.eReceiptVoucherDesign, "Receipt Voucher Design", "frmVoucherDesign", 0, True, True, True, True, True, True, False, False, String.Empty, True, String.Empty)
    End If
    If m_FieldInfo Is Nothing Then
      m_FieldInfo = New cCollection
      MyBase.AddField("ID", cFieldInfo.enumdbFieldType.KeyField, 0, 6, False, String.Empty)
      MyBase.AddField("VoucherNo", cFieldInfo.enumdbFieldType.NumericField, 0, 6, True, "VoucherNo")
      MyBase.AddField("LineNum", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "LineNum")
      MyBase.AddField("ReceiptText", cFieldInfo.enumdbFieldType.nVarCharField, 0, 50, False, "ReceiptText")

      MyBase.AddField("IsDoubleHeight", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsDoubleHeight")
      MyBase.AddField("IsDoubleWidth", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsDoubleWidth")

      MyBase.AddField("IsBold", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsBold")
      MyBase.AddField("Justification", cFieldInfo.enumdbFieldType.NumericField, 0, 6, False, "Justification")


      MyBase.AddField("IsUnderLine", cFieldInfo.enumdbFieldType.BitField, 0, 1, False, "IsUnderLine")

    End If
    If m_CollIndexes Is Nothing Then
      m_CollIndexes = New cCollection
      ' Builds a single-column index on VoucherNo, which is the column the detail lines share.
      Dim arr(0) As String
      arr(0) = "VoucherNo"
      MyBase.AddIndex(1, arr, False)

    End If

  End Sub

End Class
