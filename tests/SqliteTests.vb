Imports System.IO
Imports System.Text
Imports renroRio
Imports Xunit

''' <summary>The data layer on an encrypted per-user file.</summary>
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
End Class
