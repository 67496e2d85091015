''' <summary>
''' Three adapters for ODBC, OLE DB and SqlClient sit on GMDBAbstractAdo. Each builds a provider
''' connection string from a DSN or a server/database pair, then hands provider-specific connection,
''' command, adapter, parameter and command-builder objects to the shared base routines. Each Init
''' builds the connection string first, and if that fails it returns False without creating a
''' connection. The query wrappers wrap raw SQL in a provider command and turn any exception into
''' False. The ExecuteQuery overrides map the provider's native error code to a warning category or
''' to a fatal error and report it through GBI.Error. Only the ODBC class passes its DSN into error
''' reports; the other two pass an empty string.
''' </summary>
Public Class GMDBAdoOdbc
    Inherits GMDBAbstractAdo

    ''' <summary>
    ''' Holds the DSN given to Init so that every error report from this class can name the data
    ''' source; it stays empty until Init runs.
    ''' </summary>
    Private _dsn As String = String.Empty

    Public Sub New()
    End Sub

    Public Overrides Function Init(ByVal DSN As String, ByVal userName As String, ByVal password As String, ByVal AllowdirtyRead As Boolean) As Boolean
        Dim cs As String

        _dsn = DSN

        cs = ""

        ' Dirty reads are turned off whenever GetBaseType classifies the DSN as EDBDTAccess. The
        ' parameter is ByVal, so this only changes the value passed on to the base Init.
        If GetBaseType(DSN) = GDeclaration.EDBDriverType.EDBDTAccess Then
            AllowdirtyRead = False
        End If

        ' The ODBC connection string cannot fail to build, so this branch always reaches the base
        ' Init, which receives the connection, the dirty-read flag and the DSN.
        If GetConnectionString(DSN, userName, password, cs) = True Then
            Return Init(New Data.Odbc.OdbcConnection(cs), AllowdirtyRead, DSN)
        Else
            Return False
        End If
    End Function

    Public Overrides Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dr As IDataReader) As Boolean
        Try
            ' The base overload runs the command and fills dr. Its own result is not checked here,
            ' so True only means that no exception escaped.
            ExecuteQueryWithResultNoNbr(New Data.Odbc.OdbcCommand(query), dr)
        Catch ex As Exception
            ' All failure reporting for both result-returning overloads goes through one helper,
            ' so the two share the same classification.
            MakeError_ExecuteQueryWithResultNoNbr(ex, query)

            Return False
        End Try
        Return True
    End Function

    Public Overrides Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dt As DataTable) As Boolean
        Try
            ' The command is wrapped in an OdbcDataAdapter so the base overload can fill dt. As
            ' with the reader form, True means only that nothing threw.
            ExecuteQueryWithResultNoNbr(New Data.Odbc.OdbcDataAdapter(New Data.Odbc.OdbcCommand(query)), dt)
        Catch ex As Exception
            MakeError_ExecuteQueryWithResultNoNbr(ex, query)

            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Sorts a failed result query into one of three reports. ODBC errors are split by native code.
    ''' InvalidOperationException becomes a deadlock entry at fatal level. Anything else is reported
    ''' with its message as the text.
    ''' </summary>
    Private Sub MakeError_ExecuteQueryWithResultNoNbr(ByVal ex As Exception, ByVal query As String)
        Dim nativerror As Integer
        Dim strError As String

        If TypeOf ex Is Data.Odbc.OdbcException Then
            ' Only the first entry of the exception's Errors collection decides the
            ' classification.
            nativerror = CType(ex, Data.Odbc.OdbcException).Errors.Item(0).NativeError
            ' The report text has this layout: for native code 42 and message "m", it reads
            ' "[42]", a line break, "m", a blank line, then the SQL.
            strError = "[" & CStr(nativerror) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf & query
            ' Only native code -1022 counts as a deadlock warning here; every other ODBC code is
            ' reported as EDB_ERROR_OTHER at fatal level.
            If nativerror = -1022 Then
                GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, "ExecuteQueryWithResultNoNbr", _dsn, strError, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY)
            Else
                GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_ERROR_OTHER, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, "ExecuteQueryWithResultNoNbr", _dsn, strError, GError.EDatabase.EDB_ERROR_OTHER)
            End If
        ElseIf TypeOf ex Is InvalidOperationException Then
            ' The text passed here is the exception message alone, without the query.
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, "ExecuteQueryWithResultNoNbr", _dsn, ex.Message, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY)
        Else
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, "ExecuteQueryWithResultNoNbr", _dsn, ex.Message & vbCrLf & vbCrLf & query)
        End If
    End Sub

    Public Overrides Function ExecuteQuery(ByVal query As String) As Boolean
        Try
            ExecuteQuery(New Data.Odbc.OdbcCommand(query))
        Catch ex As Data.Odbc.OdbcException
            Dim nativerror As Integer
            Dim strError As String

            nativerror = ex.Errors.Item(0).NativeError
            strError = "[" & CStr(nativerror) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf & query

            ' Several codes share one category because this DSN may front different engines. For
            ' example, -1605, 2601 and 2627 all land on EDB_WARNING_INDEX_EXISTS. Mapped codes are
            ' reported as warnings; unmapped ones are reported as fatal.
            Select Case nativerror
                Case -1605, 2601, 2627
                    ' GetCurrentMethod().Name supplies the method name at run time here, where the
                    ' helper above hard-codes it.
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_INDEX_EXISTS, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_WARNING_INDEX_EXISTS)
                Case -1613
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_RELATED_RECORDS, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_WARNING_RELATED_RECORDS)
                Case -1612, 547
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_CONSTRAINT_ERROR, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_WARNING_CONSTRAINT_ERROR)
                Case -3701, 515
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_TABLE_NOT_FOUND, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_WARNING_TABLE_NOT_FOUND)
                Case -1022
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY)
                Case -3071
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_QUERY_CANCELED, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_WARNING_QUERY_CANCELED)
                Case Else
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_ERROR_OTHER, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, strError, GError.EDatabase.EDB_ERROR_OTHER)
            End Select

            Return False
        Catch ex As InvalidOperationException
            ' An InvalidOperationException from ExecuteQuery is recorded as a deadlock warning,
            ' with the full exception text followed by the query.
            GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY, _
                GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, _
                System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, _
                ex.ToString() & vbCrLf & vbCrLf & query, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY)
            Return False
        Catch ex As Exception
            ' Here the full exception text and the query go in the first argument, and the last
            ' argument is empty; the order is the reverse of the helper's InitWithString call.
            GBI.Error.InitWithString(ex.ToString() & vbCrLf & vbCrLf & query, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, _dsn, "")
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function UpdateBlob(ByVal tableName As String, ByVal fieldName As String, ByVal whereClause As String, ByVal blob() As Byte) As Boolean
        Dim query As String
        Dim cmd As Data.Odbc.OdbcCommand

        ' The value is bound to the positional "?" placeholder. whereClause is appended verbatim,
        ' so it must carry its own WHERE keyword, or be empty to update every row.
        query = "UPDATE " & tableName & " SET " & fieldName & "=? " & whereClause
        cmd = New Data.Odbc.OdbcCommand(query)

        ' ODBC binds parameters by position, so the empty name is enough. Image type with size
        ' blob.Length sizes the parameter to the whole array; an empty array gives size 0.
        Return UpdateBlobWorker(cmd, New Data.Odbc.OdbcParameter("", Data.Odbc.OdbcType.Image, blob.Length), blob)
    End Function

    Public Overrides Function InsertDataTable(ByVal dt As System.Data.DataTable, ByVal tableName As String) As Boolean
        ' Supplies ODBC-typed builder and adapter objects so that the provider-neutral base
        ' InsertDataTable can write dt into tableName.
        Return InsertDataTable(dt, tableName, New Data.Odbc.OdbcCommandBuilder, New Data.Odbc.OdbcDataAdapter(New Data.Odbc.OdbcCommand))
    End Function

    Private Function GetConnectionString(ByVal dsn As String, ByVal userName As String, ByVal password As String, ByRef strConnection As String) As Boolean
        ' Example: DSN "d", user "u" and password "p" give "DSN=d;UID=u;PWD=p;". Values are
        ' inserted as given, and the function always returns True.
        strConnection = "DSN=" & dsn & ";UID=" & userName & ";PWD=" & password & ";"
        Return True
    End Function
End Class

Public Class GMDBAdoOleDb
    Inherits GMDBAbstractAdo

    Public Sub New()
    End Sub

    Public Overrides Function Init(ByVal dsn As String, ByVal userName As String, ByVal password As String, ByVal AllowDirtyRead As Boolean) As Boolean
        Dim cs As String

        cs = ""

        ' As in the ODBC class, a DSN classified as EDBDTAccess forces dirty reads off before the
        ' connection is built.
        If GetBaseType(dsn) = GDeclaration.EDBDriverType.EDBDTAccess Then
            AllowDirtyRead = False
        End If

        ' False here means the DSN matched neither the SQL Server form nor the Access form, so no
        ' connection object is created.
        If GetConnectionString(dsn, userName, password, cs) = True Then
            Return Init(New Data.OleDb.OleDbConnection(cs), AllowDirtyRead, dsn)
        Else
            Return False
        End If

    End Function

    Public Function InitSqlServer(ByVal server As String, ByVal database As String, ByVal AllowDirtyRead As Boolean) As Boolean
        ' The credentials come from GGlobal.GBI rather than from arguments. The name passed to the
        ' base is server and database joined by a backslash, for example "srv\db".
        Return Init(New Data.OleDb.OleDbConnection(MakeSqlServerConnectionString(server, database, GGlobal.GBI.UserName, GGlobal.GBI.Password)), AllowDirtyRead, server + "\" + database)
    End Function

    Public Function InitJet(ByVal source As String, ByVal systemDB As String) As Boolean
        ' Jet connections are always opened with dirty reads off, and the source path serves as
        ' the connection's name.
        Return Init(New Data.OleDb.OleDbConnection(MakeJetConnectionString(source, systemDB, GGlobal.GBI.UserName, GGlobal.GBI.Password)), False, source)
    End Function

    Public Function InitJet(ByVal source As String) As Boolean
        ' Same as the two-argument form, except the system database comes from
        ' GGlobal.GBI.SystemDB.
        Return Init(New Data.OleDb.OleDbConnection(MakeJetConnectionString(source, GGlobal.GBI.SystemDB, GGlobal.GBI.UserName, GGlobal.GBI.Password)), False, source)
    End Function

    Public Overrides Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dr As IDataReader) As Boolean
        Try
            ExecuteQueryWithResultNoNbr(New Data.OleDb.OleDbCommand(query), dr)
        Catch ex As Exception
            ' Any failure simply yields False; this class records nothing in GBI.Error for result
            ' queries, so callers get no detail.
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dt As DataTable) As Boolean
        Try
            ExecuteQueryWithResultNoNbr(New Data.OleDb.OleDbDataAdapter(New Data.OleDb.OleDbCommand(query)), dt)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function ExecuteQuery(ByVal query As String) As Boolean
        Dim strError As String

        Try
            ExecuteQuery(New Data.OleDb.OleDbCommand(query))
        Catch ex As Data.OleDb.OleDbException
            Dim nativerror As Integer

            ' The choice of error entry depends on the exception: the first entry when Source
            ' equals the literal engine name or when there is at most one entry, otherwise the
            ' second. VB's Or evaluates both tests.
            If ex.Source = "Microsoft JET Database Engine" Or ex.Errors.Count < 2 Then
                nativerror = ex.Errors.Item(0).NativeError
            Else
                nativerror = ex.Errors.Item(1).NativeError
            End If

            strError = "[" & CStr(nativerror) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf & query

            ' Both OLE DB native codes and plain codes such as 2627, 2601, 547 and 515 are
            ' matched, because this class can connect to either kind of source through
            ' GetConnectionString.
            Select Case nativerror
                Case -105121349, 2627, 2601
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_INDEX_EXISTS, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_INDEX_EXISTS)
                Case -535037517
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_RELATED_RECORDS, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_RELATED_RECORDS)
                Case -534971980, 547
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_CONSTRAINT_ERROR, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_CONSTRAINT_ERROR)
                Case -541331061, 515
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_TABLE_NOT_FOUND, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_TABLE_NOT_FOUND)
                Case -66913278
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_DEADLOCK_QUERY)
                Case Else
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_ERROR_OTHER, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_ERROR_OTHER)
            End Select

            Return False
        Catch ex As Exception
            ' Unlike the ODBC class, only the message is recorded, and neither the query nor a
            ' data-source name is included.
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", "")
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function UpdateBlob(ByVal tableName As String, ByVal fieldName As String, ByVal whereClause As String, ByVal blob() As Byte) As Boolean
        Dim query As String
        Dim cmd As Data.OleDb.OleDbCommand

        query = "UPDATE " & tableName & " SET " & fieldName & "=? " & whereClause
        cmd = New Data.OleDb.OleDbCommand(query)

        ' The OLE DB parameter is created without a name, type or size, and it is bound
        ' positionally to the single "?" in the query.
        Return UpdateBlobWorker(cmd, New Data.OleDb.OleDbParameter, blob)

    End Function

    Public Overrides Function InsertDataTable(ByVal dt As System.Data.DataTable, ByVal tableName As String) As Boolean
        Return InsertDataTable(dt, tableName, New Data.OleDb.OleDbCommandBuilder, New Data.OleDb.OleDbDataAdapter(New Data.OleDb.OleDbCommand))
    End Function

    Private Function GetConnectionString(ByVal dsn As String, ByVal userName As String, ByVal password As String, ByRef strConnection As String) As Boolean
        Dim server As String
        Dim database As String
        Dim source As String
        Dim systemDB As String

        ' The SQL Server form is tried first, so a DSN that both parsers accept is treated as SQL
        ' Server. The base parsers return server and database, or source and system database,
        ' through ByRef.
        If GMDBAbstractAdo.GetSqlServerDsn(dsn, server, database) = True Then
            strConnection = MakeSqlServerConnectionString(server, database, userName, password)
            Return True
        ElseIf GMDBAbstractAdo.GetMSAccessDsn(dsn, source, systemDB) = True Then
            strConnection = MakeJetConnectionString(source, systemDB, userName, password)
            Return True
        Else
            ' The output is reset to empty on failure, so the caller never receives a partly built
            ' string.
            strConnection = ""
            Return False
        End If
    End Function

    Private Function MakeSqlServerConnectionString(ByVal server As String, ByVal database As String, ByVal userName As String, ByVal password As String) As String
        ' Example: server "srv", database "db", user "u" and password "p" give
        ' "Provider=sqloledb;Data Source=srv;Initial Catalog=db;User Id=u;Password=p;".
        Return "Provider=sqloledb;" & "Data Source=" & server & ";Initial Catalog=" & database & ";User Id=" & userName & ";Password=" & password & ";"
    End Function

    Private Function MakeJetConnectionString(ByVal source As String, ByVal systemDB As String, ByVal userName As String, ByVal password As String) As String
        ' Jet logins also name the workgroup system database through the "Jet OLEDB:System
        ' database" key, next to the user and password.
        Return "Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & source & ";User Id=" & userName & ";Password=" & password & ";Jet OLEDB:System database=" & systemDB & ";"
    End Function
End Class

Public Class GMDBAdoSql
    Inherits GMDBAbstractAdo

    Public Sub New()
    End Sub

    Public Overrides Function Init(ByVal DSN As String, ByVal userName As String, ByVal password As String, ByVal AllowDirtyRead As Boolean) As Boolean
        Dim cs As String

        cs = ""

        ' Only DSNs that GetSqlServerDsn accepts can be opened; any other DSN makes Init return
        ' False.
        If GetConnectionString(DSN, userName, password, cs) = True Then
            Return Init(New Data.SqlClient.SqlConnection(cs), AllowDirtyRead, DSN)
        Else
            Return False
        End If
    End Function

    Public Overloads Function Init(ByVal server As String, ByVal database As String, ByVal AllowDirtyRead As Boolean) As Boolean
        ' This overload is added with Overloads rather than Overrides. It takes the credentials
        ' from GGlobal.GBI and names the connection "server\database".
        Return Init(New Data.SqlClient.SqlConnection(MakeSqlServerConnectionString(server, database, GGlobal.GBI.UserName, GGlobal.GBI.Password)), AllowDirtyRead, server + "\" + database)
    End Function

    Public Overrides Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dr As IDataReader) As Boolean
        Try
            ExecuteQueryWithResultNoNbr(New Data.SqlClient.SqlCommand(query), dr)
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function ExecuteQueryWithResultNoNbr(ByVal query As String, ByRef dt As DataTable) As Boolean
        Try
            ExecuteQueryWithResultNoNbr(New Data.SqlClient.SqlDataAdapter(New Data.SqlClient.SqlCommand(query)), dt)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function

    Public Overrides Function ExecuteQuery(ByVal query As String) As Boolean
        Dim strError As String

        Try
            ExecuteQuery(New Data.SqlClient.SqlCommand(query))
        Catch ex As Data.SqlClient.SqlException
            Dim nativerror As Integer

            ' SqlClient reports the engine's error number through Number rather than NativeError,
            ' and only the first error entry is read.
            nativerror = ex.Errors.Item(0).Number
            strError = "[" & CStr(nativerror) & "]" & vbCrLf & ex.Message & vbCrLf & vbCrLf & query

            ' Fewer categories exist than in the other adapters: there is no related-records,
            ' deadlock or cancel mapping, so those codes fall through to EDB_ERROR_OTHER at fatal
            ' level.
            Select Case nativerror
                Case 2601, 2627
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_INDEX_EXISTS, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_INDEX_EXISTS)
                Case 547
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_CONSTRAINT_ERROR, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_CONSTRAINT_ERROR)
                Case 515
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_WARNING_TABLE_NOT_FOUND, GDeclaration.EErrorLevel.EELWarning, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_WARNING_TABLE_NOT_FOUND)
                Case Else
                    GBI.Error.Init(MMessage, GError.EDatabaseMessage.EDatabase, GError.EDatabase.EDB_ERROR_OTHER, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", strError, GError.EDatabase.EDB_ERROR_OTHER)
            End Select

            Return False
        Catch ex As Exception
            GBI.Error.InitWithString(ex.Message, GDeclaration.EErrorLevel.EELFATAL, Me.GetType().Name, System.Reflection.MethodInfo.GetCurrentMethod().Name, "", "")
            Return False
        End Try

        Return True
    End Function

    Public Overrides Function UpdateBlob(ByVal tableName As String, ByVal fieldName As String, ByVal whereClause As String, ByVal blob() As Byte) As Boolean
        Dim query As String
        Dim cmd As Data.SqlClient.SqlCommand

        ' SqlClient uses named parameters, so the placeholder must be "@blob", matching the name
        ' of the SqlParameter below.
        query = "UPDATE " & tableName & " SET " & fieldName & "=@blob " & whereClause
        cmd = New Data.SqlClient.SqlCommand(query)

        ' Typed as SqlDbType.Binary without an explicit size; the value itself is supplied through
        ' UpdateBlobWorker together with blob.
        Return UpdateBlobWorker(cmd, New Data.SqlClient.SqlParameter("@blob", Data.SqlDbType.Binary), blob)
    End Function

    Public Overrides Function InsertDataTable(ByVal dt As System.Data.DataTable, ByVal tableName As String) As Boolean
        Return InsertDataTable(dt, tableName, New Data.SqlClient.SqlCommandBuilder, New Data.SqlClient.SqlDataAdapter(New Data.SqlClient.SqlCommand))
    End Function

    Private Function GetConnectionString(ByVal dsn As String, ByVal userName As String, ByVal password As String, ByRef strConnection As String) As Boolean
        Dim server As String
        Dim database As String

        ' SqlClient has no DSN of its own, so the DSN is accepted only when the shared parser can
        ' split it into server and database.
        If GMDBAbstractAdo.GetSqlServerDsn(dsn, server, database) = True Then
            strConnection = MakeSqlServerConnectionString(server, database, userName, password)
            Return True
        Else
            strConnection = ""
            Return False
        End If
    End Function

    Private Function MakeSqlServerConnectionString(ByVal server As String, ByVal database As String, ByVal userName As String, ByVal password As String) As String
        ' Trusted_Connection=False makes SQL Server use the supplied user id and password instead
        ' of Windows authentication.
        Return "Server=" & server & ";Database=" & database & ";User id=" & userName & ";Password=" & password & ";Trusted_Connection=False;"
    End Function
End Class
