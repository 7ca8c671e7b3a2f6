<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The store database the tests share: cRecordset keeps its app path, engine and connection in
''' Shared fields, so one temporary app folder serves the whole run. The first use does the
''' host's start-up there (SQL Server Compact, MSSQL\DATA\EPOS.sdf, every table created and seeded).
''' </summary>
Public Module TestDatabase

    Private m_szAppPath As String = Nothing

    Public ReadOnly Property AppPath As String
        Get
            If m_szAppPath Is Nothing Then
                Dim szPath As String = IO.Path.Combine(IO.Path.GetTempPath(), "epostest-" & Guid.NewGuid().ToString("N")) & "/"
                IO.Directory.CreateDirectory(szPath)
                cRecordset.SetAppPath(szPath)
                Dim objDb As New cClerkSecurity
                cRecordset.DatabaseType = cRecordset.eDatabase.eSqlCompact
                Assert.False(objDb.CreateDatabase(Nothing, "", "", "", "", True).m_bError)
                Assert.True(objDb.OpenConnection())
                objDb.GetTablesList()
                For Each objType As Type In GetType(cRecordset).Assembly.GetTypes()
                    If objType.BaseType Is GetType(cRecordset) AndAlso Not objType.IsAbstract Then
                        Dim objTable As cRecordset = CType(Activator.CreateInstance(objType), cRecordset)
                        If objTable.TableName.Length > 0 Then
                            objTable.CreateTable()
                            objTable.CheckColumns(Nothing)
                            objTable.InitStaticEntrys()
                            objTable.CleanUpRecords(szPath)
                        End If
                    End If
                Next
                m_szAppPath = szPath
            End If
            Return m_szAppPath
        End Get
    End Property

End Module
