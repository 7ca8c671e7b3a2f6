''' <summary>
''' Writes a row the way the back-office sync does: through the table class, with AddNew, Fields
''' and Update, so the class's own cache hears of it. Returns the new row's ID.
''' </summary>
Friend Module StoreRows

    ''' <summary>
    ''' arrPairs holds column names and values in turn: "PluNo", 6001, "Description", "Tea".
    ''' </summary>
    Friend Function InsertRow(ByVal objTable As cRecordset, ByVal ParamArray arrPairs() As Object) As Long
        Assert.True(objTable.Open("Select * From " & objTable.TableName & " Where ID=-1", False))
        objTable.AddNew()
        For i As Integer = 0 To arrPairs.Length - 1 Step 2
            objTable.Fields(CStr(arrPairs(i))) = arrPairs(i + 1)
        Next
        Assert.True(objTable.Update())
        Dim lID As Long = objTable.ID
        objTable.Close()
        Return lID
    End Function

End Module
