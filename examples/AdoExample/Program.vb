' Builds a recordset in memory, edits it, filters it, saves it to a file, opens the file again
' and prints what it holds. Then does the same kind of work in a database (Database.vb), on the
' SQL Server stand-in, which must be running (stubs/SqlServer/sqlserver.sh start).
' Run: dotnet build examples/AdoExample && mono examples/AdoExample/bin/Debug/AdoExample.exe [file]
Module Program

    Sub Main(ByVal args As String())
        ' Mono has no OleDb, the library's default kind.
        ADOConfig.LibraryKind = ADOLibraryKind.SqlClient

        Dim rs As New ADORecordset()
        rs.Fields.Append("ID", ADODataTypeEnum.adInteger)
        rs.Fields.Append("Name", ADODataTypeEnum.adVarWChar, 30)
        rs.Fields.Append("Price", ADODataTypeEnum.adCurrency)
        rs.Open()

        Dim names As String() = {"Pen", "Paper", "Stapler", "Ink", "Folder"}
        For i As Integer = 0 To names.Length - 1
            rs.AddNew()
            rs.Fields("ID").Value = i + 1
            rs.Fields("Name").Value = names(i)
            rs.Fields("Price").Value = (i + 1) * 2.5D
            rs.Update()
        Next
        rs.UpdateBatch()

        ' Edit: the stapler gets dearer, the ink goes.
        rs.MoveFirst()
        rs.Find("Name = 'Stapler'")
        rs.Fields("Price").Value = 12.95D
        rs.Update()
        rs.Find("Name = 'Ink'", 0, ADOSearchDirectionEnum.adSearchBackward, ADOBookmarkEnum.adBookmarkLast)
        rs.Delete()

        Console.WriteLine("All records ({0}):", rs.RecordCount)
        Print(rs)

        rs.Filter = "Price > 5"
        Console.WriteLine("Filter ""Price > 5"" ({0}):", rs.RecordCount)
        Print(rs)
        rs.Filter = ADOFilterGroupEnum.adFilterPendingRecords
        Console.WriteLine("Pending changes ({0}):", rs.RecordCount)
        rs.Filter = ADOFilterGroupEnum.adFilterNone

        Dim fileName As String = If(args.Length > 0, args(0), IO.Path.Combine(IO.Path.GetTempPath(), "AdoExample.xml"))
        If IO.File.Exists(fileName) Then IO.File.Delete(fileName)
        rs.Save(fileName, ADOPersistFormatEnum.adPersistXML)
        rs.Close()

        Dim copy As New ADORecordset()
        copy.Open(fileName)
        Console.WriteLine("Read back from {0} ({1}):", fileName, copy.RecordCount)
        Print(copy)
        copy.Close()

        Database.Run()
    End Sub

    Private Sub Print(ByVal rs As ADORecordset)
        If rs.RecordCount = 0 Then Return
        rs.MoveFirst()
        Console.Write(rs.GetString(ADOStringFormatEnum.adClipString, -1, vbTab, vbLf, "(null)"))
    End Sub

End Module
