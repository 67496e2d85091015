Imports System.Data

''' <summary>
''' GMDBAdoOdbc on a DSN of the SQLite3 ODBC driver, registered in the file ODBCINI names, on a
''' database file the test makes.
''' </summary>
Public Class OdbcTests
    Inherits GBasicTest

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own connection, DSN and
    ''' freshly seeded table.
    ''' </summary>
    Protected ReadOnly db As New GMDBAdoOdbc()
    ''' <summary>
    ''' Holds one baseName|method|status entry for each TraceEvent that db raises.
    ''' </summary>
    Private ReadOnly traced As New List(Of String)

    Public Sub New()
        ' A random eight-character suffix keeps each instance's DSN distinct, since every instance
        ' appends its entry to the same odbc.ini.
        Dim dsn As String = "GB" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Dim ini As String = Path.GetTempPath() & "gbasic-tests/odbc.ini"
        ' Each entry is a section with Driver and Database lines separated by LF, pointing at
        ' base.db under Folder written with forward slashes.
        File.AppendAllText(ini, "[" & dsn & "]" & vbLf & "Driver=SQLite3" & vbLf & "Database=" & Folder.Replace("\", "/") & "/base.db" & vbLf)
        ' ODBCINI tells the ODBC driver manager which ini file holds the user DSNs, so it must be
        ' set before Init connects.
        Environment.SetEnvironmentVariable("ODBCINI", ini)
        AddHandler db.TraceEvent, Sub(level, baseName, method, time, status, query) traced.Add(baseName & "|" & method & "|" & status)
        Assert.True(db.Init(dsn, GB.UserName, GB.Password, False))
        Assert.True(db.ExecuteQuery("CREATE TABLE Items (Code VARCHAR(10) PRIMARY KEY, CompanyCode VARCHAR(5), Label VARCHAR(40), Pic BLOB)"))
        ' These four rows seed the table: two rows for company 01, one for 02, and C with a NULL
        ' company. The counts in later tests rely on them.
        For Each row As String In {"'B','01','Beta'", "'A','02','Alpha'", "'A2','01','Alpha two'", "'C',NULL,'Gamma'"}
            Assert.True(db.ExecuteQuery("INSERT INTO Items (Code, CompanyCode, Label) VALUES (" & row & ")"))
        Next
    End Sub

    ''' <summary>
    ''' db is disposed first, then the base cleanup runs.
    ''' </summary>
    Public Overrides Sub Dispose()
        db.Dispose()
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub QueriesIntoEveryKindOfResult()
        Dim reader As IDataReader = Nothing
        ' Each overload of ExecuteQueryWithResultNoNbr fills whichever output type is passed. The
        ' raw reader is closed here once it has been read.
        Assert.True(db.ExecuteQueryWithResultNoNbr("SELECT Code FROM Items ORDER BY Code", reader))
        Assert.True(reader.Read())
        Assert.Equal("A", reader.GetString(0))
        reader.Close()
        Dim table As DataTable = Nothing
        Assert.True(db.ExecuteQueryWithResultNoNbr("SELECT * FROM Items", table))
        Assert.Equal(4, table.Rows.Count)
        Dim rs As GMDBResultSet = Nothing, n As Integer
        ' ExecuteQueryWithResult also returns the row count in n. rs starts on the first row and
        ' can be read by column name or by index.
        Assert.True(db.ExecuteQueryWithResult("SELECT Code, Label FROM Items WHERE CompanyCode='01' ORDER BY Code", rs, n))
        Assert.Equal(2, n)
        Assert.Equal(2, rs.FieldCount())
        Assert.Equal("A2", rs("Code").Value)
        rs.MoveNext()
        Assert.Equal("Beta", rs(1).Value)
        rs.MoveNext()
        ' MoveNext past the last of the two rows sets EOF.
        Assert.True(rs.EOF)
        Dim dr As GMDBDataReader = Nothing
        Assert.True(db.ExecuteQueryWithResultNoNbr("SELECT Label FROM Items WHERE Code='C'", dr))
        Assert.False(dr.EOF)
        Assert.Equal("Gamma", dr("Label").Value)
        dr.MoveNext()
        Assert.True(dr.EOF)
        dr.Close()
        ' Successful calls raise TraceEvent with status OK, and the first event's base name is the
        ' DSN connection string.
        Assert.Contains(traced, Function(t) t.EndsWith("|ExecuteQueryWithResultNoNbr|OK"))
        Assert.StartsWith("DSN=GB", traced(0))
    End Sub

    <Fact>
    Public Sub TransactionsCommitAndRollBack()
        Assert.True(db.BeginTransaction())
        Assert.True(db.ExecuteQuery("DELETE FROM Items"))
        ' EndTransaction(False) rolls back, so all four rows remain. EndTransaction(True) below
        ' commits the single delete, which leaves three.
        Assert.True(db.EndTransaction(False))
        Dim rs As GMDBResultSet = Nothing, n As Integer
        db.ExecuteQueryWithResult("SELECT * FROM Items", rs, n)
        Assert.Equal(4, n)
        Assert.True(db.BeginTransaction())
        Assert.True(db.ExecuteQuery("DELETE FROM Items WHERE Code='C'"))
        Assert.True(db.EndTransaction(True))
        db.ExecuteQueryWithResult("SELECT * FROM Items", rs, n)
        Assert.Equal(3, n)
        ' Ending when no transaction is open still returns True.
        Assert.True(db.EndTransaction(True))
        ' A new transaction reports the failed commit of the one still open.
        Assert.True(db.ExecuteQuery("PRAGMA foreign_keys=ON"))
        ' The deferred foreign key lets the bad insert succeed at once and be checked only at
        ' commit.
        Assert.True(db.ExecuteQuery("CREATE TABLE Lines (Code VARCHAR(10) REFERENCES Items(Code) DEFERRABLE INITIALLY DEFERRED)"))
        Assert.True(db.BeginTransaction())
        Assert.True(db.ExecuteQuery("INSERT INTO Lines VALUES ('Z')"))
        Assert.False(db.BeginTransaction())
        Assert.Contains("FOREIGN KEY", GB.Error.message.Message)
        db.ExecuteQueryWithResult("SELECT * FROM Lines", rs, n)
        ' The rejected insert leaves Lines empty.
        Assert.Equal(0, n)
    End Sub

    <Fact>
    Public Sub BlobsFromBytesAndFromAFile()
        ' UpdateBlob takes either bytes or a file path. A file that does not exist gives False.
        Assert.True(db.UpdateBlob("Items", "Pic", "WHERE Code='A'", New Byte() {1, 2, 3}))
        Dim picture As String = Folder & "\pic.bin"
        File.WriteAllBytes(picture.Replace("\", "/"), New Byte() {9, 8})
        Assert.True(db.UpdateBlob("Items", "Pic", "WHERE Code='B'", picture))
        Assert.False(db.UpdateBlob("Items", "Pic", "WHERE Code='B'", Folder & "\none.bin"))
        Dim table As DataTable = Nothing
        ' hex() makes the stored bytes comparable as text, two digits per byte.
        db.ExecuteQueryWithResultNoNbr("SELECT hex(Pic) FROM Items WHERE Code IN ('A','B') ORDER BY Code", table)
        Assert.Equal("010203", table.Rows(0)(0))
        Assert.Equal("0908", table.Rows(1)(0))
    End Sub

    <Fact>
    Public Sub InsertsADataTable()
        Dim table As New DataTable()
        table.Columns.Add("Code", GetType(String))
        table.Columns.Add("CompanyCode", GetType(String))
        table.Columns.Add("Label", GetType(String))
        table.Columns.Add("Pic", GetType(Byte()))
        table.Rows.Add("D", "01", "Delta")
        table.Rows.Add("E", "01", "Epsilon")
        ' AcceptChanges marks the rows unchanged, yet InsertDataTable still inserts them. The
        ' cloned table below, whose rows are newly added, is inserted too.
        table.AcceptChanges()
        Assert.True(db.InsertDataTable(table, "Items"))
        Dim rs As GMDBResultSet = Nothing, n As Integer
        db.ExecuteQueryWithResult("SELECT * FROM Items WHERE Label LIKE '%silon'", rs, n)
        Assert.Equal(1, n)
        Dim fresh As DataTable = table.Clone()
        fresh.Rows.Add("F", "01", "Phi")
        Assert.True(db.InsertDataTable(fresh, "Items"))
        db.ExecuteQueryWithResult("SELECT * FROM Items WHERE Code='F'", rs, n)
        Assert.Equal(1, n)
    End Sub

    <Fact>
    Public Sub FailuresFillTheErrorRecord()
        ' Code A already exists, so the primary key rejects the insert. The expected record shows
        ' the generic database code, the fatal level, and the failing SQL in System.
        Assert.False(db.ExecuteQuery("INSERT INTO Items (Code) VALUES ('A')"))
        Assert.Equal(GError.EDatabase.EDB_ERROR_OTHER, CType(GB.Error.ErrNumber, GError.EDatabase))
        Assert.Equal(EErrorLevel.EELFATAL, GB.Error.Level)
        Assert.Equal("Erreur de base de données", GB.Error.message.Message)
        Assert.Contains("INSERT INTO Items (Code) VALUES ('A')", GB.Error.System)
        Assert.False(db.ExecuteQuery("DELETE FROM Nowhere"))
        Assert.Contains("Nowhere", GB.Error.System)
        Dim table As DataTable = Nothing, reader As IDataReader = Nothing
        ' A syntax error fills Class and Method with the class and overload that failed.
        Assert.False(db.ExecuteQueryWithResultNoNbr("SELEC nothing", table))
        Assert.Equal("GMDBAdoOdbc", GB.Error.Class)
        Assert.Equal("ExecuteQueryWithResultNoNbr", GB.Error.Method)
        Assert.False(db.ExecuteQueryWithResultNoNbr("SELECT * FROM Nowhere", reader))
        Assert.Equal(GError.EDatabase.EDB_ERROR_OTHER, CType(GB.Error.ErrNumber, GError.EDatabase))
        Dim rs As GMDBResultSet = Nothing, n As Integer = 5
        ' On failure n is reset to 0 although it held 5, and rs stays Nothing.
        Assert.False(db.ExecuteQueryWithResult("SELECT * FROM Nowhere", rs, n))
        Assert.Equal(0, n)
        Assert.Null(rs)
        ' Failures are traced too, with a status other than OK.
        Assert.Contains(traced, Function(t) t.Contains("|ExecuteQuery|") AndAlso Not t.EndsWith("|OK"))
    End Sub

    <Fact>
    Public Sub ItemListsFromQueries()
        ' The list is sorted by code. Its Label puts the code, a dash and the company, padded with
        ' spaces, before the text, and GetLabelWithoutCode returns the text alone.
        Dim list As GItemList = GItemList.MakeDefaultListCodeAndCompany(db, True, "Items", "WHERE CompanyCode IS NOT NULL")
        Assert.Equal({"A", "A2", "B"}, list.Select(Function(i) i.Code).ToArray())
        Assert.Equal("A-02     Alpha", list(0).Label)
        Assert.Equal("Alpha two", list(1).GetLabelWithoutCode())
        ' SearchItem returns the 0-based index of the item matching code and company. A wrong
        ' company gives a negative result, and Nothing as the company matches on code alone.
        Assert.Equal(2, list.SearchItem("B", "01"))
        Assert.True(list.SearchItem("B", "02") < 0)
        Assert.Equal(1, list.SearchItem("A2", Nothing))
        ' The pattern uses * as its wildcard and ignores case, so a* matches both A and A2.
        Assert.Equal({"A", "A2"}, list.GetItemsWithCodeLike("a*").Select(Function(i) i.Code).ToArray())

        ' Left unsorted, the list keeps the query's descending label order, so Gamma comes first.
        ' C's NULL company matches an empty string but not 01.
        Dim unsorted As GItemList = GItemList.MakeListCodeAndCompany(db, False, False, "SELECT * FROM Items ORDER BY Label DESC", "Code", "CompanyCode", "Label", False, 0)
        Assert.Equal("Gamma", unsorted(0).Label)
        Assert.Equal(0, unsorted.SearchItem("C", ""))
        Assert.Equal(-1, unsorted.SearchItem("C", "01"))

        ' With width 3, C is padded with spaces before its label, giving C   Gamma. SearchItem
        ' finds it at index 3 by code alone.
        Dim codes As GItemList = GItemList.MakeListCodeOnly(db, "SELECT Code, Label FROM Items ORDER BY Code", "Code", "Label", 3)
        Assert.Equal("C   Gamma", codes(3).Label)
        Assert.Equal(3, codes.SearchItem("C", Nothing))
        ' A failing query gives an empty list, not Nothing, since Assert.Empty would throw on
        ' Nothing.
        Assert.Empty(GItemList.MakeListCodeOnly(db, "SELECT * FROM Nowhere", "Code", "Label", 3))
    End Sub
End Class
