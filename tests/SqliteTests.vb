Imports System.IO
Imports System.Text
Imports renroRio
Imports Xunit

''' <summary>
''' The data layer on an encrypted per-user file. Shares a collection with ServerTests, so the
''' two never create the default database file at the same time.
''' </summary>
<Collection("default database")>
Public Class SqliteTests

    <Fact>
    Public Sub Encrypted_file_takes_tables_inserts_selects_updates_and_reports_failures()
        Dim folder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), myClasses.folPath)
        Directory.CreateDirectory(folder)
        Dim dbName = "t" & Guid.NewGuid().ToString("N") & "ZA"
        Dim sql As New sqlite
        Dim conn = sql.CreateConnection(dbName)
        sql.CreateTable(conn)

        Assert.Equal(1, sql.InsertData("INSERT INTO productUsage (productID, productName, productUserID, isBlocked) VALUES ('p1', 'First', 'u1', 1);", conn))
        Assert.Equal(1, sql.updateQuery(conn, "UPDATE productUsage SET isBlocked = 0 WHERE productID = 'p1';", False))
        Dim dt = sql.SelectData("SELECT productName, isBlocked FROM productUsage WHERE productUserID = 'u1';", sql.CreateConnection(dbName))
        Assert.Equal(1, dt.Rows.Count)
        Assert.Equal("First", dt.Rows(0)("productName").ToString())
        Assert.Equal(0L, Convert.ToInt64(dt.Rows(0)("isBlocked")))
        ' Without a connection SelectData reads the default database.
        Assert.NotNull(sql.SelectData("SELECT name FROM sqlite_master;"))

        ' A failing statement: InsertData reports 0 rows, SelectData Nothing.
        Assert.Equal(0, sql.InsertData("INSERT INTO noSuchTable VALUES (1);", conn))
        Assert.Null(sql.SelectData("SELECT noSuchColumn FROM productUsage;", conn))
        conn.Dispose()

        ' The file on disk is not plain SQLite.
        Dim head(15) As Byte
        Using fs As New FileStream(Path.Combine(folder, dbName & ".sjdb"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            fs.Read(head, 0, head.Length)
        End Using
        Assert.NotEqual("SQLite format 3", Encoding.ASCII.GetString(head, 0, 15))
    End Sub

    <Fact>
    Public Sub Select_fx_returns_the_selected_columns_of_a_table_file()
        Dim db As New DataBase
        Dim table = "q" & Guid.NewGuid().ToString("N")
        File.WriteAllLines(db.Create_file(table), {"a|b|c", "1|2|3", "4|5|6"})
        ' Query_db (which Mono can't compile: it shows a WPF message) hands Select_fx the query
        ' split after its first word.
        Dim selectFx = GetType(DataBase).GetMethod("Select_fx", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        ' Row 0 stands for the header line; each later row holds the selected values in order.
        Dim rows As Array() = selectFx.Invoke(db, {New String() {"SELECT", "c,a FROM " & table}})
        Assert.Equal(3, rows.Length)
        Assert.Equal({"3", "1"}, rows(1))
        Assert.Equal({"6", "4"}, rows(2))
        rows = selectFx.Invoke(db, {New String() {"select", "b FROM " & table & " WHERE a LIMIT 1"}})
        Assert.Equal({"5"}, rows(2))
    End Sub
End Class
