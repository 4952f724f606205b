' The database part of the example: a table on the SQL Server stand-in (SQLSERVER_PORT, default
' 14330; SQLSERVER_SA_PASSWORD, default StandIn#1) filled through a command with parameters,
' edited through a client recordset, changed in a transaction that is rolled back, and listed
' with OpenSchema.
Module Database

    Sub Run()
        Dim port As String = If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")
        Dim password As String = If(Environment.GetEnvironmentVariable("SQLSERVER_SA_PASSWORD"), "StandIn#1")
        Dim cn As New ADOConnection()
        cn.Open("Provider=SQLOLEDB;Data Source=127.0.0.1," & port & ";Initial Catalog=tempdb", "sa", password)
        Console.WriteLine("Connected to {0}, database {1}", cn.Provider, cn.DefaultDatabase)

        cn.Execute("CREATE TABLE AdoExampleGoods (ID INT IDENTITY(1,1) PRIMARY KEY, Name NVARCHAR(30), Price MONEY)")
        Try
            Dim insert As New ADOCommand()
            insert.ActiveConnection = cn
            insert.CommandText = "INSERT INTO AdoExampleGoods (Name, Price) VALUES (?, ?)"
            For Each item In {New Object() {"Pen", 2.5D}, New Object() {"Paper", 5D}, New Object() {"Ink", 7.5D}}
                insert.Execute(Nothing, item)
            Next

            ' A client recordset writes its changes back in one batch.
            Dim rs As New ADORecordset()
            rs.CursorLocation = ADOCursorLocationEnum.adUseClient
            rs.Open("SELECT * FROM AdoExampleGoods ORDER BY ID", cn, ADOCursorTypeEnum.adOpenStatic, ADOLockTypeEnum.adLockBatchOptimistic)
            rs.Find("Name = 'Paper'")
            rs.Fields("Price").Value = 5.95D
            rs.Update()
            rs.Find("Name = 'Ink'")
            rs.Delete()
            rs.AddNew()
            rs.Fields("Name").Value = "Stapler"
            rs.Fields("Price").Value = 12.95D
            rs.Update()
            rs.UpdateBatch()
            Console.WriteLine("New row's ID: {0}", rs.Fields("ID").Value)
            rs.Close()

            ' Undone: a price rise for all.
            Console.WriteLine("Transaction level {0}", cn.BeginTrans())
            Dim affected As Object = Nothing
            cn.Execute("UPDATE AdoExampleGoods SET Price = Price * 2", affected)
            Console.WriteLine("Rows doubled: {0}, rolled back", affected)
            cn.RollbackTrans()

            rs = cn.Execute("SELECT ID, Name, Price FROM AdoExampleGoods ORDER BY ID")
            Console.WriteLine("In the table:")
            Console.Write(rs.GetString(ADOStringFormatEnum.adClipString, -1, vbTab, vbLf, "(null)"))
            rs.Close()

            rs = cn.OpenSchema(ADOSchemaEnum.adSchemaColumns, New Object() {Nothing, Nothing, "AdoExampleGoods"})
            Console.Write("Its columns:")
            Do Until rs.EOF
                Console.Write(" {0} ({1})", rs.Fields("COLUMN_NAME").Value, rs.Fields("DATA_TYPE").Value)
                rs.MoveNext()
            Loop
            Console.WriteLine()
            rs.Close()
        Finally
            cn.Execute("DROP TABLE AdoExampleGoods")
            cn.Close()
        End Try
    End Sub

End Module
