' Stand-in for DAO, the Jet engine's COM library, which is not to be had here. The Jet engine is not
' rebuilt: a database is an SQLite file, and the SQL work is handed on to SQLite through
' Mono.Data.Sqlite. Only the members GBasic calls are here. Linked tables are recorded in the file
' (table MSysLinks) and listed, but reaching a source through a link is not rebuilt. The database
' password is kept in the file (table MSysPassword). Errors are raised with DAO's numbers where
' GBasic reads them (3024 missing file, 3031 wrong password, 3051 read-only file).
Imports System.Data
Imports System.IO
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DAO

    Public Enum RecordsetOptionEnum
        dbFailOnError = 128
    End Enum

    Public Class DBEngine
        Private ReadOnly _workspace As New Workspace

        ''' <summary>
        ''' One workspace, Workspaces(0).
        ''' </summary>
        Public ReadOnly Property Workspaces(ByVal index As Integer) As Workspace
            Get
                If index <> 0 Then Err.Raise(3265, "DAO.DBEngine", "Item not found in this collection.")
                Return _workspace
            End Get
        End Property

        ''' <summary>
        ''' Writes a compacted copy of SrcName into DstName, which must not exist yet.
        ''' </summary>
        Public Sub CompactDatabase(ByVal SrcName As String, ByVal DstName As String)
            If File.Exists(DstName) Then Err.Raise(3204, "DAO.DBEngine", "Database already exists.")
            Using db As Database = _workspace.OpenDatabase(SrcName, True, False, "MS Access;PWD=" & Database.StoredPassword(SrcName))
                db.Run("VACUUM INTO @dst", New SqliteParameter("@dst", Path.GetFullPath(DstName)))
            End Using
        End Sub
    End Class

    Public Class Workspace
        Private ReadOnly _databases As New List(Of Database)

        ''' <summary>
        ''' Exclusive is accepted but never used, so a file opened with Exclusive True can still be
        ''' opened again, whereas DAO refuses other opens of a database that is held exclusively.
        ''' </summary>
        Public Function OpenDatabase(ByVal Name As String, Optional ByVal Exclusive As Boolean = False, Optional ByVal [ReadOnly] As Boolean = False, Optional ByVal Connect As String = "") As Database
            If Not File.Exists(Name) Then Err.Raise(3024, "DAO.Workspace", "Could not find file '" & Name & "'.")
            If (File.GetAttributes(Name) And FileAttributes.ReadOnly) <> 0 Then
                Err.Raise(3051, "DAO.Workspace", "The database engine cannot open the file '" & Name & "'. It is read-only.")
            End If
            Dim password As Match = Regex.Match(Connect, "PWD=([^;]*)", RegexOptions.IgnoreCase)
            If Database.StoredPassword(Name) <> If(password.Success, password.Groups(1).Value, "") Then
                Err.Raise(3031, "DAO.Workspace", "Not a valid password.")
            End If
            Dim db As New Database(Name, [ReadOnly])
            Forget()
            _databases.Add(db)
            Return db
        End Function

        Friend Sub Forget()
            _databases.RemoveAll(Function(d) d.IsClosed)
        End Sub

        ''' <summary>
        ''' Each call sends a plain BEGIN to every open database, so a second BeginTrans before
        ''' CommitTrans or Rollback fails in SQLite, which refuses BEGIN inside a transaction,
        ''' whereas DAO allows transactions to nest within a workspace.
        ''' </summary>
        Public Sub BeginTrans()
            ForEachDatabase("BEGIN")
        End Sub

        Public Sub CommitTrans()
            ForEachDatabase("COMMIT")
        End Sub

        Public Sub Rollback()
            ForEachDatabase("ROLLBACK")
        End Sub

        Private Sub ForEachDatabase(ByVal sql As String)
            Forget()
            For Each db As Database In _databases
                db.Run(sql)
            Next
        End Sub
    End Class

    Public Class Database
        Implements IDisposable

        Private _connection As SqliteConnection
        Private ReadOnly _name As String

        Friend Sub New(ByVal name As String, ByVal [readOnly] As Boolean)
            _name = name
            _connection = New SqliteConnection("Data Source=" & name & ";Version=3;FailIfMissing=True" & If([readOnly], ";Read Only=True", ""))
            _connection.Open()
        End Sub

        ''' <summary>
        ''' The password kept in the file, "" when it has none.
        ''' </summary>
        Friend Shared Function StoredPassword(ByVal fileName As String) As String
            Using connection As New SqliteConnection("Data Source=" & fileName & ";Version=3;FailIfMissing=True;Read Only=True")
                connection.Open()
                Using cmd As New SqliteCommand("SELECT Pwd FROM MSysPassword", connection)
                    Try
                        Return CStr(If(cmd.ExecuteScalar(), ""))
                    Catch ex As SqliteException
                        Return ""
                    End Try
                End Using
            End Using
        End Function

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Friend ReadOnly Property IsClosed As Boolean
            Get
                Return _connection Is Nothing
            End Get
        End Property

        Friend Function Run(ByVal sql As String, ByVal ParamArray parameters() As SqliteParameter) As Integer
            Using cmd As New SqliteCommand(sql, _connection)
                cmd.Parameters.AddRange(parameters)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Friend Function Query(ByVal sql As String, ByVal ParamArray parameters() As SqliteParameter) As DataTable
            Dim table As New DataTable
            Using cmd As New SqliteCommand(sql, _connection)
                cmd.Parameters.AddRange(parameters)
                Using reader As SqliteDataReader = cmd.ExecuteReader()
                    table.Load(reader)
                End Using
            End Using
            Return table
        End Function

        ''' <summary>
        ''' Any SQL error raises, whatever the options.
        ''' </summary>
        Public Sub Execute(ByVal Query As String, Optional ByVal Options As RecordsetOptionEnum = 0)
            Run(Query)
        End Sub

        Public Function OpenRecordset(ByVal Name As String) As Recordset
            Return New Recordset(Me, Name)
        End Function

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        Public Function CreateTableDef(ByVal Name As String) As TableDef
            Return New TableDef With {.Name = Name}
        End Function

        Public Sub NewPassword(ByVal bstrOld As String, ByVal bstrNew As String)
            If StoredPassword(_name) <> bstrOld Then Err.Raise(3031, "DAO.Database", "Not a valid password.")
            Run("CREATE TABLE IF NOT EXISTS MSysPassword(Pwd TEXT)")
            Run("DELETE FROM MSysPassword")
            Run("INSERT INTO MSysPassword(Pwd) VALUES (@pwd)", New SqliteParameter("@pwd", bstrNew))
        End Sub

        Public Sub Close()
            If _connection IsNot Nothing Then
                _connection.Close()
                _connection.Dispose()
                _connection = Nothing
            End If
        End Sub

        Private Sub Dispose() Implements IDisposable.Dispose
            Close()
        End Sub
    End Class

    Public Class TableDef
        Public Property Name As String
        Public Property Connect As String = ""
        Public Property SourceTableName As String = ""
    End Class

    ''' <summary>
    ''' The file's own tables (with an empty Connect) and the linked tables recorded by Append.
    ''' </summary>
    Public Class TableDefs
        Implements IEnumerable

        Private ReadOnly _db As Database

        Friend Sub New(ByVal db As Database)
            _db = db
        End Sub

        Private Function HasLinks() As Boolean
            Return _db.Query("SELECT name FROM sqlite_master WHERE type='table' AND name='MSysLinks'").Rows.Count > 0
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim defs As New List(Of TableDef)
            ' DAO's TableDefs also lists the system tables whose names start with MSys. This stub
            ' leaves out every table named like sqlite% or MSys%, and that includes its own
            ' MSysLinks and MSysPassword.
            For Each row As DataRow In _db.Query("SELECT name FROM sqlite_master WHERE type='table' AND name NOT LIKE 'sqlite%' AND name NOT LIKE 'MSys%'").Rows
                defs.Add(New TableDef With {.Name = CStr(row(0))})
            Next
            If Not HasLinks() Then Return defs.GetEnumerator()
            For Each row As DataRow In _db.Query("SELECT Name, Connect, SourceTableName FROM MSysLinks").Rows
                defs.Add(New TableDef With {.Name = CStr(row(0)), .Connect = CStr(row(1)), .SourceTableName = CStr(row(2))})
            Next
            Return defs.GetEnumerator()
        End Function

        Public Sub Append(ByVal td As TableDef)
            _db.Run("CREATE TABLE IF NOT EXISTS MSysLinks(Name TEXT PRIMARY KEY, Connect TEXT, SourceTableName TEXT)")
            _db.Run("INSERT INTO MSysLinks(Name, Connect, SourceTableName) VALUES (@n, @c, @s)",
                    New SqliteParameter("@n", td.Name), New SqliteParameter("@c", td.Connect), New SqliteParameter("@s", td.SourceTableName))
        End Sub

        Public Sub Delete(ByVal Name As String)
            If Not HasLinks() OrElse _db.Run("DELETE FROM MSysLinks WHERE Name=@n", New SqliteParameter("@n", Name)) = 0 Then
                _db.Run("DROP TABLE [" & Name.Replace("]", "]]") & "]")
            End If
        End Sub
    End Class

    ''' <summary>
    ''' The rows of a query, read at once. Edit and Update write the fields changed in between back to
    ''' the row's table, found by the row's original values.
    ''' </summary>
    Public Class Recordset
        Private ReadOnly _db As Database
        Private ReadOnly _table As String
        Private _rows As DataTable
        Private _position As Integer
        Private ReadOnly _pending As New Dictionary(Of String, Object)

        Friend Sub New(ByVal db As Database, ByVal source As String)
            _db = db
            Dim from As Match = Regex.Match(source, "\bFROM\s+(\[[^\]]+\]|\w+)", RegexOptions.IgnoreCase)
            If from.Success Then
                _table = from.Groups(1).Value
            Else
                _table = "[" & source & "]"
                source = "SELECT * FROM " & _table
            End If
            _rows = db.Query(source)
        End Sub

        Public ReadOnly Property EOF As Boolean
            Get
                Return _rows Is Nothing OrElse _position >= _rows.Rows.Count
            End Get
        End Property

        Public Sub MoveNext()
            ' Only the position moves, so stepping past the last row raises nothing here and EOF
            ' simply stays True. DAO instead raises "No current record" when MoveNext is called
            ' while EOF is already True.
            _position += 1
        End Sub

        Public Sub MoveFirst()
            ' On an empty recordset this quietly sets position 0, where DAO raises "No current
            ' record".
            _position = 0
        End Sub

        Public ReadOnly Property Fields(ByVal Name As String) As Field
            Get
                Return New Field(Me, Name)
            End Get
        End Property

        Friend Function GetValue(ByVal name As String) As Object
            If _pending.ContainsKey(name) Then Return _pending(name)
            Return _rows.Rows(_position)(name)
        End Function

        Friend Function GetPendingBytes(ByVal name As String) As Object
            If _pending.ContainsKey(name) Then Return _pending(name)
            Return Nothing
        End Function

        Friend Sub SetValue(ByVal name As String, ByVal value As Object)
            _pending(name) = value
        End Sub

        Public Sub Edit()
            _pending.Clear()
        End Sub

        Public Sub Update()
            ' Update is not tied to Edit here. Changes made by AppendChunk are written even when
            ' Edit was never called, and an Update with nothing pending returns without error. DAO
            ' raises "Update or CancelUpdate without AddNew or Edit" in that case.
            If _pending.Count = 0 Then Return
            Dim row As DataRow = _rows.Rows(_position)
            Dim parameters As New List(Of SqliteParameter)
            Dim sets As New List(Of String)
            Dim wheres As New List(Of String)
            For Each change As KeyValuePair(Of String, Object) In _pending
                sets.Add("[" & change.Key & "]=@s" & sets.Count)
                parameters.Add(New SqliteParameter("@s" & (sets.Count - 1), change.Value))
            Next
            For Each column As DataColumn In _rows.Columns
                wheres.Add("[" & column.ColumnName & "] IS @w" & wheres.Count)
                parameters.Add(New SqliteParameter("@w" & (wheres.Count - 1), row(column)))
            Next
            ' The WHERE clause matches every column's original value. If several rows agree in all
            ' columns, each of them is changed, whereas DAO's Update changes only the current
            ' record.
            _db.Run("UPDATE " & _table & " SET " & String.Join(", ", sets) & " WHERE " & String.Join(" AND ", wheres), parameters.ToArray())
            For Each change As KeyValuePair(Of String, Object) In _pending
                row(change.Key) = change.Value
            Next
            _pending.Clear()
        End Sub

        Public Sub Close()
            _rows = Nothing
        End Sub
    End Class

    Public Class Field
        Private ReadOnly _recordset As Recordset
        Private ReadOnly _name As String

        Friend Sub New(ByVal recordset As Recordset, ByVal name As String)
            _recordset = recordset
            _name = name
        End Sub

        Public ReadOnly Property Value As Object
            Get
                Return _recordset.GetValue(_name)
            End Get
        End Property

        ''' <summary>
        ''' Adds bytes to the field's value since Edit; the first chunk replaces what was there.
        ''' </summary>
        Public Sub AppendChunk(ByVal Val As Object)
            Dim current As Byte() = TryCast(_recordset.GetPendingBytes(_name), Byte())
            Dim chunk As Byte() = CType(Val, Byte())
            If current Is Nothing Then current = New Byte() {}
            Dim joined(current.Length + chunk.Length - 1) As Byte
            current.CopyTo(joined, 0)
            chunk.CopyTo(joined, current.Length)
            _recordset.SetValue(_name, joined)
        End Sub
    End Class

End Namespace
