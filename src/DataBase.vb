' Provides two kinds of storage that share one per-user folder: a SQL Server LocalDB database
' attached from a copied .mdf file, and pipe-delimited .sjdb text files read by a small SELECT
' parser. On first use, DBConnection builds the connection string through checkDBExists, saves it
' to the user settings and returns an opened connection. GetTableData and RunQuery each take one
' of those connections and dispose it when done. Query_db normalises query text and hands SELECT
' queries to Select_fx, which finds the table file by name through table_exists and Create_file.
' hashSHA512 stands apart and turns a file's SHA-512 digest into hex text.
Imports System.Data.SqlClient
Imports System.Windows

Public Class DataBase
    ''' <summary>
    ''' Copies the database into the per-user folder only when no copy exists there, so an existing
    ''' user copy is never overwritten. Any exception reaches the caller.
    ''' </summary>
    Private Sub checkDBExists()
        Try
            Dim localAppData = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
            ' The .sjdb tables read by Create_file and table_exists live in this same folder.
            Dim path As String = System.IO.Path.Combine(localAppData, "renmeLia_PDF")

            If Not System.IO.Directory.Exists(path) Then
                IO.Directory.CreateDirectory(path)
            End If

            ' Windows Forms builds CommonAppDataPath from the assembly's company, product and
            ' version, so each version reads its source copy from its own folder.
            Dim mdfLocation = IO.Path.Combine(System.Windows.Forms.Application.CommonAppDataPath, "renmeLiaPdfDB.mdf")
            Dim userLocation = IO.Path.Combine(path, "renmeLiaPdfDB.mdf")

            If Not IO.File.Exists(userLocation) Then
                IO.File.Copy(mdfLocation, userLocation, True)
            End If

            ' The string attaches the per-user copy, not the shared source, to the MSSQLLocalDB
            ' instance under Windows authentication.
            My.Settings.newConnectionString = "Data Source=(LocalDB)\MSSQLLocalDB;AttachDbFilename=" & userLocation & ";Integrated Security=True;uid=sa;pwd=;Connect Timeout=30"
            ' Saving the setting means DBConnection skips this method on later runs, since it
            ' calls it only while the setting is empty.
            My.Settings.Save()
        Catch ex As Exception
            Throw
        End Try
    End Sub

    Function Create_file(file_Name As String) As String
        Dim localAppData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        If Not (IO.Directory.Exists(localAppData & "\renmeLia_PDF\")) Then
            IO.Directory.CreateDirectory(localAppData & "\renmeLia_PDF\")
        End If

        Dim db_name As String = localAppData & "\renmeLia_PDF\" & file_Name & ".sjdb"
        If Not (IO.File.Exists(db_name)) Then
            Dim file As IO.FileStream = IO.File.Create(db_name)
            ' Disposing at once releases the handle so later reads of the same path can open the
            ' file.
            file.Dispose()
        End If
        Return db_name
    End Function

    ''' <summary>
    ''' Uses the same path rule as Create_file but only tests that the file exists, without creating
    ''' anything or checking its contents.
    ''' </summary>
    Private Function table_exists(table_Name As String) As Boolean
        Dim localAppData As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData)
        Dim db_name As String = localAppData & "\renmeLia_PDF\" & table_Name & ".sjdb"
        If Not (IO.File.Exists(db_name)) Then
            Return False
        End If
        Return True
    End Function

    Function Query_db(query_string As String) As Array
        ' Trims the text, collapses runs of spaces into one space, then splits it into at most two
        ' parts. For example "  SELECT   a,b  FROM t" becomes {"SELECT", "a,b FROM t"}. Text with
        ' no space yields a single element, and Select_fx then fails and returns Nothing.
        Dim query_to_List() As String = System.Text.RegularExpressions.Regex.Replace(query_string.Trim(), " {2,}", " ").Split(New Char() {" "c}, 2)

        ' Only this leading keyword is compared case-insensitively, so "select" is accepted.
        Select Case query_to_List(0).ToUpper
            Case "SELECT"
                Return Select_fx(query_to_List)
            Case Else

        End Select
        ' Shown only for a leading word other than SELECT; a SELECT that fails returns Nothing
        ' without a message.
        MessageBox.Show("Malformed query string '" + query_string + "'")

        Return Nothing
    End Function

    ''' <summary>
    ''' The result is untyped, so it is Object: 128 uppercase hex characters on success, or Nothing
    ''' after any error is written to the console.
    ''' </summary>
    Public Function hashSHA512(filePath As String)
        Try
            Dim hasher As New System.Security.Cryptography.SHA512CryptoServiceProvider()
            ' The share mode lets other readers keep the file open while it is hashed.
            Dim file = New System.IO.FileStream(filePath, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.Read, 8192)
            hasher.ComputeHash(file)
            file.Close()

            Dim hash As Byte() = hasher.Hash
            Dim sb As New System.Text.StringBuilder()
            For Each b As Byte In hash
                ' X2 writes each of the 64 digest bytes as two uppercase hex digits.
                sb.Append(String.Format("{0:X2}", b))
            Next
            Return sb.ToString()
        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
        Return Nothing
    End Function

    Private Function Select_fx(query() As String) As Array
        Try
            ' FROM and WHERE are matched case-sensitively; any exception below yields Nothing.
            ' Query_db has already taken the SELECT word off, so query(1) starts with the columns.
            Dim from_Cols As String() = query(1).Trim().Split(New String() {"FROM"}, 2, StringSplitOptions.None)
            Dim Cols As String = from_Cols(0).Trim()

            ' The names are not trimmed, so "a,b" matches headers a and b, but "a, b" looks for "
            ' b".
            Dim selected_Cols As String() = Cols.Split(New Char() {","c})
            ' When there is no FROM, this index is out of range, and the Catch returns Nothing.
            Dim table_name As String = from_Cols(1).Trim()
            Console.WriteLine(table_name)

            'check if command has a WHERE clause
            Dim pre_where As String() = query(1).Trim().Split(New String() {"WHERE"}, 2, StringSplitOptions.None)

            ' Keeps the text before any WHERE, so "a FROM users WHERE x" gives "users".
            Dim table_name2 As String = table_name.Split(New String() {"WHERE"}, 2, StringSplitOptions.None)(0).Trim()
            If table_exists(table_name2) Then
                Dim results = IO.File.ReadAllLines(Create_file(table_name2))
                ' The file's first line is the header, a pipe-separated list of column names.
                Dim all_cols As String() = results(0).Split(New Char() {"|"c})

                'get the indexes of the selected columns
                Dim indexes(selected_Cols.Length - 1) As Integer
                Dim index As Integer = 0
                For Each i As String In selected_Cols
                    ' An unknown column gives -1, and reading split_set(-1) later makes the whole
                    ' call return Nothing.
                    indexes(index) = Array.IndexOf(all_cols, i)
                    index += 1
                Next

                'check if command has a LIMIT clause
                Dim post_limit As String() = If(pre_where.Length > 1, pre_where(1), "").Trim().Split(New String() {"LIMIT"}, 2, StringSplitOptions.None)
                Dim where_clause As String = post_limit(0).Trim()
                Dim post_where_cols As String() = where_clause.Split(New Char() {","c})

                Dim indexes2(post_where_cols.Length - 1) As Integer
                Dim index2 As Integer = 0
                For Each xy As String In post_where_cols
                    indexes2(index2) = Array.IndexOf(all_cols, xy)
                    index2 += 1
                Next

                ' Holds one string array per file line, in file order.
                Dim to_return_list As Array() = New Array() {}
                Dim count_out As Integer = 0
                Dim count_rows As Integer = 0
                For Each row As String In results
                    Dim temp_index = New String(indexes.Length - 1) {}

                    ' For the header line temp_index keeps all Nothing values, so the result
                    ' starts with that empty entry. For example, header "id|name", row "1|Ann" and
                    ' SELECT name FROM t give {{Nothing}, {"Ann"}}.
                    If count_out > 0 Then
                        ' A row with fewer fields than a selected index needs throws, so the call
                        ' returns Nothing.
                        Dim split_set As String() = row.Split(New Char() {"|"c})

                        Dim count As Integer = 0
                        For Each y As Integer In indexes
                            temp_index(count) = split_set(y)
                            count += 1
                        Next
                    Else
                        count_out = 1
                    End If

                    ' Grows the result by one slot for each line read.
                    ReDim Preserve to_return_list(to_return_list.Length)
                    to_return_list(to_return_list.Length - 1) = temp_index
                Next

                Return to_return_list

            Else
                ' A missing table returns Nothing, the same as an error, so callers cannot tell
                ' the two apart.
                Return Nothing
            End If

        Catch ex As Exception
            Console.WriteLine(ex.ToString())

            Return Nothing
        End Try
    End Function

    Public Function DBConnection() As SqlConnection
        If String.IsNullOrEmpty(My.Settings.newConnectionString) Then
            checkDBExists()
        End If
        ' The builder parses the saved string, so a malformed setting throws here.
        Dim conStrBuilder As New SqlConnectionStringBuilder(My.Settings.newConnectionString)
        Dim conn As New SqlClient.SqlConnection(conStrBuilder.ConnectionString)

        If conn.State = ConnectionState.Open Then
        Else
            ' A newly constructed connection starts closed, so this opens it; the caller owns the
            ' open connection and must dispose it.
            conn.Open()
        End If
        Return conn
    End Function

    Public Function GetTableData(query As String) As DataTable
        ' Using disposes the connection after Fill, even when the query throws.
        Using conn As SqlConnection = DBConnection()
            Dim dt As New DataTable
            Dim sda As New SqlDataAdapter(query, conn)
            sda.Fill(dt)
            Return dt
        End Using
    End Function

    ''' <summary>
    ''' Returns False whether the command succeeds or fails, so callers learn of a failure only from
    ''' the console output.
    ''' </summary>
    Public Function RunQuery(query As String)
        Try


            Using conn As SqlConnection = DBConnection(), com As New SqlCommand(query, conn)
                com.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Console.WriteLine(ex.ToString())
        End Try
        Return False
    End Function

    Public Sub close_DBConnection()
        Dim connectionString As String = ""
        Dim conn As New SqlClient.SqlConnection(connectionString)

        If conn.State <> ConnectionState.Closed Then
            conn.Close()
        End If
    End Sub
End Class
