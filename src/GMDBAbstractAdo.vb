' Provides the shared ADO.NET plumbing for database access classes: a subclass supplies a
' provider-specific connection, commands, adapters and builders, and this base binds each one to
' the single open connection and any current transaction before running it. Init must succeed
' first, because it stores and opens the connection that every later call uses. BeginTransaction
' and EndTransaction bracket work that then runs inside myTransaction. Most operations time
' themselves and report through TraceEvent, and most failures are also passed to GBI.Error.
' Results come back as a DataTable, an IDataReader, or the GMDBResultSet and GMDBDataReader
' wrappers, and Dispose releases the transaction and then the connection.
Imports System.Data.Odbc
Imports System.Data.Common
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.IO
Imports GBasicCS

Public MustInherit Class GMDBAbstractAdo
    Implements IDisposable

#Region "Members"
    ''' <summary>
    ''' Raised by OnTrace once per traced operation. It carries the level, a database label, the
    ''' method name (sometimes suffixed with /retry or the commit kind), elapsed seconds, "OK" or
    ''' the exception message, and the query text, which is empty for connection and transaction
    ''' steps.
    ''' </summary>
    Public Event TraceEvent(ByVal level As TraceLevel, ByVal BaseName As String, ByVal Method As String, ByVal executionTime As Double, ByVal status As String, ByVal query As String)

    ''' <summary>
    ''' The one connection that every command, reader and adapter is bound to; it is set and opened
    ''' by the protected Init and released only by Dispose.
    ''' </summary>
    Private myConnection As DbConnection
    ''' <summary>
    ''' The current transaction, or Nothing when none is open; it is assigned to every command, so
    ''' statements join it automatically.
    ''' </summary>
    Private myTransaction As DbTransaction
    ''' <summary>
    ''' Chosen in Init and used by each BeginTransaction: ReadUncommitted when dirty reads are
    ''' allowed, ReadCommitted otherwise.
    ''' </summary>
    Private myIsolationLevel As IsolationLevel
#End Region

#Region "Abstract"
    ''' <summary>
    ''' Provider-specific members each subclass implements. The public string-based overloads below
    ''' route through the DataTable and IDataReader forms, and the file-based UpdateBlob routes
    ''' through the byte array form.
    ''' </summary>
    Public MustOverride Function Init(ByVal dsn As String, ByVal userName As String, ByVal password As String, ByVal AllowDirtyRead As Boolean) As Boolean
    Public MustOverride Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dr As IDataReader) As Boolean
    Public MustOverride Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dt As DataTable) As Boolean

    Public MustOverride Function ExecuteQuery(ByVal query As String) As Boolean
    Public MustOverride Function UpdateBlob(ByVal tableName As String, ByVal fieldName As String, ByVal whereClause As String, ByVal blob As Byte()) As Boolean

    Public MustOverride Function InsertDataTable(ByVal dt As DataTable, ByVal tableName As String) As Boolean
#End Region

#Region "Trace"
    ''' <summary>
    ''' Labels the database for the trace: the connection's Database name if set, else the first
    ''' segment of the connection string before a semicolon, else the literal Null. For example, a
    ''' string "DSN=Sales;UID=u" with no database name gives "DSN=Sales". Elapsed time runs from
    ''' startDate to now, so callers that pass DateTime.Now report about zero seconds.
    ''' </summary>
    Private Sub OnTrace(ByVal level As TraceLevel, ByVal Method As String, ByVal query As String, ByVal status As String, ByVal startDate As Date)
        Dim BaseName As String = "Null"
        If myConnection IsNot Nothing Then
            If Not String.IsNullOrEmpty(myConnection.Database) Then
                BaseName = myConnection.Database
            ElseIf Not String.IsNullOrEmpty(myConnection.ConnectionString) Then
                BaseName = myConnection.ConnectionString.Split(";"c)(0)
            End If
        End If

        RaiseEvent TraceEvent(level, BaseName, Method, Now.Subtract(startDate).TotalSeconds, status, query)
    End Sub
    ''' <summary>
    ''' Success trace at Info level with status OK.
    ''' </summary>
    Private Sub OnTraceInfo(ByVal Method As String, ByVal query As String, ByVal startDate As Date)
        OnTrace(TraceLevel.Info, Method, query, "OK", startDate)
    End Sub
    ''' <summary>
    ''' The error and warning traces both carry the exception message as the status and differ only
    ''' in level.
    ''' </summary>
    Private Sub OnTraceError(ByVal Method As String, ByVal ex As Exception, ByVal query As String, ByVal startDate As Date)
        OnTrace(TraceLevel.Error, Method, query, ex.Message, startDate)
    End Sub
    Private Sub OnTraceWarning(ByVal Method As String, ByVal ex As Exception, ByVal query As String, ByVal startDate As Date)
        OnTrace(TraceLevel.Warning, Method, query, ex.Message, startDate)
    End Sub
