''' <summary>
''' Wraps a DAO connection to an Access database: Init opens Base on workspace 0, the query,
''' locking, linked-table, column-change and password methods then work through Base, and Dispose
''' closes it. Statements go through ExecuteQuery or ExecuteQueryWithResult, which time each call,
''' write a trace line through OnTrace and report failures to GGlobal.GBI.Error with an ELabel code.
''' Most methods signal failure by returning False. Locks are rows in LockTable; UnLockDatabase and
''' UnLockTable delete only rows carrying the calling process's lock name. Transactions act on
''' workspace 0, not on Base alone.
''' </summary>
Public Class GMDBDAO
    Implements IDisposable

    ''' <summary>
    ''' Database path given to Init, kept only for the trace lines written by OnTraceInfo and
    ''' OnTraceError.
    ''' </summary>
    Private _dataBaseName As String
    ''' <summary>
    ''' Connection opened by Init and replaced by ChangePassword; queries and TableDef operations go
    ''' through it, and Dispose closes it and sets it to Nothing.
    ''' </summary>
    Public Base As DAO.Database
    Public BaseType As GDeclaration.EDBDriverType

    ''' <summary>
    ''' Picks which UPDATE, if any, AddColumn runs after adding a column.
    ''' </summary>
    Private Enum EDefaultValue
        No
        Yes
        OnlyWhenMainFieldIsNotNull
    End Enum

    ''' <summary>
    ''' Codes passed to GBI.Error.Init to say which operation failed; some are shared, e.g.
    ''' LockTable reports ELockdatabase and UnLockTable reports EunLockdatabase.
    ''' </summary>
    Friend Enum ELabel
        EInit = 0
        EBeginTransaction = 1
        EExecuteQueryWithResult = 2
        EExecuteQuery = 3
        ELockdatabase = 4
        EunLockdatabase = 5
        ECommitFailed = 6
        ERollBackFailed = 7
        ELinkTableCreateFailed = 8
        ELinkTableDeleteFailed = 9
        ECopyDataBetweenTablesFailed = 10
        ECopyDataNotSameNumberOfFields = 11
        ECopyDataTableNotEmpty = 12
        ECopyDataNotSameFields = 13
        ECopyDataNotValidTableName = 14
        ERepairFailed = 15
        EChangePasswordFailed = 16
    End Enum


    ''' <summary>
    ''' Overridable so a derived class can redirect tracing; the line reads
    ''' |base|method|seconds|status|query with seconds at three decimals, e.g. 0.12345 prints as
    ''' 0.123s.
    ''' </summary>
    Public Overridable Sub OnTrace(ByVal level As GBasicCS.TraceLevel, ByVal BaseName As String, ByVal Method As String, ByVal executionTime As Double, ByVal status As String, ByVal query As String)
        GGlobal._DBTrace.Print(level, "|{0}|{1}|{2:F3}s|{3}|{4}", BaseName, Method, executionTime, status, query)
    End Sub

    ''' <summary>
    ''' Elapsed time runs from the startDate each caller captured before doing its work.
    ''' </summary>
    Private Sub OnTraceInfo(ByVal Method As String, ByVal query As String, ByVal startDate As Date)
        OnTrace(GBasicCS.TraceLevel.Info, _dataBaseName, Method, Now.Subtract(startDate).TotalSeconds, "OK", query)
    End Sub

    Private Sub OnTraceError(ByVal Method As String, ByVal ex As Exception, ByVal query As String, ByVal startDate As Date)
        OnTrace(GBasicCS.TraceLevel.Error, _dataBaseName, Method, Now.Subtract(startDate).TotalSeconds, ex.Message, query)
    End Sub

    ''' <summary>
    ''' Returns True with Base and BaseType set, or False with Base set to Nothing after tracing and
    ''' reporting a fatal EInit error; exclusive is passed straight to OpenDatabase.
    ''' </summary>
    Public Function Init(ByVal DataBaseName As String, Optional ByVal exclusive As Boolean = False) As Boolean
        _dataBaseName = DataBaseName
        Dim Started As Date = Now
        Dim HasRetry As Boolean
        Dim F As GBasicFile
        On Error GoTo L0
        HasRetry = False
        Err.Clear()
        Base = DAODBEngine.Workspaces(0).OpenDatabase(DataBaseName, exclusive)
        BaseType = GDeclaration.EDBDriverType.EDBDTAccess
        Init = True
        Exit Function
