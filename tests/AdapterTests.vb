Imports Microsoft.Win32

''' <summary>
''' The OleDb and SQL Server adapters and the DSN descriptions, on DSNs written into Mono's
''' registry; their providers can't be had here, so their error paths run.
''' </summary>
Public Class AdapterTests
    Inherits GBasicTest

    ''' <summary>
    ''' Each call writes a new DSN key under HKLM ODBC.INI. The name is "GB" plus 8 hex characters
    ''' of a new GUID, so tests never reuse a DSN. Each dictionary entry becomes a string value of
    ''' that key, and the name is returned for the adapter's Init.
    ''' </summary>
    Private Shared Function Register(ByVal values As Dictionary(Of String, String)) As String
        Dim dsn As String = "GB" & Guid.NewGuid().ToString("N").Substring(0, 8)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\ODBC\ODBC.INI\" & dsn)
            For Each v As KeyValuePair(Of String, String) In values
                key.SetValue(v.Key, v.Value)
            Next
        End Using
        Return dsn
    End Function

    <Fact>
    Public Sub SqlServerInitOnAClosedPortFails()
        ' The server is given as "localhost,1", that is host and port in one value. The test
        ' expects Init to fail and GB.Error to hold the adapter class, the connection message and
        ' the DSN as Info.
        Dim dsn As String = Register(New Dictionary(Of String, String) From {{"Server", "localhost,1"}, {"Database", "db"}})
        Dim sql As New GMDBAdoSql()
        Assert.False(sql.Init(dsn, "u", "p", False))
        Assert.Equal("GMDBAdoSql", GB.Error.Class)
        Assert.Equal("Connexion à la base de données impossible", GB.Error.message.Message)
        Assert.Equal(dsn, GB.Error.Info)
        ' A DSN with no registry key also makes Init return False.
        Assert.False(New GMDBAdoSql().Init("NoSuchDsn", "u", "p", False))
        sql.Dispose()
    End Sub

    <Fact>
    Public Sub OleDbInitOnAnUnknownDsnMakesNoConnection()
        ' A known message is put into GB.Error first. It still reads "before" after the failed
        ' Init, so this OleDb failure leaves GB.Error as it was.
        GB.Error.InitWithString("before", EErrorLevel.EELWarning, "X", "Y", "")
        Assert.False(New GMDBAdoOleDb().Init("NoSuchDsn", "u", "p", True))
        Assert.Equal("before", GB.Error.message.Message)
    End Sub

    <Fact>
    Public Sub DsnDescriptionsAndTheirNames()
        Dim access As GDsn = GDsn.MakeDsnAccess("Base", "C:\Data\Base.mdb")
        Assert.Equal(EDBDriverType.EDBDTAccess, access.Type)
        Assert.Equal("", access.SQLServer)
        ' The test expects Access descriptions to be equal when their paths differ only in case,
        ' and unequal when the paths differ.
        Assert.True(access.Equals(GDsn.MakeDsnAccess("Base", "c:\data\base.MDB")))
        Assert.False(access.Equals(GDsn.MakeDsnAccess("Base", "C:\Other.mdb")))
        Dim sql As GDsn = GDsn.MakeDsnSQLServer("Sales", "srv", "db")
        ' An SQL Server description fills SQLServer and SQLDatabase and leaves AccessDBQ empty,
        ' while an Access one leaves SQLServer empty.
        Assert.Equal({"srv", "db", ""}, {sql.SQLServer, sql.SQLDatabase, sql.AccessDBQ})
        Assert.False(sql.Equals(GDsn.MakeDsnSQLServer("Sales", "srv", "other")))
        Assert.False(sql.Equals(access))

        ' The random marker is part of both names, so FindAllDSNNames(marker) matches only these
        ' two. Sorting the result makes the check independent of the order in which the registry
        ' lists values.
        Dim marker As String = Guid.NewGuid().ToString("N").Substring(0, 6)
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\ODBC\odbc.ini\ODBC Data Sources")
            key.SetValue("One" & marker, "SQL Server")
            key.SetValue("Two" & marker, "Microsoft Access Driver (*.mdb)")
        End Using
        Assert.Equal({"One" & marker, "Two" & marker}, GDsn.FindAllDSNNames(marker).OrderBy(Function(n) n).ToArray())
        Assert.Empty(GDsn.FindAllDSNNames("none" & marker))
    End Sub
End Class