#End Region

#Region "Dsn"
    ''' <summary>
    ''' Reads the ODBC DSN's Server and Database values from the machine-wide registry.
    ''' Registry.GetValue returns Nothing when the key is absent and the empty default when a value
    ''' is absent. Database is read only after a non-empty Server; otherwise value still holds the
    ''' empty Server and the second test fails. Returns True only when both are non-empty, and
    ''' server may already be set when False is returned.
    ''' </summary>
    Friend Shared Function GetSqlServerDsn(ByVal dsn As String, ByRef server As String, ByRef database As String) As Boolean
        Dim value As Object
        value = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsn, "Server", "")
        If (Not value Is Nothing) AndAlso (value.ToString() <> "") Then
            server = value.ToString
            value = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsn, "Database", "")
        End If
        If (Not value Is Nothing) AndAlso (value.ToString() <> "") Then
            database = value.ToString
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same pattern as GetSqlServerDsn, applied to the DBQ and SystemDB values, so True needs both
    ''' to be present and non-empty.
    ''' </summary>
    Friend Shared Function GetMSAccessDsn(ByVal dsn As String, ByRef source As String, ByRef systemDB As String) As Boolean
        Dim value As Object
        value = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsn, "DBQ", "")
        If (Not value Is Nothing) AndAlso (value.ToString() <> "") Then
            source = value.ToString
            value = Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\ODBC\ODBC.INI\" & dsn, "SystemDB", "")
        End If
        If (Not value Is Nothing) AndAlso (value.ToString() <> "") Then
            systemDB = value.ToString
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Classifies a DSN by which registry values it has; only the Boolean results matter, and the
    ''' out values are discarded. Access is tested first, so a DSN with both pairs of entries counts
    ''' as Access, and one with neither pair yields EDBDTNoType.
    ''' </summary>
    Friend Shared Function GetBaseType(ByVal dsn As String) As GDeclaration.EDBDriverType
        Dim ServerOrSource As String
        Dim databaseOrSystemDb As String

        ServerOrSource = Nothing
        databaseOrSystemDb = Nothing

        If GMDBAbstractAdo.GetMSAccessDsn(dsn, ServerOrSource, databaseOrSystemDb) Then
            Return GDeclaration.EDBDriverType.EDBDTAccess
        ElseIf GMDBAbstractAdo.GetSqlServerDsn(dsn, databaseOrSystemDb, ServerOrSource) Then
            Return GDeclaration.EDBDriverType.EDBDTSQLServer
        Else
            Return GDeclaration.EDBDriverType.EDBDTNoType
        End If
    End Function
#End Region

#Region "Init"
    ''' <summary>
    ''' Opens the connection a subclass built and returns False rather than throwing. The field is
    ''' assigned before Open, so after a failure the unopened connection is still held and Dispose
    ''' closes it. The two filtered catches report error number 14 for their SQLState values; the
    ''' general catch reports 0. Each reports at fatal level with the caller's id.
    ''' </summary>
    Protected Function Init(ByVal myConnection As DbConnection, ByVal AllowDirtyRead As Boolean, id As String) As Boolean
        Dim tmpDate As Date

        tmpDate = Now

        If AllowDirtyRead Then
            myIsolationLevel = IsolationLevel.ReadUncommitted
        Else
            myIsolationLevel = IsolationLevel.ReadCommitted
        End If

        Try
            ' Me is required because the parameter has the same name as the field.
            Me.myConnection = myConnection
            myConnection.Open()
            Init = True

        Catch ex As OdbcException When ex.Errors(0).SQLState = "42000"   'driver's SQL syntax
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, "", tmpDate)
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 14, GDeclaration.EErrorLevel.EELFatal, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, id, ex.Message, 14, "")
            Init = False
            Exit Function
        Catch ex As OleDbException When ex.Errors(0).SQLState = "3031"   'driver's SQL syntax
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, "", tmpDate)
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 14, GDeclaration.EErrorLevel.EELFatal, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, id, ex.Message, 14, "")
            Init = False
            Exit Function
        Catch exp As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, "", tmpDate)
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 0, GDeclaration.EErrorLevel.EELFatal, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, id, exp.Message, 0, "")
            Init = False
            Exit Function
        End Try
    End Function
