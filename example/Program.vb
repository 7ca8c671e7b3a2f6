''' <summary>
''' The start-up a host program does: takes an app folder on its command line, opens the store
''' database there (SQL Server Compact, MSSQL\DATA\EPOS.sdf), creates every table of the library
''' with its indexes and default rows, and prints each table with its row count.
''' </summary>
Module Program

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: Example <app folder>")
            Return 1
        End If
        Dim szAppPath As String = System.IO.Path.GetFullPath(args(0)).TrimEnd("/"c, "\"c) & "/"
        System.IO.Directory.CreateDirectory(szAppPath)

        cRecordset.SetAppPath(szAppPath)
        Dim objDb As New cClerkSecurity
        ' No SQL Server here: the compact engine holds the store database.
        cRecordset.DatabaseType = cRecordset.eDatabase.eSqlCompact
        Dim objCreate As cRecordset.cCreateDatabaseResult = objDb.CreateDatabase(Nothing, "", "", "", "", True)
        If objCreate.m_bError OrElse Not objDb.OpenConnection() Then
            Console.WriteLine("Database error: " & objCreate.m_szError)
            Return 2
        End If
        objDb.GetTablesList()

        For Each objType As Type In GetType(cRecordset).Assembly.GetTypes()
            If objType.BaseType Is GetType(cRecordset) AndAlso Not objType.IsAbstract Then
                Dim objTable As cRecordset = CType(Activator.CreateInstance(objType), cRecordset)
                ' Image programs have no table of their own.
                If objTable.TableName.Length = 0 Then Continue For
                objTable.CreateTable()
                objTable.CheckColumns(Nothing)
                objTable.InitStaticEntrys()
                objTable.CleanUpRecords(szAppPath)
                objTable.Cache()
                Console.WriteLine(objTable.TableName & ": " & objTable.GetRecordCount() & " rows")
            End If
        Next

        cRecordset.CloseDatabase(True, szAppPath)
        Return 0
    End Function

End Module