L0:
        ' On error 3051 the file's read-only attribute is cleared and Resume re-runs the
        ' OpenDatabase line; HasRetry becomes True only when clearing succeeds, so a second 3051
        ' after a retry falls through to the error report instead of looping.
        If Err().Number = 3051 And HasRetry = False Then
            F = New GBasicFile
            F.Path = DataBaseName
            HasRetry = F.SetReadOnly(False)
            Base = Nothing
            If HasRetry Then
                Resume
            End If
        End If
        OnTrace(GBasicCS.TraceLevel.Error, _dataBaseName, System.Reflection.MethodBase.GetCurrentMethod.Name, Now.Subtract(Started).TotalSeconds, Err().Description & " (" & Err().Number & ")", "")
        GGlobal.GBI.Error.Init(GGlobal.MMessage, GDeclaration.Error_Class.EGDBErrors, ELabel.EInit, GDeclaration.EErrorLevel.EELFATAL, "GMDBDAO", "Init", DataBaseName, Err().Description, Err().Number, "")
        Base = Nothing
        Init = False
    End Function

    ''' <summary>
    ''' Rolls back on workspace 0, undoing whatever BeginTransaction started there, not just work on
    ''' Base; failure is reported as fatal and returns False.
    ''' </summary>
    Public Function RollBackTransaction() As Boolean
        Dim Started As Date = Now
        Try
            DAODBEngine.Workspaces(0).Rollback()
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, "", Started)
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.ERollBackFailed, EErrorLevel.EELFATAL, "GMDBDAO", System.Reflection.MethodBase.GetCurrentMethod.Name, Base.Name, ex.Message, 0, "")
            RollBackTransaction = False
            Exit Function
        End Try
        RollBackTransaction = True
    End Function

    Public Function CommitTransaction() As Boolean
        Dim Started As Date = Now
        Try
            DAODBEngine.Workspaces(0).CommitTrans()
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, "", Started)
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.ECommitFailed, EErrorLevel.EELFATAL, "GMDBDAO", System.Reflection.MethodBase.GetCurrentMethod.Name, Base.Name, ex.Message, 0, "")
            CommitTransaction = False
            Exit Function
        End Try
        CommitTransaction = True
    End Function

    ''' <summary>
    ''' A failure to begin is reported only as a warning, while commit and rollback failures are
    ''' fatal.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        Dim Started As Date = Now
        Try
            DAODBEngine.Workspaces(0).BeginTrans()
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, "", Started)
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.EBeginTransaction, EErrorLevel.EELWarning, "GMDBDAO", System.Reflection.MethodBase.GetCurrentMethod.Name, Base.Name, ex.Message, 0, "")
            BeginTransaction = False
            Exit Function
        End Try
        BeginTransaction = True
    End Function

    ''' <summary>
    ''' Result is only read: True commits, False rolls back, and the return value is that of the
    ''' chosen call.
    ''' </summary>
    Public Function EndTransaction(ByRef Result As Boolean) As Boolean
        Dim Started As Date = Now
        If Result Then
            EndTransaction = CommitTransaction()
        Else
            EndTransaction = RollBackTransaction()
        End If
    End Function


    ''' <summary>
    ''' dbFailOnError makes a failing statement raise, which lands in the Catch; there the error is
    ''' traced and reported as fatal with the query text appended, and False is returned.
    ''' </summary>
    Public Function ExecuteQuery(ByRef query As String) As Boolean
        Dim Started As Date = Now
        Try
            CheckCompteurGC()

            Base.Execute(query, DAO.RecordsetOptionEnum.dbFailOnError)

            OnTraceInfo("ExecuteQuery", query, Started)

            Return True
        Catch ex As Exception
            OnTraceError("ExecuteQuery", ex, query, Started)

            GBI.Error.Init(MMessage, Error_Class.EGDBErrors, ELabel.EExecuteQuery, EErrorLevel.EELFATAL, "GMDBDAO", "ExecuteQuery", "", Err().Description & vbCrLf & vbCrLf & query, Err().Number, "")
            ExecuteQuery = False
        End Try
    End Function

    ''' <summary>
    ''' Any recordset already in Result is closed first, so passing the previous result back in
    ''' releases it. On success Result sits on the first row and Nbr holds the row count, found by
    ''' walking to EOF and back; an empty result gives Nbr = 0 with Result at EOF.
    ''' </summary>
    Public Function ExecuteQueryWithResult(ByRef Query As String, ByRef Result As DAO.Recordset, ByRef Nbr As Integer) As Boolean
        Dim Started As Date = Now

        SafeCloseResult(Result)
        CheckCompteurGC()

        Nbr = 0
        Try
            Result = Base.OpenRecordset(Query)
        Catch ex As Exception
            OnTraceError("ExecuteQueryWithResult", ex, Query, Started)
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.EExecuteQueryWithResult, EErrorLevel.EELFATAL, "GMDBDAO", "ExecuteQueryWithResult", "", ex.Message & vbCrLf & vbCrLf & Query, 0, "")
            ExecuteQueryWithResult = False
            Exit Function
        End Try

        If Not Result Is Nothing Then
            If Result.EOF = False Then
                While Result.EOF = False
                    Nbr = Nbr + 1
                    Result.MoveNext()
                End While
                Result.MoveFirst()
            End If
        Else
            ' A Nothing recordset returns False with no trace line or error report.
            ExecuteQueryWithResult = False
            Exit Function
        End If

        OnTraceInfo("ExecuteQueryWithResult", Query, Started)

        ExecuteQueryWithResult = True
    End Function

    ''' <summary>
    ''' Takes the database-wide lock by inserting a row with PKey 'Lock' and this process's lock
    ''' name, and returns whether that INSERT succeeded. FirstLevelError = True skips only the
    ''' lock-specific report; ExecuteQuery has already reported its own failure.
    ''' </summary>
    Public Function LockDatabase(Optional ByRef FirstLevelError As Boolean = False) As Boolean
        Dim LockName As String
        Dim Query As String
        Dim AppName As New GBString
        Dim Result As Boolean

        GGlobal.GBI.LockKey(AppName)

        ' Example: a lock key "App" and a GetHInstance value of 4194304 give "App-4194304", the
        ' value the unlock methods must match to delete the row.
        LockName = AppName.Value & "-" & GGBasic.GetHInstance().ToString

        ' Single quotes are doubled so the name stays inside the SQL string literal.
        Query = "INSERT INTO LockTable(PKey,Name) VALUES ('Lock','" & Replace(LockName, "'", "''") & "')"

        Result = ExecuteQuery(Query)
        If Result = False And FirstLevelError = False Then
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.ELockdatabase, EErrorLevel.EELFATAL, "GMDBDAO", "LockDatabase", "", "", 0, "")
        End If
        LockDatabase = Result
    End Function

    Public Function UnLockDatabase(Optional ByRef FirstLevelError As Boolean = False) As Boolean
        Dim LockName, Query As String
        Dim AppName As New GBString
        Dim Result As Boolean

        GGlobal.GBI.LockKey(AppName)
        LockName = AppName.Value & "-" & GGBasic.GetHInstance().ToString

        ' Deletes only the row this process inserted, matched on both PKey and Name.
        Query = "DELETE FROM LockTable WHERE PKey='Lock' AND Name='" & Replace(LockName, "'", "''") & "'"

        Result = ExecuteQuery(Query)
        If Result = False And FirstLevelError = False Then
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.EunLockdatabase, EErrorLevel.EELFATAL, "GMDBDAO", "UNLockDatabase", "", "", 0, "")
        End If
        UnLockDatabase = Result
    End Function

    ''' <summary>
    ''' Same scheme as LockDatabase with the table name as PKey, so each table's lock is a separate
    ''' row.
    ''' </summary>
    Public Function LockTable(ByRef Table As String, Optional ByRef FirstLevelError As Boolean = False) As Boolean
        Dim LockName, Query As String
        Dim AppName As New GBString
        Dim Result As Boolean

        GGlobal.GBI.LockKey(AppName)
        LockName = AppName.Value & "-" & GGBasic.GetHInstance().ToString

        Query = "INSERT INTO LockTable(PKey,Name) VALUES ( '" & Replace(Table, "'", "''") & "','" & Replace(LockName, "'", "''") & "')"

        Result = ExecuteQuery(Query)
        If Result = False And FirstLevelError = False Then
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.ELockdatabase, EErrorLevel.EELFATAL, "GMDBDAO", "LockTable", "", "", 0, "")
        End If

        LockTable = Result
    End Function

    Public Function UnLockTable(ByRef Table As String, Optional ByRef FirstLevelError As Boolean = False) As Boolean
        Dim LockName, Query As String
        Dim AppName As New GBString
        Dim Result As Boolean
        GGlobal.GBI.LockKey(AppName)
        LockName = AppName.Value & "-" & GGBasic.GetHInstance().ToString

        Query = "DELETE FROM LockTable WHERE PKey='" & Replace(Table, "'", "''") & "' AND Name='" & Replace(LockName, "'", "''") & "'"

        Result = ExecuteQuery(Query)

        If Result = False And FirstLevelError = False Then
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.EunLockdatabase, EErrorLevel.EELFATAL, "GMDBDAO", "UNLockTable", "", "", 0, "")
        End If
        UnLockTable = Result
    End Function

    ''' <summary>
    ''' Removes every lock row, including those inserted by other processes.
    ''' </summary>
    Public Function UnLockAll() As Boolean
        Dim Query As String = "DELETE FROM LockTable"
        UnLockAll = ExecuteQuery(Query)
    End Function

    ''' <summary>
    ''' Links through an Access file path, with no user or password in the connection string.
    ''' </summary>
    Public Function LinkedTableCreateAccess(ByRef LinkTableName As String, ByRef DSN As GDsn, ByRef SourceTableName As String) As Boolean
        Dim ConnectionString As String = ";DATABASE=" & DSN.AccessDBQ
        LinkedTableCreateAccess = LinkedTableCreate(LinkTableName, SourceTableName, ConnectionString)
    End Function

    ''' <summary>
    ''' An empty UserName or Password falls back to GBI's stored values, which are written in clear
    ''' into the connection string set on the TableDef.
    ''' </summary>
    Public Function LinkedTableCreateSQL(ByRef LinkTableName As String, ByRef DSN As GDsn, ByRef SourceTableName As String, Optional ByRef UserName As String = "", Optional ByRef Password As String = "") As Boolean
        Dim ConnectionString As String
        Dim MyUserName As String = IIf(UserName = "", GBI.UserName, UserName)
        Dim MyPassword As String = IIf(Password = "", GBI.Password, Password)
        ConnectionString = "ODBC" _
            & ";DSN=" & DSN.Name _
            & ";UID=" & MyUserName _
            & ";PWD=" & MyPassword _
            & ";DATABASE=" & DSN.SQLDatabase
        LinkedTableCreateSQL = LinkedTableCreate(LinkTableName, SourceTableName, ConnectionString)
    End Function

    ''' <summary>
    ''' Proceeds only when a local TableDef named SourceTableName exists; if that one has a
    ''' non-empty Connect, LinkTableName is deleted first and a failed delete aborts. Returns True
    ''' only when a TableDef named LinkTableName is present afterwards.
    ''' </summary>
    Public Function LinkedTableCreate(ByRef LinkTableName As String, ByRef SourceTableName As String, ByRef ConnectionString As String) As Boolean
        Dim ret As Boolean = False
        Dim td As DAO.TableDef = Nothing
        Dim mstring As New GBString
        Dim lpwd, lpwd2 As Integer

        On Error Resume Next
        ' When no name matches, the loop ends with td holding the last TableDef visited, which is
        ' why the name is checked again below.
        For Each td In Base.TableDefs
            If td.Name = SourceTableName Then Exit For
        Next
        On Error GoTo 0

        If td IsNot Nothing AndAlso td.Name = SourceTableName Then
            If td.Connect <> "" Then
                ret = LinkedTableDelete(LinkTableName)
            Else
                ret = True
            End If
        End If

        If ret Then
            td = Base.CreateTableDef(LinkTableName)
            td.Connect = ConnectionString
            td.SourceTableName = SourceTableName

            ' Append errors are ignored here; success is decided by searching TableDefs for the
            ' new name afterwards.
            On Error Resume Next
            Base.TableDefs.Append(td)
            On Error GoTo 0

            Dim foundTD As DAO.TableDef = Nothing
            On Error Resume Next
            For Each loopTD As DAO.TableDef In Base.TableDefs
                If loopTD.Name = LinkTableName Then
                    foundTD = loopTD
                    Exit For
                End If
            Next
            On Error GoTo 0

            ret = (foundTD IsNot Nothing)
        End If

        If ret = False Then
            mstring.Value = ConnectionString
            ' Example: "ODBC;DSN=d;UID=u;PWD=abc;DATABASE=x" is reported as
            ' "ODBC;DSN=d;UID=u;PWD=XXXXXXXXX;DATABASE=x"; with no following ';' everything after
            ' PWD is replaced. The search ignores case.
            lpwd = mstring.Position("PWD", 1, CompareMethod.Text)
            If lpwd > 0 Then
                lpwd2 = InStr(lpwd, mstring.Value, ";", CompareMethod.Text)
                If lpwd2 = 0 Then lpwd2 = Len(mstring.Value) + 1
                mstring.Value = Left(mstring.Value, lpwd - 1) & "PWD=XXXXXXXXX" & Mid(mstring.Value, lpwd2)
            End If
            ' on efface le mot de passe
            GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.ELinkTableCreateFailed, EErrorLevel.EELFATAL, "GMDBDAO", "LinkedTableCreate", LinkTableName & " " & SourceTableName & " " & mstring.Value, "", 0, "")
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Returns True when the link is absent or TableDefs cannot be enumerated; only a failing
    ''' Delete is reported, as fatal, and returns False.
    ''' </summary>
    Public Function LinkedTableDelete(ByRef LinkTableName As String) As Boolean
        Dim td As DAO.TableDef = Nothing

        Try
            For Each loopTD As DAO.TableDef In Base.TableDefs
                If loopTD.Name = LinkTableName Then
                    td = loopTD
                    Exit For
                End If
            Next

            If td Is Nothing Then
                Return True
            End If
        Catch
            Return True
        End Try

        Try
            Base.TableDefs.Delete(LinkTableName)
        Catch ex As Exception
            GBI.Error.Init(MMessage, Error_Class.EGDBErrors, ELabel.ELinkTableDeleteFailed, EErrorLevel.EELFATAL, "GMDBDAO", "LinkedTableDelete", LinkTableName, ex.Message, 0, "")
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Appends the whole file to field f through AppendChunk and returns True; an empty file
    ''' returns False and leaves f unchanged. File number 1 is used directly.
    ''' </summary>
    Public Function CopyPictureIntoField(ByRef f As DAO.Field, ByRef FileName As String) As Boolean
        Dim Size As Integer, SizeRem As Short, SizeChunk As Short, i As Short
        Dim FichID As Short, Bytes() As Byte

        On Error GoTo L0
        CopyPictureIntoField = False
        'appels directs aux fonctions vb
        On Error GoTo L0
        FichID = 1
        FileOpen(FichID, FileName, OpenMode.Binary, OpenAccess.Read)
        Size = LOF(FichID)
        If Size = 0 Then
            FileClose(FichID)
            Exit Function
        End If
        ' The remainder goes first, then whole 16384-byte chunks: a 40000-byte file gives a
        ' 7232-byte piece then two 16384-byte pieces, 40000 bytes in file order since FileGet
        ' reads sequentially.
        SizeChunk = Size \ 16384
        SizeRem = Size Mod 16384
        If SizeRem > 0 Then
            ReDim Bytes(SizeRem - 1)
            FileGet(FichID, Bytes)
            f.AppendChunk(Bytes)
        End If
        ReDim Bytes(16384 - 1)
        For i = 1 To SizeChunk
            FileGet(FichID, Bytes)
            f.AppendChunk(Bytes)
        Next
        FileClose(FichID)
        Return True