#End Region


#Region "Transaction"
    ''' <summary>
    ''' Starts a transaction at myIsolationLevel and returns True, or returns False after reporting.
    ''' The Static flag is kept per instance and allows one retry: the first general failure forces
    ''' a garbage collection, clears the flag and calls the method again, while a second failure
    ''' sets the flag back and reports. A success also resets the flag, so the next failure gets its
    ''' own retry.
    ''' </summary>
    Public Function BeginTransaction() As Boolean
        Static BeginTransactionFail As Boolean = True

        ' Transactions do not nest. A transaction still open is committed before a new one starts;
        ' if that commit fails, it is reported, the transaction is dropped and no new one starts.
        If myTransaction IsNot Nothing Then
            Try
                myTransaction.Commit()
                myTransaction.Dispose()
                myTransaction = Nothing
            Catch ex2 As Exception
                OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex2, "", DateTime.Now)
                GBI.Error.InitWithString(ex2.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, "", "", 0, "")
                Me.DisposeTransaction()
                Return False
            End Try
        End If

        'try begin transaction
        Try
            myTransaction = myConnection.BeginTransaction(myIsolationLevel)
            BeginTransactionFail = True

            ' finally work

            BeginTransaction = True
        Catch iOper As InvalidOperationException When TypeOf iOper.InnerException Is OdbcException AndAlso DirectCast(iOper.InnerException, OdbcException).ErrorCode = -2146232009
            'Multi operation???
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, iOper, "", DateTime.Now)
            ' This filtered case is reported as error 10 and never retried, unlike the general
            ' catch below.
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 10, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, "BeginTransaction", "", iOper.Message, 10, "")
            Return False
        Catch exp As Exception
            If BeginTransactionFail Then
                System.GC.Collect()
                System.GC.WaitForPendingFinalizers()

                BeginTransactionFail = False

                ' myTransaction is Nothing at this point, because it was either absent or
                ' committed and cleared, so the retry goes straight to starting the transaction.
                Return Me.BeginTransaction
            Else
                BeginTransactionFail = True
            End If
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, exp, "", DateTime.Now)
            GBI.Error.InitWithString(exp.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, "", "", 0, "")
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Commits or rolls back the open transaction and disposes it; with no open transaction it does
    ''' nothing and returns True. On any failure the transaction is still disposed and the field
    ''' cleared, so the next BeginTransaction starts fresh, and False is returned.
    ''' </summary>
    Public Function EndTransaction(ByVal commit As Boolean) As Boolean
        Try
            If myTransaction IsNot Nothing Then
                If commit Then
                    myTransaction.Commit()
                Else
                    myTransaction.Rollback()
                End If
                Me.DisposeTransaction()
            End If
            EndTransaction = True
            Exit Function
        Catch iOper As InvalidOperationException When TypeOf iOper.InnerException Is OdbcException AndAlso DirectCast(iOper.InnerException, OdbcException).ErrorCode = -2146232009
            'Multi operation???
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 10, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, "", iOper.Message, 10, "")
            Me.DisposeTransaction()
            Return False
        Catch ex As Exception
            ' The traced method name records which ending failed, e.g.
            ' EndTransaction/RollbackTransaction when commit is False.
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name & "/" & CStr(IIf(commit, "CommitTransaction", "RollbackTransaction")), ex, "", DateTime.Now)
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, "", "", 0, "")
            Me.DisposeTransaction()
            EndTransaction = False
            Exit Function
        End Try
    End Function
