' Registers, updates, looks up and removes ODBC data sources for either a Microsoft Access file or
' a SQL Server database. An instance is filled by InitAccess, InitSQLServer or the shared Make
' helpers, or by Find reading the machine-wide registry. Its fields then make up the attribute
' string that WriteDSN and Delete pass to SQLConfigDataSource. Save ties these together: it looks
' the name up with GetDSN, compares the result with Equals, and then adds, updates, or deletes and
' re-adds. Failed ODBC calls give a False result and a warning through GBI.Error.
Option Strict Off
Option Explicit On

Imports GBasicCS
Imports System.Runtime.InteropServices
Imports Skidata.Helpers
Imports Microsoft.Win32
Imports System.Collections.Generic

Public Class GDsn
    ''' <summary>
    ''' Windows ODBC installer call that returns nonzero on success, which WriteDSN and Delete turn
    ''' into a Boolean under Option Strict Off.
    ''' </summary>
    Private Declare Function SQLConfigDataSource Lib "ODBCCP32.DLL" _
    (ByVal hwndParent As Integer, _
     ByVal fRequest As Integer, _
     ByVal lpszDriver As String, _
     ByVal lpszAttributes As String) _
        As Integer


    Private Enum EGdsn
        ErrWriteDsn
    End Enum

    Private Const vbAPINull As Integer = 0 ' NULL Pointer

    ''' <summary>
    ''' The values match the ODBC installer request codes. WriteDSN picks Add or Config, and Delete
    ''' picks Remove, each in its user or system form according to the User flag.
    ''' </summary>
    Private Enum OdbcMode
        AddDsn = 1          'Add data source
        ConfigDsn = 2       'Configure (edit) data source
        RemoveDsn = 3       'Remove data source
        AddSysDsn = 4       'Add system data source
        ConfigSysDsn = 5    'Configure (edit) system data source
        RemoveSysDsn = 6    'Remove system data source
    End Enum


    ''' <summary>
    ''' Which of the Access or SQL Server fields matter is decided by mvarDriverType.
    ''' </summary>
    Private mvarName As String
    Private mvarDriverType As GDeclaration.EDBDriverType
    Private mvarAccessDBQ As String
    Private mvarAccessSystemDB As String
    Private mvarSQLDefaultDatabase As String
    Private mvarSQLServer As String


    Public Sub InitAccess(ByVal Name As String, ByVal DBQ As String)
        mvarName = Name
        mvarAccessDBQ = DBQ
        ' The Access system database comes from the global GBI setting rather than from the
        ' caller, and WriteDSN emits SystemDB only when it is non-empty.
        mvarAccessSystemDB = GBI.SystemDB
        mvarDriverType = GDeclaration.EDBDriverType.EDBDTAccess
    End Sub

    Public Sub InitSQLServer(ByVal Name As String, ByVal Server As String, Optional ByVal DefaultDatabase As String = "Master")
        mvarName = Name
        mvarSQLServer = Server
        mvarSQLDefaultDatabase = DefaultDatabase
        mvarDriverType = GDeclaration.EDBDriverType.EDBDTSQLServer
    End Sub

    Public ReadOnly Property Type() As GDeclaration.EDBDriverType
        Get
            Type = mvarDriverType

        End Get
    End Property

    Public ReadOnly Property Name() As String
        Get
            Name = mvarName
        End Get
    End Property


    Public ReadOnly Property AccessDBQ() As String
        Get
            ' Returns an empty string for a non-Access instance, so a DBQ left over from an
            ' earlier InitAccess is hidden after InitSQLServer.
            AccessDBQ = IIf(mvarDriverType = GDeclaration.EDBDriverType.EDBDTAccess, mvarAccessDBQ, "")
        End Get
    End Property


    Public ReadOnly Property AccessSystemDB() As String
        Get
            AccessSystemDB = mvarAccessSystemDB
        End Get
    End Property


    Public ReadOnly Property SQLServer() As String
        Get
            SQLServer = IIf(mvarDriverType = GDeclaration.EDBDriverType.EDBDTSQLServer, mvarSQLServer, "")
        End Get
    End Property


    Public ReadOnly Property SQLDatabase() As String
        Get
            SQLDatabase = IIf(mvarDriverType = GDeclaration.EDBDriverType.EDBDTSQLServer, mvarSQLDefaultDatabase, "")
        End Get
    End Property

    ''' <summary>
    ''' Example: an Access DSN named X is listed and this instance is SQL Server X, so the types
    ''' differ and the old entry is removed before a fresh one is added. With the same type but a
    ''' different path or server, Update is called instead. An identical entry returns True without
    ''' calling ODBC.
    ''' </summary>
    Public Function Save(Optional ByVal User As Boolean = False) As Boolean
        'Retrieve the DSN from the registry. If it doesn't exist, then simply create it.
        Dim existingDsn As GDsn = GetDSN(mvarName)
        If existingDsn Is Nothing Then
            Return AddNew(User)
        End If

        'the DSN in the registry already exist.
        If Not existingDsn.Equals(Me) Then
            'update in may be required
            If existingDsn.Type <> Type Then
                'The types are different. It's simply easier to delete the old one and create the new one for the moment.
                'we are out of a hurry.
                existingDsn.Delete()
                ' The result of the removal is not checked, so AddNew alone decides the return
                ' value.
                Return AddNew(User)
            Else
                Return Update(User)
            End If
        End If

        'both DSN are equal
        Return True
    End Function

    Public Function AddNew(Optional ByVal User As Boolean = False) As Boolean
        Return WriteDSN(User, False)
    End Function


    Public Function Update(Optional ByVal User As Boolean = False) As Boolean
        Return WriteDSN(User, True)
    End Function

    ''' <summary>
    ''' Builds the attribute list for the current driver type and calls SQLConfigDataSource in add
    ''' or configure mode. For any other driver type no call is made, Res stays False and a warning
    ''' is logged.
    ''' </summary>
    Private Function WriteDSN(ByVal User As Boolean, ByVal update As Boolean) As Boolean
        Dim Res As Boolean
        Dim strParam As String
        Dim Mode As OdbcMode

        If update Then
            Mode = IIf(User, OdbcMode.ConfigDsn, OdbcMode.ConfigSysDsn)
        Else
            Mode = IIf(User, OdbcMode.AddDsn, OdbcMode.AddSysDsn)
        End If

        Select Case mvarDriverType
            Case GDeclaration.EDBDriverType.EDBDTAccess

                ' Each pair ends in vbNullChar, as for SQL Server below, and PageTimeout is fixed at 5.
                strParam = "DSN=" & mvarName & vbNullChar
                strParam = strParam & "DBQ=" & mvarAccessDBQ & vbNullChar
                strParam = strParam & "FIL=MS Access" & vbNullChar
                strParam = strParam & "PageTimeout=5" & vbNullChar
                If mvarAccessSystemDB <> "" Then strParam = strParam & "SystemDB=" & mvarAccessSystemDB & vbNullChar
                ' The driver string is the installed driver description that ODBC uses to pick the
                ' driver.
                Res = SQLConfigDataSource(vbAPINull, Mode, "Microsoft Access Driver (*.mdb)", strParam)

            Case GDeclaration.EDBDriverType.EDBDTSQLServer

                ' For example, name Pay, server S1 and database Master give DSN=Pay, SERVER=S1 and
                ' DATABASE=Master, each followed by a null character.
                strParam = "DSN=" & mvarName & vbNullChar
                strParam = strParam & "SERVER=" & mvarSQLServer & vbNullChar
                strParam = strParam & "DATABASE=" & mvarSQLDefaultDatabase & vbNullChar

                Res = SQLConfigDataSource(vbAPINull, Mode, "SQL Server", strParam)

        End Select

        If Not Res Then
            GBI.Error.Init(MMessage, EGBDomain.EGBDGdsn, EGdsn.ErrWriteDsn, GDeclaration.EErrorLevel.EELWarning, "GDsn", "WriteDSN", mvarName)
            Return False
        Else
            Return True
        End If
    End Function




    ''' <summary>
    ''' Only the DSN name is sent, but the driver description still follows the instance's type, so
    ''' an untyped instance logs a warning and returns False.
    ''' </summary>
    Public Function Delete(Optional ByVal User As Boolean = False) As Boolean
        Dim Success As Boolean
        Dim strParam As String
        Dim Mode As OdbcMode

        Mode = IIf(User, OdbcMode.RemoveDsn, OdbcMode.RemoveSysDsn)

        Select Case mvarDriverType
            Case GDeclaration.EDBDriverType.EDBDTAccess

                strParam = "DSN=" & mvarName & vbNullChar
                Success = SQLConfigDataSource(vbAPINull, Mode, "Microsoft Access Driver (*.mdb)", strParam)

            Case GDeclaration.EDBDriverType.EDBDTSQLServer

                strParam = "DSN=" & mvarName & vbNullChar
                Success = SQLConfigDataSource(vbAPINull, Mode, "SQL Server", strParam)

        End Select

        If Not Success Then
            GBI.Error.Init(MMessage, EGBDomain.EGBDGdsn, EGdsn.ErrWriteDsn, GDeclaration.EErrorLevel.EELWarning, "GDsn", "Delete", mvarName)
        End If

        Delete = Success
    End Function

    ''' <summary>
    ''' Looks Name up among the DSNs listed under the machine-wide ODBC key and, when it is listed,
    ''' reads its settings from the key named after it. Any driverType other than Access or SQL
    ''' Server, such as EDBDTNoType, probes Access first and then SQL Server, and writes the type
    ''' that succeeded back through the ByRef argument.
    ''' </summary>
    Public Function Find(ByVal Name As String, ByRef driverType As GDeclaration.EDBDriverType) As Boolean
        Dim Res As Boolean
        Dim regKey As GRegistry
        Dim strValue As String

        regKey = New GRegistry
        mvarName = ""
        regKey.Init(GDeclaration.HKEY_REGISTRY.HKEY_LOCAL_MACHINE, "Software\ODBC\odbc.ini\ODBC Data Sources")

        Res = regKey.ReadString(Name, strValue)

        If Res Then
            mvarName = Name
            Select Case driverType
                Case GDeclaration.EDBDriverType.EDBDTAccess


                    mvarAccessDBQ = ""
                    mvarAccessSystemDB = ""
                    regKey.Init(GDeclaration.HKEY_REGISTRY.HKEY_LOCAL_MACHINE, "Software\ODBC\odbc.ini\" & Name)
                    ' For Access, Res becomes the result of reading DBQ, so a listed DSN that has
                    ' no DBQ value fails this probe.
                    Res = regKey.ReadString("DBQ", strValue)

                    If Res Then mvarAccessDBQ = strValue
                    regKey.ReadString("SystemDB", mvarAccessSystemDB)

                Case GDeclaration.EDBDriverType.EDBDTSQLServer

                    mvarSQLServer = ""
                    mvarName = Name
                    regKey.Init(GDeclaration.HKEY_REGISTRY.HKEY_LOCAL_MACHINE, "Software\ODBC\odbc.ini\" & Name)
                    Res = regKey.ReadString("Server", strValue)

                    If Res Then mvarSQLServer = strValue
                    ' For SQL Server, Res ends as the result of reading Database, so the Server
                    ' read fills the field but does not decide the outcome.
                    Res = regKey.ReadString("Database", strValue)

                    If Res Then mvarSQLDefaultDatabase = strValue
                Case Else
                    mvarAccessDBQ = ""
                    mvarSQLServer = ""
                    ' Trace: a listed DSN with DBQ is classified as Access, and one without DBQ
                    ' but with Database becomes SQL Server. With neither value, driverType stays
                    ' as passed while Res stays True from the listing read, so the lookup succeeds
                    ' untyped.
                    If Find(Name, GDeclaration.EDBDriverType.EDBDTAccess) Then
                        driverType = GDeclaration.EDBDriverType.EDBDTAccess
                    Else
                        If Find(Name, GDeclaration.EDBDriverType.EDBDTSQLServer) Then
                            driverType = GDeclaration.EDBDriverType.EDBDTSQLServer
                        End If
                    End If
            End Select
        End If

        mvarDriverType = driverType
        Find = Res
    End Function

    ''' <summary>
    ''' Two instances match only when the type, the name and the type-specific settings all agree.
    ''' Access paths are compared ordinally, ignoring case. The server and database use VB string
    ''' equality, where Nothing equals an empty string. Untyped instances never match.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        Dim gd As GDsn

        If Not TypeOf obj Is GDsn Then Return False

        gd = CType(obj, GDsn)

        If Me.Type <> gd.Type Or Me.Name <> gd.Name Then Return False

        Select Case Me.Type

            Case GDeclaration.EDBDriverType.EDBDTAccess
                Return Me.AccessDBQ.Equals(gd.AccessDBQ, StringComparison.OrdinalIgnoreCase) AndAlso Me.mvarAccessSystemDB.Equals(gd.mvarAccessSystemDB, StringComparison.OrdinalIgnoreCase)

            Case GDeclaration.EDBDriverType.EDBDTSQLServer
                Return Me.SQLDatabase = gd.SQLDatabase And Me.SQLServer = gd.SQLServer

            Case Else
                Return False
        End Select
    End Function

    Public Shared Function MakeDsnSQLServer(ByVal name As String, ByVal server As String, ByVal database As String) As GDsn
        Dim dsn As GDsn = New GDsn

        dsn.InitSQLServer(name, server, database)

        Return dsn
    End Function

    Public Shared Function MakeDsnAccess(ByVal Name As String, ByVal DBQ As String) As GDsn
        Dim dsn As GDsn = New GDsn

        dsn.InitAccess(Name, DBQ)

        Return dsn
    End Function


    ''' <summary>
    ''' Returns Nothing for an unlisted name. A listed name comes back with the type found by
    ''' probing, which may be none.
    ''' </summary>
    Public Shared Function GetDSN(ByVal name As String) As GDsn
        Dim dsn As GDsn = New GDsn

        If dsn.Find(name, GDeclaration.EDBDriverType.EDBDTNoType) Then
            Return dsn
        Else
            Return Nothing
        End If
    End Function

    Public Shared Function GetDSN(ByVal name As String, ByVal type As GDeclaration.EDBDriverType) As GDsn
        Dim dsn As GDsn = New GDsn

        If dsn.Find(name, type) Then
            Return dsn
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Matches by case-sensitive substring rather than by wildcard: pattern DB matches MyDB but not
    ''' mydb, and an empty pattern returns every machine-wide DSN name.
    ''' </summary>
    Public Shared Function FindAllDSNNames(ByVal searchPattern As String) As String()
        Dim regkey As RegistryKey = Registry.LocalMachine.OpenSubKey("Software\ODBC\odbc.ini\ODBC Data Sources", False)
        Dim l As New List(Of String)
        For Each s As String In regkey.GetValueNames()
            If s.Contains(searchPattern) Then
                l.Add(s)
            End If
        Next
        regkey.Close()
        Return l.ToArray()
    End Function

End Class