L0:
        ' The file is closed on errors too, so later calls can open file number 1 again.
        FileClose(FichID)
        Exit Function
    End Function

    ''' <summary>
    ''' Delegates to GBI.CompactDatabase with WithSave fixed to True.
    ''' </summary>
    Public Function Repair(ByRef DBPath As String) As Boolean
        Repair = GGlobal.GBI.CompactDatabase(DBPath, True)
    End Function

    Public Function CompactDatabase(ByRef DBPath As String, ByRef WithSave As Boolean) As Boolean
        Dim Result As Boolean

        Result = GGlobal.GBI.CompactDatabase(DBPath, WithSave)
        CompactDatabase = Result

    End Function

    ''' <summary>
    ''' Any failure is reported as a fatal EChangePasswordFailed error and returns False.
    ''' </summary>
    Public Function ChangePassword(ByVal DBPath As String, ByVal OldPassword As String, ByVal NewPassword As String) As Boolean
        On Error GoTo L0
        ' Opens exclusively and read-write with the old password, after closing the connection Base
        ' held; Base now refers to this connection.
        If Base IsNot Nothing Then Base.Close()
        Base = DAODBEngine.Workspaces(0).OpenDatabase(DBPath, True, False, "MS Access;PWD=" & OldPassword)
        Base.NewPassword(OldPassword, NewPassword)
        Return True