#End Region

#Region "Blob"
    ''' <summary>
    ''' Loads a file and hands its bytes to the provider's byte-array UpdateBlob. An inaccessible
    ''' file returns False with no trace or error report; a read failure is traced and reported with
    ''' the file path.
    ''' </summary>
    Public Function UpdateBlob(ByVal tableName As String, ByVal fieldName As String, ByVal whereClause As String, ByVal filePath As String) As Boolean
        Dim tmpDate As Date
        Dim blob() As Byte

        If Not GBI.FileIsAccessible(filePath, False) Then
            Return False
        End If

        tmpDate = Now

        Try
            blob = File.ReadAllBytes(filePath)
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, "", tmpDate)
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, filePath, "", 0, "")
            Return False
        End Try

        Return UpdateBlob(tableName, fieldName, whereClause, blob)
    End Function
    ''' <summary>
    ''' Shared tail for provider UpdateBlob implementations. The caller builds the command text and
    ''' an unfilled parameter; this method sets the parameter to the bytes, attaches it, and runs
    ''' the statement on the current connection and transaction. Failures are reported with the full
    ''' exception text and yield False.
    ''' </summary>
    Protected Function UpdateBlobWorker(ByVal cmd As DbCommand, ByVal param As DbParameter, ByVal blob() As Byte) As Boolean
        Dim tmpDate As Date

        tmpDate = Now

        Try
            param.Value = blob
            cmd.Parameters.Add(param)

            cmd.Connection = myConnection
            cmd.Transaction = myTransaction

            cmd.ExecuteNonQuery()

            OnTraceInfo(System.Reflection.MethodBase.GetCurrentMethod.Name, cmd.CommandText, tmpDate)
            UpdateBlobWorker = True
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, cmd.CommandText, tmpDate)
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, ex.ToString, "", 0, "")
            Return False
        End Try
    End Function
#End Region


#Region "InsertDataTable"
    ''' <summary>
    ''' Inserts every row of dt into tableName through the subclass's builder and adapter. The
    ''' SELECT * text only gives the builder the table's columns, from which GetInsertCommand
    ''' derives the INSERT, and square brackets quote the generated names. Errors are traced and
    ''' reported, and the method returns False.
    ''' </summary>
    Protected Function InsertDataTable(ByVal dt As DataTable, ByVal tableName As String, ByVal builder As DbCommandBuilder, ByVal adapter As DbDataAdapter) As Boolean
        Dim tmpDate As Date = Now
        Try
            Dim row As DataRow
            For Each row In dt.Rows
                ' SetAdded works only on rows in the Unchanged state, so a modified row first keeps
                ' its values and a row already Added stays so. Every row then being Added makes
                ' Update issue one INSERT per row, whatever the row's earlier state.
                If row.RowState = DataRowState.Modified Then row.AcceptChanges()
                If row.RowState = DataRowState.Unchanged Then row.SetAdded()
            Next

            adapter.SelectCommand.CommandText = "SELECT * FROM " & tableName
            adapter.SelectCommand.Connection = myConnection
            adapter.SelectCommand.Transaction = myTransaction
            adapter.SelectCommand.CommandTimeout = 0    'Pas de Time out
            builder.DataAdapter = adapter
            builder.QuotePrefix = "["
            builder.QuoteSuffix = "]"

            adapter.InsertCommand = builder.GetInsertCommand
            adapter.InsertCommand.Connection = myConnection

            ' Update sends one INSERT per Added row; the adapter is disposed only on this success
            ' path.
            adapter.Update(dt)
            adapter.Dispose()

            Return True
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, adapter.SelectCommand.CommandText, tmpDate)
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, tableName, "", 0, "")
            Return False
        End Try
    End Function
#End Region

#Region "ExecuteQuery"
    ''' <summary>
    ''' Call counter shared by all instances and used by CheckCompteurGC.
    ''' </summary>
    Private Shared myCompteurGC As Integer

    ''' <summary>
    ''' Forces a full collection and finalizer pass on every 200th query call. The counter goes from
    ''' 199 to 200, is reset to 0 and the collection runs, so calls 200, 400 and so on pay for it.
    ''' </summary>
    Private Shared Sub CheckCompteurGC()
        myCompteurGC += 1

        If myCompteurGC >= 200 Then
            myCompteurGC = 0
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
    End Sub

    ''' <summary>
    ''' Runs a non-query command on the current connection and transaction with no timeout. It
    ''' disposes the command once it succeeds, so callers must not reuse it. Failures are traced and
    ''' rethrown rather than returned, and they are not passed to GBI.Error here.
    ''' </summary>
    Protected Sub ExecuteQuery(ByVal cmd As DbCommand)
        Dim flag As Boolean = False
        Dim tmpDate As Date

        tmpDate = Now

        CheckCompteurGC()

Retry:

        Try
            cmd.Connection = myConnection
            cmd.Transaction = myTransaction
            cmd.CommandTimeout = 0        'Pas de Time out?

            cmd.ExecuteNonQuery()

            OnTraceInfo(System.Reflection.MethodBase.GetCurrentMethod.Name, cmd.CommandText, tmpDate)
            cmd.Dispose()
        Catch ex As Exception
            If TypeOf ex Is OdbcException AndAlso DirectCast(ex, OdbcException).Errors(0).NativeError = -1311 AndAlso flag = False Then 'le blob ne pouvait pas être bindé ...(qq erreur de saturation de bigInt locaux ou remote probablement) force GC Pb résolu avec une variable static qui compte ???
                GC.Collect()
                GC.WaitForPendingFinalizers()

                OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name & "/retry", ex, cmd.CommandText, DateTime.Now)
                ' flag limits the retry to one, so a second -1311 on the same command falls
                ' through to the traced rethrow.
                flag = True
                GoTo Retry
            Else
                ' The listed native codes are traced at Warning level instead of Error. Both cases
                ' still rethrow, so the caller decides how to handle a warning.
                Dim isWarning As Boolean = False
                If (TypeOf ex Is OdbcException) AndAlso (DirectCast(ex, OdbcException).Errors(0).NativeError = -1605) Then
                    isWarning = True
                ElseIf (TypeOf ex Is OdbcException) AndAlso (DirectCast(ex, OdbcException).Errors(0).NativeError = 2601) Then
                    isWarning = True
                ElseIf (TypeOf ex Is OdbcException) AndAlso (DirectCast(ex, OdbcException).Errors(0).NativeError = 2627) Then 'Unique Key Violation
                    isWarning = True
                End If
                If isWarning Then
                    OnTraceWarning(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, cmd.CommandText, tmpDate)
                Else
                    OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, cmd.CommandText, tmpDate)
                End If

                Throw ex
            End If
        End Try
    End Sub

#End Region

#Region "ExecuteQueryWithResultNoNbr"
    ''' <summary>
    ''' Binds the command and executes it as a reader, which is handed back open; the caller owns
    ''' the reader and must close it. Every failure is traced, reported as error 7 with the query
    ''' text and rethrown, so this overload never returns False.
    ''' </summary>
    Protected Function ExecuteQueryWithResultNoNbr(ByVal cmd As DbCommand, ByRef resultReader As IDataReader) As Boolean
        Dim tmpDate As Date

        tmpDate = Now

        resultReader = Nothing
        cmd.Connection = myConnection
        cmd.Transaction = myTransaction

        cmd.CommandTimeout = 0        'Pas de Time out
        Try
            resultReader = cmd.ExecuteReader
            OnTraceInfo(System.Reflection.MethodBase.GetCurrentMethod.Name, cmd.CommandText, tmpDate)
            ExecuteQueryWithResultNoNbr = True
        Catch ex As Exception
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, cmd.CommandText, tmpDate)

            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 7, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, "", ex.Message & vbCrLf & vbCrLf & cmd.CommandText, 0, "")

            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Fills dt from the adapter's select command and creates the table when none was passed; rows
    ''' are added to any already in dt. Like ExecuteQuery, it counts towards the periodic collection
    ''' and retries once after a forced collection on native error -1311. The adapter is disposed on
    ''' success, and other failures are reported as error 7 and rethrown.
    ''' </summary>
    Protected Function ExecuteQueryWithResultNoNbr(ByVal adapter As DbDataAdapter, ByRef dt As DataTable) As Boolean
        Dim retry As Boolean = False
        Dim tmpDate As Date

        tmpDate = Now

        CheckCompteurGC()

        If dt Is Nothing Then dt = New DataTable

