''' <summary>
''' Holds one stored function-key row. InitFromDatabase copies each column of the current recordset
''' row into a matching public field, and Reset puts every field back to zero, an empty string or
''' FunctionKey.None. The FunctionFlags classes read their combo selections from DropDownVal1 and
''' DropDownVal2.
''' </summary>
Public Class cFunctionsRec
    Public m_lFunctionNo As Long
    Public m_szDescription As String
    Public m_eFunctionType As cFunctions.FunctionKey
    Public m_dDoubleVal1 As Double
    Public m_dDoubleVal2 As Double
    Public m_lDropDownVal1 As Long
    Public m_lDropDownVal2 As Long
    Public m_lFlag1 As Long
    Public m_szStringVal1 As String
    Public m_szStringVal2 As String
    ''' <summary>
    ''' This row key comes from the ID column and is kept apart from m_lFunctionNo, which comes from
    ''' FunctionNo.
    ''' </summary>
    Public m_lID As Long

    Public Sub InitFromDatabase(ByVal dbRec As cRecordset)
        m_lID = dbRec.LongValue("ID")
        m_lFunctionNo = dbRec.LongValue("FunctionNo")
        m_szDescription = dbRec.StringValue("Description")
        ' The Long column value is converted to the FunctionKey enum on assignment.
        m_eFunctionType = dbRec.LongValue("FunctionType")
        m_dDoubleVal1 = dbRec.DoubleValue("DoubleValue1")
        m_dDoubleVal2 = dbRec.DoubleValue("DoubleValue2")
        m_lDropDownVal1 = dbRec.LongValue("DropDownValue1")
        m_lDropDownVal2 = dbRec.LongValue("DropDownValue2")
        m_lFlag1 = dbRec.LongValue("Flag1")
        m_szStringVal1 = dbRec.StringValue("StringValue1")
        m_szStringVal2 = dbRec.StringValue("StringValue2")
    End Sub

    Public Sub Reset()
        m_lID = 0
        m_lFunctionNo = 0
        m_szDescription = ""
        m_eFunctionType = cFunctions.FunctionKey.None
        m_dDoubleVal1 = 0
        m_dDoubleVal2 = 0
        m_lDropDownVal1 = 0
        m_lDropDownVal2 = 0
        m_lFlag1 = 0
        m_szStringVal1 = ""
        m_szStringVal2 = ""
    End Sub
End Class
