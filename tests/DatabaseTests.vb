Imports System.Data.SqlClient
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' clsMtdDatabase (issue 7, job 9) against the SQL Server stand-in in stubs/SqlServer, which
''' build.sh starts (stubs/SqlServer/sqlserver.sh start) on SQLSERVER_PORT (default 14330).
''' </summary>
Public Class DatabaseTests

    ''' <summary>
    ''' Registry path read by the server-list methods. The constant prefix ends in a backslash, so
    ''' "Administraties" becomes one key level below it.
    ''' </summary>
    Private Const KeyAdministraties As String = clsMtdConstants.conStringFendaVelPreFolder & "Administraties"

    ''' <summary>Runs setup statements as sa, beginning in master.</summary>
    Private Shared Sub RunAsSa(ParamArray statements() As String)
        ' Every batch opens as sa in master. A USE statement switches the database for all later
        ' statements on this one connection, which is why the setup lists depend on their order.
        Using cn As New SqlConnection(SaConnectionString & ";Database=master")
            cn.Open()
            ' Statements run one at a time. The first one that fails throws and the rest are
            ' skipped, while Using still closes the connection.
            For Each sql As String In statements
                Using cmd As New SqlCommand(sql, cn)
                    cmd.ExecuteNonQuery()
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub UserExistsFlagsCurrentOtherAndMasterDatabase()
        Dim current As String = NewName("cur"), other As String = NewName("oth"), login As String = NewName("usr")
        ' The first CREATE USER runs in master and the others run after each USE in the named
        ' database. The login therefore has a user in master, in current and in other.
        RunAsSa("CREATE DATABASE " & current, "CREATE DATABASE " & other, "CREATE LOGIN " & login & " WITH PASSWORD = 'Pw#12345'",
                "CREATE USER " & login, "USE " & current, "CREATE USER " & login, "USE " & other, "CREATE USER " & login)
        Try
            ' The current database is matched without regard to case.
            Assert.Equal(clsMtdDatabase.enmDbUserExists.encDbUserExistsInCurrentDB Or clsMtdDatabase.enmDbUserExists.encDbUserExistsInOtherDB Or
                         clsMtdDatabase.enmDbUserExists.encDbUserExistsInMaster,
                         New clsMtdDatabase().mtdUserExists(StandInServer, current.ToUpper(), True, "sa", SaPassword, login))
        Finally
            ' Only the user in master needs dropping by name, because the users in the two
            ' databases go with those databases. The login is dropped last.
            RunAsSa("DROP USER " & login, "DROP DATABASE " & current, "DROP DATABASE " & other, "DROP LOGIN " & login)
        End Try
    End Sub

    <Fact>
    Public Sub UserExistsLeavesOutStandardDatabasesAndLoginsWithoutUsers()
        Dim current As String = NewName("cur"), login As String = NewName("usr"), loner As String = NewName("usr")
        ' The login gets users only in tempdb and in current, never in master. Loner gets a login
        ' and no user at all.
        RunAsSa("CREATE DATABASE " & current, "CREATE LOGIN " & login & " WITH PASSWORD = 'Pw#12345'",
                "CREATE LOGIN " & loner & " WITH PASSWORD = 'Pw#12345'",
                "USE tempdb", "CREATE USER " & login, "USE " & current, "CREATE USER " & login)
        Try
            Dim db As New clsMtdDatabase
            ' tempdb is a standard database, so it does not count as another database.
            Assert.Equal(clsMtdDatabase.enmDbUserExists.encDbUserExistsInCurrentDB, db.mtdUserExists(StandInServer, current, True, "sa", SaPassword, login))
            ' A login with no user anywhere sets no flag, so the result is the enum value zero.
            Assert.Equal(CType(0, clsMtdDatabase.enmDbUserExists), db.mtdUserExists(StandInServer, current, True, "sa", SaPassword, loner))
        Finally
            ' tempdb is not dropped, so its user has to be removed by switching to tempdb first.
            RunAsSa("USE tempdb", "DROP USER " & login, "DROP DATABASE " & current, "DROP LOGIN " & login, "DROP LOGIN " & loner)
        End Try
    End Sub

    <Fact>
    Public Sub UserExistsWithAWrongPasswordFailsTheLogin()
        Dim ex As SqlException = Assert.Throws(Of SqlException)(
            Function() New clsMtdDatabase().mtdUserExists(StandInServer, "master", True, "sa", SaPassword & "x", "sa"))
        ' 18456 is SQL Server's error number for a failed login.
        Assert.Equal(18456, ex.Number)
    End Sub

    <Fact>
    Public Sub IsStandaardDbKnowsTheSystemAndSampleDatabases()
        Dim db As New clsMtdDatabase
        Assert.True(db.mtdDbSqlDatabaseIsStandaardDb("Northwind"))
        Assert.False(db.mtdDbSqlDatabaseIsStandaardDb("Sales"))
    End Sub

    <Fact>
    Public Sub SqlServerListsGiveTheRegistryNamesAndOnlyThemWhenExtraOnly()
        ' The first key on the path that does not exist yet is removed afterwards.
        Dim created As String = Nothing
        For Each path As String In {"Software\FendaVel", "Software\FendaVel\v7", KeyAdministraties}
            ' Only the first missing level is recorded. Deleting that one tree removes everything
            ' the test created and leaves keys that existed before.
            If created Is Nothing AndAlso Registry.LocalMachine.OpenSubKey(path) Is Nothing Then created = path
        Next
        ' CreateSubKey creates any missing levels and opens the key writable. Writing under
        ' LocalMachine needs the rights to do so.
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(KeyAdministraties)
        Try
            key.SetValue("SQLServerNamesExtra", "srv1;;srv2\inst ; ")
            key.SetValue("SQLServerNamesExtraOnly", "1")
            Dim db As New clsMtdDatabase
            ' Trace: "srv1;;srv2\inst ; " splits into "srv1", "", "srv2\inst " and " ". The empty
            ' and blank entries are dropped, the rest are upper-cased and joined with ";", and the
            ' trailing space inside an entry survives.
            Assert.Equal("SRV1;SRV2\INST ", db.mtdSqlServerList())
            Assert.Equal("SRV1;SRV2\INST ", db.mtdSqlServerListMyComputer())
            ' Without ExtraOnly the network is searched: Mono's SqlDataSourceEnumerator does not
            ' implement that.
            key.SetValue("SQLServerNamesExtraOnly", "0")
            Assert.Throws(Of NotImplementedException)(Function() db.mtdSqlServerList())
            Assert.Throws(Of NotImplementedException)(Function() db.mtdSqlServerListMyComputer())
        Finally
            key.DeleteValue("SQLServerNamesExtra", False)
            key.DeleteValue("SQLServerNamesExtraOnly", False)
            key.Close()
            ' DeleteSubKeyTree with False does not throw when the key is already gone.
            If created IsNot Nothing Then Registry.LocalMachine.DeleteSubKeyTree(created, False)
        End Try
    End Sub

End Class