Retry:

        Try
            adapter.SelectCommand.Connection = myConnection
            adapter.SelectCommand.Transaction = myTransaction
            adapter.SelectCommand.CommandTimeout = 0
            adapter.Fill(dt)

            OnTraceInfo(System.Reflection.MethodBase.GetCurrentMethod.Name, adapter.SelectCommand.CommandText, tmpDate)
            adapter.Dispose()
            ExecuteQueryWithResultNoNbr = True
        Catch ex As Exception
            If TypeOf ex Is OdbcException AndAlso DirectCast(ex, OdbcException).Errors(0).NativeError = -1311 AndAlso retry = False Then 'le blob ne pouvait pas être bindé ...(qq erreur de saturation de bigInt locaux ou remote probablement) force GC Pb résolu avec une variable static qui compte ???
                GC.Collect()
                GC.WaitForPendingFinalizers()

                OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name & "/retry", ex, adapter.SelectCommand.CommandText, DateTime.Now)
                retry = True
                GoTo Retry
            End If
            OnTraceError(System.Reflection.MethodBase.GetCurrentMethod.Name, ex, adapter.SelectCommand.CommandText, tmpDate)
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, 7, GDeclaration.EErrorLevel.EELFATAL, Me.GetType.Name, System.Reflection.MethodBase.GetCurrentMethod.Name, "", ex.Message & vbCrLf & vbCrLf & adapter.SelectCommand.CommandText, 0, "")

            Throw ex

        End Try
    End Function

    ''' <summary>
    ''' Closes any result set the caller passes in, fills a new DataTable through the provider's
    ''' string overload and wraps it. On False, rs becomes Nothing, and exceptions from the overload
    ''' propagate unchanged.
    ''' </summary>
    Public Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef rs As GMDBResultSet) As Boolean
        Dim dt As DataTable = New DataTable
        If rs IsNot Nothing Then
            rs.Close()
        End If

        If ExecuteQueryWithResultNoNbr(query, dt) Then
            rs = New GMDBResultSet(dt)
            Return True
        Else
            rs = Nothing
            Return False
        End If
    End Function
    ''' <summary>
    ''' Wraps the provider's open reader in a GMDBDataReader; on False, dr is Nothing.
    ''' </summary>
    Public Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dr As GMDBDataReader) As Boolean
        Dim dr2 As IDataReader
        dr2 = Nothing
        If ExecuteQueryWithResultNoNbr(query, dr2) Then
            dr = New GMDBDataReader(dr2)
            Return True
        Else
            dr = Nothing
            Return False
        End If
    End Function
