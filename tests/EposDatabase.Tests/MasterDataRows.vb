''' <summary>
''' Adds rows the way the back-office forms do: through the table class, with AddNew, Fields and
''' Update, so the class's own cache hears of each row.
''' </summary>
Friend Module MasterDataRows

    ''' <summary>
    ''' arrPairs holds column names and values in turn: "PluNo", 7001, "Description", "Tea".
    ''' </summary>
    Friend Sub AddRow(ByVal objTable As cRecordset, ByVal ParamArray arrPairs() As Object)
        Assert.True(objTable.Open("Select * From " & objTable.TableName & " Where ID=-1", False))
        objTable.AddNew()
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            objTable.Fields(CStr(arrPairs(i))) = arrPairs(i + 1)
        Next
        Assert.True(objTable.Update())
        objTable.Close()
    End Sub

End Module
