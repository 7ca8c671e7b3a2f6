''' <summary>
''' J3 to J5: the host's start-up creates the compact database file and every table with its
''' default rows.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub StartupCreatesTheDatabaseAndSeedsDefaultRows()
        Dim szPath As String = TestDatabase.AppPath
        Assert.True(IO.File.Exists(szPath & "MSSQL/DATA/EPOS.sdf"))
        Dim objFunctions As New cFunctions
        Assert.True(objFunctions.TableExists())
        Assert.True(objFunctions.GetRecordCount() > 100)
        Assert.Equal(1L, New cClerkSecurity().GetRecordCount())
    End Sub

End Class