#End Region

#Region "ExecuteQueryWithResult"
    ''' <summary>
    ''' Works like the GMDBResultSet overload of ExecuteQueryWithResultNoNbr and also returns the
    ''' row count in nbr. When the query returns False, nbr is 0 and rs is Nothing.
    ''' </summary>
    Public Function ExecuteQueryWithResult(ByVal query As String, ByRef rs As GMDBResultSet, ByRef nbr As Integer) As Boolean
        If rs IsNot Nothing Then
            rs.Close()
        End If
        If ExecuteQueryWithResultNoNbr(query, rs) Then
            nbr = rs.RowCount
            Return True
        Else
            nbr = 0
            rs = Nothing
            Return False
        End If
    End Function
#End Region

#Region "Dispose"
    ''' <summary>
    ''' Releases the transaction first, then closes and disposes the connection, ignoring any error
    ''' there. Both fields end as Nothing, so a second Dispose does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Me.DisposeTransaction()
        If myConnection IsNot Nothing Then
            Try
                myConnection.Close()
                myConnection.Dispose()
            Catch ex As Exception
            End Try
            myConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Disposes the transaction without a commit or rollback; it is used after EndTransaction, on
    ''' failures and from Dispose.
    ''' </summary>
    Private Sub DisposeTransaction()
        If Me.myTransaction IsNot Nothing Then
            myTransaction.Dispose()
            myTransaction = Nothing
        End If
    End Sub

#End Region

End Class
