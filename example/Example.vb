' Stores a few items through CDBUtilSql, one of them in a committed transaction, and prints them back.
Module Example
    Sub Main()
        Dim db As New CDBUtilSql
        Dim cnn = db.EstablishConnection()
        db.sqlExecute("CREATE TABLE item (code nvarchar(10), name nvarchar(50), price float)", cnn)
        db.sqlExecute("INSERT INTO item VALUES ('A1', 'Coffee', 2.5), ('B2', 'Tea', 1.8)", cnn)
        Dim tx = cnn.BeginTransaction()
        ' The transaction goes along with the command, so the Cake row is written inside it; after
        ' Commit that row shows in both reads below.
        db.sqlExecute("INSERT INTO item VALUES ('C3', 'Cake', 3.2)", cnn, tx)
        tx.Commit()
        For Each row As DataRow In db.List("SELECT * FROM item", cnn).Rows
            ' ItemArray fills the three placeholders in column order: code, name, price.
            Console.WriteLine("List:       {0} {1} {2}", row.ItemArray)
        Next
        Dim rdr = db.sqlRetrive("SELECT code, name, price FROM item", cnn)
        While rdr.Read()
            Console.WriteLine("sqlRetrive: {0} {1} {2}", rdr(0), rdr(1), rdr(2))
        End While
        ' The reader is closed before its connection.
        rdr.Close()
        db.CloseConnection(cnn)
    End Sub
End Module
