' Example of 009 RBDBModule against the SQL Server stand-in: inserts, updates and deletes rows, runs a statement in a
' transaction, and prints the rows through a stored procedure. The databases are SQLite files in the folder the
' SQLSERVER_STANDIN_DIR setting names.
'   RBDBModuleExample [database] [server]   (defaults: Example, 127.0.0.1)
Imports System
Imports RBDBModule

Module Program

    Sub Main(args As String())
        Dim database As String = If(args.Length > 0, args(0), "Example")
        Dim server As String = If(args.Length > 1, args(1), "127.0.0.1")

        ' The database administrator's part: the database, its table and a stored procedure listing it.
        Using admin As DataStandIn.Database = DataStandIn.Database.Create("Data Source=" & server & ";Initial Catalog=" & database, True)
            admin.Execute("CREATE TABLE IF NOT EXISTS Items (ID INTEGER PRIMARY KEY, Name VARCHAR(50), Qty INTEGER)")
            admin.Execute("DROP VIEW IF EXISTS ListItems")
            admin.Execute("CREATE PROC ListItems AS SELECT ID, Name, Qty FROM Items")
            Console.WriteLine("Database " & database & ": " & admin.Target.Path)
        End Using

        Dim db As New DBModule()
        Console.WriteLine("inserted " & db.InsertRecordstoDB("INSERT INTO Items (Name, Qty) VALUES ('disk', 1)", database, server, "", ""))
        Console.WriteLine("inserted " & db.InsertRecordstoDB("INSERT INTO Items (Name, Qty) VALUES ('tape', 2)", database, server, "", ""))
        Console.WriteLine("inserted " & db.InsertRecordstoDB("INSERT INTO Items (Name, Qty) VALUES ('cartridge', 3)", database, server, "", ""))
        Console.WriteLine("updated " & db.UpdateRecordstoDB("UPDATE Items SET Qty = Qty + 10 WHERE Name = 'tape'", database, server, "", ""))
        Console.WriteLine("deleted " & db.DeleteRecordstoDB("DELETE FROM Items WHERE Name = 'disk'", database, server, "", ""))

        If db.DB_Open("", database, server, "", "") Then
            db.DB_Begin_Transaction()
            Console.WriteLine("doubled in a transaction " & db.DB_Execute_Non_Query("UPDATE Items SET Qty = Qty * 2", 0, "", Nothing))
            db.DB_Commit()
            Dim reader = db.DB_Execute_Query_Reader("ListItems", 0, "", Nothing)
            While reader.Read()
                Console.WriteLine("  " & reader.GetInt32(0) & "  " & reader.GetString(1) & "  " & reader.GetInt32(2))
            End While
            reader.Close()
            db.DB_Close()
        End If
    End Sub

End Module