L0:
        GGlobal.GBI.Error.Init(GGlobal.MMessage, Error_Class.EGDBErrors, ELabel.EChangePasswordFailed, EErrorLevel.EELFATAL, "GMDBDAO", "ChangePassword", DBPath, Err().Description, 0, "")
        Return False
    End Function

#Region "Dispose"

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' disposing is not consulted; Close errors are ignored and Base is cleared, so a second
    ''' Dispose does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Base IsNot Nothing Then
            Try
                Base.Close()
            Catch ex As Exception
            End Try

            Base = Nothing
        End If
    End Sub


#End Region

#Region "close recordset"
    ' Cette méthode est appelée dès que l'on ouvre une requete de selection dans la Bdd
    Private Shared Sub CheckCompteurGC()
        ' A Static local in a Shared method, so one counter serves every instance of the class.
        Static count As Integer
        count += 1

        ' Every 200th call forces a collection and waits for finalizers, so recordsets and other
        ' wrappers no longer referenced are finalized in batches.
        If count >= 200 Then
            count = 0
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
    End Sub

    ''' <summary>
    ''' r is ByRef so the caller's variable becomes Nothing; Close errors are swallowed, so an
    ''' already closed recordset is tolerated.
    ''' </summary>
    Public Shared Sub SafeCloseResult(ByRef r As DAO.Recordset) 'shared cause no database object needed
        If r IsNot Nothing Then
            Try
                r.Close()
            Catch ex As Exception
                'Rien à décrire
            End Try

            r = Nothing
        End If
    End Sub
#End Region

    #Region "CheckDAtabase"

    ''' <summary>
    ''' strValue and MainField choose the follow-up UPDATE: none when strValue is empty or omitted
    ''' (Nothing compares equal to String.Empty), all rows when only strValue is given, and rows
    ''' where MainField is not null when both are. strValue enters the SQL as written, so text
    ''' values need their own quotes.
    ''' </summary>
    Public Shadows Function AddColumn(ByVal strTable As String, ByVal strColumn As String, ByVal strType As String, Optional ByVal strValue As String = Nothing, Optional ByVal MainField As String = Nothing) As Boolean
        Dim strQuery As String
        Dim EDefaultValueToAdd As EDefaultValue

        If strValue = String.Empty Then
            EDefaultValueToAdd = EDefaultValue.No
        Else
            If MainField = String.Empty Then
                EDefaultValueToAdd = EDefaultValue.Yes
            Else
                EDefaultValueToAdd = EDefaultValue.OnlyWhenMainFieldIsNotNull
            End If
        End If

        ' Example: AddColumn("T", "C", "INTEGER", "0", "Id") runs ALTER TABLE T ADD C INTEGER,
        ' then UPDATE T SET C=0 WHERE Id IS NOT NULL.
        strQuery = "ALTER TABLE " & strTable & " ADD " & strColumn & " " & strType
        If Not ExecuteQuery(strQuery) Then
            Return False
        End If
        If EDefaultValueToAdd = EDefaultValue.OnlyWhenMainFieldIsNotNull Then
            strQuery = "UPDATE " & strTable & " SET " & strColumn & "=" & strValue
            strQuery = strQuery & " WHERE " & MainField & " IS NOT NULL"
            If Not ExecuteQuery(strQuery) Then
                Return False
            End If
        Else
            If EDefaultValueToAdd = EDefaultValue.Yes Then
                strQuery = "UPDATE " & strTable & " SET " & strColumn & "=" & strValue
                If Not ExecuteQuery(strQuery) Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    Public Function DropColumn(ByVal strTable As String, ByVal strColumn As String) As Boolean
        Dim strQuery As String
        strQuery = "ALTER TABLE " & strTable & " DROP COLUMN " & strColumn
        Return ExecuteQuery(strQuery)
    End Function

    ' cette fonction sert a passer une colonne de millesim_ en int , en date par exemple
    Function ExtendColumn(ByVal strTable As String, ByVal strCol As String, ByVal strType As String) As Boolean
        Dim strQuery As String
        ' Changes strCol to strType through a temporary column colTmpBidon: add it, copy, drop the
        ' original, re-add the original with the new type, copy back, drop the temporary. Each
        ' step stops at the first failure without undoing earlier ones, so a failure can leave
        ' colTmpBidon behind or strCol dropped; the re-added column ends up last in the table.
        If Not AddColumn(strTable, "colTmpBidon", strType) Then
            Return False
        End If
        strQuery = $"UPDATE {strTable} set ColTmpBidon = {strCol}"
        If Not ExecuteQuery(strQuery) Then
            Return False
        End If

        If Not DropColumn(strTable, strCol) Then
            Return False
        End If

        If Not AddColumn(strTable, strCol, strType) Then
            Return False
        End If

        strQuery = $"UPDATE {strTable} set  {strCol} = ColTmpBidon"
        If Not ExecuteQuery(strQuery) Then
            Return False
        End If

        Return DropColumn(strTable, "colTmpBidon")
    End Function

#End Region

End Class
