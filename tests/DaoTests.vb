''' <summary>
''' Tests the DAO wrapper GMDBDAO on a fresh database file for each test. The constructor creates
''' the file, opens it, runs LockTable.sql from the folder of the GBasic assembly, and fills table T
''' with ('A',1) and (NULL,2); Dispose closes the wrapper before the base cleanup. Each test covers
''' one area: opening, queries, transactions, locks, linked tables, blobs, column changes, repair
''' and compact, passwords, and the version number. Failures are checked through the message, Info
''' or System text the wrapper leaves in GB.Error.
''' </summary>
Public Class DaoTests
    Inherits GBasicTest

    ''' <summary>
    ''' The path is kept so tests can repair, compact, re-password or reopen the same file.
    ''' </summary>
    Private ReadOnly dbFile As String
    Private ReadOnly db As New GMDBDAO()

    ''' <summary>
    ''' An empty database file (an empty file is an empty SQLite database), opened, with the
    ''' shipped LockTable schema and a table T.
    ''' </summary>
    Public Sub New()
        dbFile = MakeFile("base.mdb", "")
        Assert.True(db.Init(dbFile))
        ' CodeBase is a URI, so it is turned into a local path to find the schema file next to the
        ' GBasic assembly.
        Dim schema As String = File.ReadAllText(Path.Combine(Path.GetDirectoryName(New Uri(GetType(GGBasic).Assembly.CodeBase).LocalPath), "LockTable.sql"))
        Assert.True(db.ExecuteQuery(schema))
        Assert.True(db.ExecuteQuery("CREATE TABLE T (Code VARCHAR(10), Qty INTEGER)"))
        Assert.True(db.ExecuteQuery("INSERT INTO T VALUES ('A', 1)"))
        ' With ORDER BY Qty the 'A' row comes first, and the NULL code row is second.
        Assert.True(db.ExecuteQuery("INSERT INTO T VALUES (NULL, 2)"))
    End Sub

    Public Overrides Sub Dispose()
        ' The database is closed before the base class's Dispose runs.
        db.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Rows returns only the row count and fails the test if the query fails.
    ''' </summary>
    Private Function Rows(ByVal query As String) As Integer
        Dim rs As DAO.Recordset = Nothing, n As Integer
        Assert.True(db.ExecuteQueryWithResult(query, rs, n))
        Return n
    End Function

    <Fact>
    Public Sub InitOnAMissingFolderFails()
        Dim other As New GMDBDAO()
        ' The "none" subfolder does not exist, so Init fails, Base stays Nothing and Info holds
        ' the path.
        Assert.False(other.Init(Folder & "\none\base.mdb"))
        Assert.Null(other.Base)
        Assert.Equal("Ouverture de la base de données impossible", GB.Error.message.Message)
        Assert.Equal(Folder & "\none\base.mdb", GB.Error.Info)
    End Sub

    <Fact>
    Public Sub InitOnAReadOnlyFileClearsTheAttributeAndRetries()
        Dim f As New GBasicFile(MakeFile("ro.mdb", ""))
        ' The file is made read-only first. The test expects Init to clear the attribute and
        ' succeed, which the IsReadOnly check after it confirms.
        f.SetReadOnly(True)
        Assert.True(f.IsReadOnly())
        Dim other As New GMDBDAO()
        Assert.True(other.Init(f.Path))
        Assert.False(f.IsReadOnly())
        other.Dispose()
    End Sub

    <Fact>
    Public Sub QueriesCountRowsAndLeaveTheCursorOnTheFirst()
        Dim rs As DAO.Recordset = Nothing, n As Integer
        Assert.True(db.ExecuteQueryWithResult("SELECT Code, Qty FROM T ORDER BY Qty", rs, n))
        ' n is the row count, and rs is left on the first row, 'A' under ORDER BY Qty. An empty
        ' result gives n = 0 with rs at EOF.
        Assert.Equal(2, n)
        Assert.Equal("A", rs.Fields("Code").Value)
        Assert.True(db.ExecuteQueryWithResult("SELECT * FROM T WHERE Qty > 5", rs, n))
        Assert.Equal(0, n)
        Assert.True(rs.EOF)
        Assert.False(db.ExecuteQuery("INSERT INTO Nowhere VALUES (1)"))
        ' On a failed query, GB.Error.System carries the SQL text.
        Assert.Contains("INSERT INTO Nowhere VALUES (1)", GB.Error.System)
        Assert.Equal("La requête a échoué", GB.Error.message.Message)
        Assert.False(db.ExecuteQueryWithResult("SELECT * FROM Nowhere", rs, n))
        Assert.Equal("La requête de sélection a échoué", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub TransactionsRollBackAndCommit()
        Assert.True(db.BeginTransaction())
        Assert.True(db.ExecuteQuery("DELETE FROM T"))
        ' EndTransaction(False) rolls back, so both rows are still there. A later commit keeps the
        ' delete, and a commit with no open transaction fails.
        Assert.True(db.EndTransaction(False))
        Assert.Equal(2, Rows("SELECT * FROM T"))
        Assert.True(db.BeginTransaction())
        Assert.True(db.ExecuteQuery("DELETE FROM T WHERE Qty=1"))
        Assert.True(db.CommitTransaction())
        Assert.Equal(1, Rows("SELECT * FROM T"))
        Assert.False(db.CommitTransaction())
        Assert.Equal("Validation de la transaction impossible", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub LocksOnceUntilUnlocked()
        Assert.True(db.LockDatabase())
        ' A second LockDatabase without an unlock in between fails.
        Assert.False(db.LockDatabase())
        Assert.Equal("Verrouillage impossible", GB.Error.message.Message)
        Assert.True(db.LockTable("T"))
        Assert.True(db.UnLockDatabase())
        Assert.True(db.LockDatabase())
        Assert.True(db.UnLockTable("T"))
        ' The steps go: database lock, then table lock, then database unlock, then database
        ' relock, then table unlock. That leaves only the database lock row, and UnLockAll removes
        ' it.
        Assert.Equal(1, Rows("SELECT * FROM LockTable"))
        Assert.True(db.UnLockAll())
        Assert.Equal(0, Rows("SELECT * FROM LockTable"))
    End Sub

    <Fact>
    Public Sub LinkedTablesAreCreatedAndDeleted()
        Dim dsn As GDsn = GDsn.MakeDsnAccess("Other", "C:\other.mdb")
        Assert.True(db.LinkedTableCreateAccess("LinkedT", dsn, "T"))
        Dim linked As DAO.TableDef = db.Base.TableDefs.Cast(Of DAO.TableDef)().Single(Function(td) td.Name = "LinkedT")
        ' The Access link's Connect string is ";DATABASE=" followed by the DSN's file path.
        Assert.Equal(";DATABASE=C:\other.mdb", linked.Connect)
        Assert.Equal("T", linked.SourceTableName)
        Assert.True(db.LinkedTableDelete("LinkedT"))
        Assert.DoesNotContain(db.Base.TableDefs.Cast(Of DAO.TableDef)(), Function(td) td.Name = "LinkedT")
        ' Deleting a linked table that is already gone still returns True.
        Assert.True(db.LinkedTableDelete("LinkedT"))
        Assert.False(db.LinkedTableCreateSQL("LinkedX", GDsn.MakeDsnSQLServer("S", "srv", "db"), "Missing", "u", "secret"))
        ' The SQL link fails, and Info holds its connect string with the password replaced by X
        ' characters.
        Assert.Contains("PWD=XXXXXXXXX", GB.Error.Info)
        Assert.DoesNotContain("secret", GB.Error.Info)
        ' A link that cannot be appended, here to a database opened read-only, is a failure.
        db.Base.Close()
        ' DAO OpenDatabase(name, options, readOnly): not exclusive, but read-only, so appending
        ' the link must fail.
        db.Base = New DAO.DBEngine().Workspaces(0).OpenDatabase(dbFile, False, True)
        Assert.False(db.LinkedTableCreateAccess("LinkedR", dsn, "T"))
    End Sub

    <Fact>
    Public Sub PictureGoesIntoAFieldAndBack()
        ' 40000 bytes from a Random seeded with 1, so the content is the same on every run.
        Dim bytes(39999) As Byte
        Call New Random(1).NextBytes(bytes)
        Dim picture As String = Folder & "\pic.bin"
        File.WriteAllBytes(picture.Replace("\", "/"), bytes)
        ' A Nothing field fails at once, and an empty file also fails, as the last assert shows.
        Assert.False(db.CopyPictureIntoField(Nothing, picture))
        Assert.True(db.ExecuteQuery("CREATE TABLE Pics (Id INTEGER, Pic BLOB)"))
        Assert.True(db.ExecuteQuery("INSERT INTO Pics (Id) VALUES (1)"))
        Dim rs As DAO.Recordset = db.Base.OpenRecordset("SELECT * FROM Pics WHERE Id=1")
        rs.Edit()
        Assert.True(db.CopyPictureIntoField(rs.Fields("Pic"), picture))
        rs.Update()
        rs = db.Base.OpenRecordset("SELECT Pic FROM Pics")
        Assert.Equal(bytes, CType(rs.Fields("Pic").Value, Byte()))
        Assert.False(db.CopyPictureIntoField(rs.Fields("Pic"), MakeFile("empty.bin", "")))
    End Sub

    <Fact>
    Public Sub ColumnsAreAddedDroppedAndExtended()
        Assert.True(db.AddColumn("T", "Price", "INTEGER", "5", "Code"))
        Dim rs As DAO.Recordset = Nothing, n As Integer
        db.ExecuteQueryWithResult("SELECT Price FROM T ORDER BY Qty", rs, n)
        Assert.Equal(5L, rs.Fields("Price").Value)
        rs.MoveNext()
        ' The test expects only the first row (Qty 1) to get the value 5, with the second row
        ' DBNull.
        Assert.IsType(Of DBNull)(rs.Fields("Price").Value)
        Assert.True(db.ExtendColumn("T", "Qty", "VARCHAR(20)"))
        db.ExecuteQueryWithResult("SELECT Qty FROM T ORDER BY Qty", rs, n)
        ' After ExtendColumn turns Qty into VARCHAR(20), the value reads back as the text "1".
        Assert.Equal("1", rs.Fields("Qty").Value)
        Assert.True(db.DropColumn("T", "Price"))
        Assert.False(db.ExecuteQuery("SELECT Price FROM T"))
        ' Adding a column whose name already exists fails.
        Assert.False(db.AddColumn("T", "Code", "INTEGER"))
    End Sub

    <Fact>
    Public Sub RepairAndCompactKeepTheData()
        Assert.True(db.Repair(dbFile))
        ' Repair leaves base.bak beside the file, while CompactDatabase with False leaves none.
        Assert.True(File.Exists(Folder & "/base.bak"))
        File.Delete(Folder & "/base.bak")
        Assert.True(db.CompactDatabase(dbFile, False))
        Assert.False(File.Exists(Folder & "/base.bak"))
        Dim reopened As New GMDBDAO()
        Assert.True(reopened.Init(dbFile))
        Dim rs As DAO.Recordset = Nothing, n As Integer
        Assert.True(reopened.ExecuteQueryWithResult("SELECT * FROM T", rs, n))
        Assert.Equal(2, n)
        reopened.Dispose()
        Assert.False(db.CompactDatabase(Folder & "\none.mdb", True))
        Assert.Equal("Réparation de la base de données impossible", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub PasswordChangesOnlyWithTheOldOne()
        Assert.True(New GMDBDAO().ChangePassword(dbFile, "", "new"))
        Assert.False(New GMDBDAO().ChangePassword(dbFile, "wrong", "other"))
        Assert.Equal("Changement du mot de passe impossible", GB.Error.message.Message)
        ' Once a password is set, opening without it fails. Clearing it with the old password
        ' makes the file open again.
        Assert.False(New GMDBDAO().Init(dbFile))
        Assert.True(New GMDBDAO().ChangePassword(dbFile, "new", ""))
        Assert.True(New GMDBDAO().Init(dbFile))
    End Sub

    <Fact>
    Public Sub VersionNumberOfADatabase()
        Assert.True(db.ExecuteQuery("CREATE TABLE GESKI (VersionNumber VARCHAR(20))"))
        ' GetVersionNumber gives Nothing while GESKI has no row, and the stored string once one
        ' exists.
        Assert.Null(New GBasicFile(dbFile).GetVersionNumber())
        Assert.True(db.ExecuteQuery("INSERT INTO GESKI VALUES ('7.1.2')"))
        Assert.Equal("7.1.2", New GBasicFile(dbFile).GetVersionNumber())
    End Sub
End Class
