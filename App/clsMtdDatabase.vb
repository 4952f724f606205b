''' <summary>
''' Finds which databases a SQL Server login is mapped to and builds semicolon-separated lists of
''' SQL Server names. mtdUserExists calls the private reader helper, which connects to master and
''' runs sp_helplogins. It then folds each returned database name into a combination of
''' enmDbUserExists bits. Both server-list functions start from extra names stored in the local
''' machine registry and return those alone when SQLServerNamesExtraOnly is nonzero. Otherwise they
''' append instances found by network enumeration as server or server\instance entries.
''' </summary>
<ComClass(clsMtdDatabase.conMtdDatabaseIdClass, clsMtdDatabase.conMtdDatabaseInterface)> _
Public Class clsMtdDatabase

#Region "Constants en variabelen"

    ' object voor com plug in
    Friend Const conMtdDatabaseIdClass As String = "E6AADB71-741E-4256-9608-964C37399E46"
    Friend Const conMtdDatabaseInterface As String = "F8B91344-CCCD-4293-8508-C584670996FA"

    ''' <summary>
    ''' Bit flags combined with Or in mtdUserExists. A result of 0 means no mapping was found. A
    ''' result of 7 means the login is mapped in the current database, in master and in at least one
    ''' non-standard database.
    ''' </summary>
    Enum enmDbUserExists As Byte
        encDbUserExistsInCurrentDB = 1
        encDbUserExistsInOtherDB = 2
        encDbUserExistsInMaster = 4
    End Enum

#End Region

#Region "Functies class Cbs instellingen"

    ''' <summary>
    ''' Nothing here catches exceptions, so a failed connection or procedure call reaches the
    ''' caller. Database names are compared case-insensitively, and rows are read until all three
    ''' bits are set.
    ''' </summary>
    Function mtdUserExists(ByVal parSQLServerName As String, _
                             ByVal parSQLCurrentDB As String, _
                              ByVal parSQLServerAuthentication As Boolean, _
                              ByVal parSQLLoginUserName As String, _
                             ByVal parSQLLoginPassword As String, _
                            ByVal parSQLUserNameToCheck As String) As enmDbUserExists

        Const cntDbStoredProcNameGetListOfLogins As String = _
            "sp_helplogins"
        Const cntDbFieldToRetrieve As String = "DBName"
        Dim sdrLogins As SqlClient.SqlDataReader
        Dim intUserCount As Integer
        Dim intUserCounter As Integer
        Dim strDbCheckName As String
        Dim enmdbExists As enmDbUserExists
        Dim strCurrentDB As String
        Dim arrUsers() As String = Nothing

        strCurrentDB = parSQLCurrentDB

        ' The parameter name and login name go to the seven-argument overload, so sp_helplogins is
        ' limited to logins matching parSQLUserNameToCheck.
        sdrLogins = mtdDataReaderStoredProcedureExecute(parSQLServerName, _
          parSQLServerAuthentication, _
          parSQLLoginUserName, _
         parSQLLoginPassword, _
        cntDbStoredProcNameGetListOfLogins, _
        "@LoginNamePattern", _
        parSQLUserNameToCheck)

        'Next result bevat de waardes
        sdrLogins.NextResult()

        ' Each row of this result set holds one login-to-database mapping, so a database can
        ' appear more than once. Repeats only set the same bit again.
        While sdrLogins.Read
            clsMtdArray.mtdArrayItemAdd(arrUsers, sdrLogins.GetString( _
              sdrLogins.GetOrdinal(cntDbFieldToRetrieve)))
        End While

        ' Without any rows the array stays Nothing and the result is 0, with no flags set.
        If Not arrUsers Is Nothing Then
            intUserCount = arrUsers.GetUpperBound(0)
        Else
            Return 0
        End If

        ' Example with current database Sales and rows master, Sales, tempdb: master sets 4, Sales
        ' sets 1, and tempdb is a standard database and sets nothing, giving 5. The
        ' current-database test comes first, so when the current database is master that row sets
        ' 1 rather than 4.
        For intUserCounter = 0 To intUserCount
            strDbCheckName = CStr(arrUsers.GetValue(intUserCounter))
            If Not strDbCheckName Is Nothing Then
                'controleer of gebruiker de juiste toegangsrechten heeft
                If LCase(strDbCheckName) = LCase(strCurrentDB) Then
                    enmdbExists = enmdbExists Or clsMtdDatabase.enmDbUserExists.encDbUserExistsInCurrentDB
                ElseIf LCase(strDbCheckName) = LCase("master") Then
                    enmdbExists = enmdbExists Or clsMtdDatabase.enmDbUserExists.encDbUserExistsInMaster
                ElseIf Not mtdDbSqlDatabaseIsStandaardDb(strDbCheckName) Then
                    enmdbExists = enmdbExists Or clsMtdDatabase.enmDbUserExists.encDbUserExistsInOtherDB
                End If

                ' Once the value is 7 no later row can change it, so the scan stops.
                If enmdbExists = (clsMtdDatabase.enmDbUserExists.encDbUserExistsInOtherDB Or _
                  clsMtdDatabase.enmDbUserExists.encDbUserExistsInCurrentDB Or _
                  clsMtdDatabase.enmDbUserExists.encDbUserExistsInMaster) Then
                    Exit For
                End If
            End If
        Next intUserCounter

        Return enmdbExists

    End Function

    ''' <summary>
    ''' Passes an empty parameter name, so the full overload adds no parameter and its last argument
    ''' is ignored.
    ''' </summary>
    Private Function mtdDataReaderStoredProcedureExecute(ByVal parSQLServerName As String, _
    ByVal parSQLServerAuthentication As Boolean, _
    ByVal parSQLLoginUserName As String, _
    ByVal parSQLLoginPassword As String, _
    ByVal parSQLStoredProcedure As String, _
     ByVal parSQLUserNameToCheck As String) As SqlClient.SqlDataReader

        Return mtdDataReaderStoredProcedureExecute(parSQLServerName, _
          parSQLServerAuthentication, _
          parSQLLoginUserName, _
          parSQLLoginPassword, _
          parSQLStoredProcedure, _
          "", _
          parSQLUserNameToCheck)

    End Function

    ''' <summary>
    ''' Always connects to the master database, with a SQL login or Windows integrated security. The
    ''' reader is opened with CloseConnection, so closing the reader also closes the connection.
    ''' Failures in Open or ExecuteReader propagate to the caller.
    ''' </summary>
    Private Function mtdDataReaderStoredProcedureExecute(ByVal parSQLServerName As String, _
        ByVal parSQLServerAuthentication As Boolean, _
    ByVal parSQLLoginUserName As String, _
    ByVal parSQLLoginPassword As String, _
    ByVal parSQLStoredProcedure As String, _
    ByVal parSQLSpParameter As String, _
    ByVal parSQLUserNameCheck As String) As SqlClient.SqlDataReader

        Dim sqlCmdStoredProcCommand As SqlClient.SqlCommand
        Dim sqlCnnCommonConnection As SqlClient.SqlConnection
        Dim strCommonConnectionString As String

        'Set connection string
        If parSQLServerAuthentication Then
            strCommonConnectionString = _
                     " User ID=" & clsMtdStringNet.mtdStringQuoteFormat(parSQLLoginUserName) & _
                     "; Password=" & clsMtdStringNet.mtdStringQuoteFormat(parSQLLoginPassword) & _
                     "; SERVER=" & clsMtdStringNet.mtdStringQuoteFormat(parSQLServerName) & _
                     "; DATABASE=" & clsMtdStringNet.mtdStringQuoteFormat("master") & ";"
        Else
            strCommonConnectionString = _
                    " Trusted_Connection=True; SERVER=" & clsMtdStringNet.mtdStringQuoteFormat(parSQLServerName) & _
                    "; DATABASE=" & clsMtdStringNet.mtdStringQuoteFormat("master") & ";"
        End If

        sqlCnnCommonConnection = _
          New SqlClient.SqlConnection(strCommonConnectionString)

        sqlCmdStoredProcCommand = _
          New SqlClient.SqlCommand(parSQLStoredProcedure, _
            sqlCnnCommonConnection)

        'voeg parameters toe
        If parSQLSpParameter <> "" Then
            sqlCmdStoredProcCommand.Parameters.AddWithValue(parSQLSpParameter, parSQLUserNameCheck)
        End If

        ' StoredProcedure makes the command text be taken as a procedure name rather than as SQL
        ' text.
        sqlCmdStoredProcCommand.CommandType = CommandType.StoredProcedure

        'create data reader by opening database connection
        sqlCnnCommonConnection.Open()
        Return sqlCmdStoredProcCommand.ExecuteReader(CommandBehavior.CloseConnection)

    End Function

    ''' <summary>
    ''' Case-insensitive test against the system databases and the sample databases. mtdUserExists
    ''' uses it to keep these out of the other-database flag.
    ''' </summary>
    Function mtdDbSqlDatabaseIsStandaardDb(ByVal parDataBaseNaam As String) As Boolean

        Select Case UCase(parDataBaseNaam)
            Case "MASTER"
                Return True
            Case "PUBS"
                Return True
            Case "NORTHWIND"
                Return True
            Case "TEMPDB"
                Return True
            Case "MSDB"
                Return True
            Case "MODEL"
                Return True
            Case Else
                Return False
        End Select

    End Function

    ''' <summary>
    ''' Example: registry extras "srvA; ;srvB" become "SRVA;SRVB". With ExtraOnly 0 and an
    ''' enumerated row PC1 with instance SQLEXPRESS, the result is "SRVA;SRVB;PC1\SQLEXPRESS". Names
    ''' are not de-duplicated between the two sources.
    ''' </summary>
    Function mtdSqlServerList() As String

        Dim dtaSqlServer As DataTable
        Dim dtrSqlServerInstance As DataRow
        Dim strServerList As String
        Dim lngRegistryLong As Long

        strServerList = mtdSqlServerNamesExraUitRegister()
        lngRegistryLong = CLng(clsMtdRegistry.mtdRegistryValueGet(clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyLocalMachine, _
            clsMtdConstants.conStringFendaVelPreFolder, _
            "Administraties", _
            "SQLServerNamesExtraOnly", _
            "0"))
        If lngRegistryLong <> 0 Then
            Return strServerList
        End If
        dtaSqlServer = _
            Sql.SqlDataSourceEnumerator.Instance.GetDataSources

        ' Column 0 is the server name and column 1 the instance name, which is empty for a default
        ' instance. Only named instances get the backslash part.
        For Each dtrSqlServerInstance In dtaSqlServer.Rows
            If strServerList.Length > 0 Then
                strServerList = strServerList & ";"
            End If
            strServerList = strServerList & dtrSqlServerInstance.Item(0).ToString
            If dtrSqlServerInstance.Item(1).ToString.Length > 0 Then
                strServerList = strServerList & "\" & dtrSqlServerInstance.Item(1).ToString
            End If
        Next

        Return strServerList

    End Function

    Function mtdSqlServerListMyComputer() As String

        Dim dtaSqlServer As DataTable
        Dim dtrSqlServerInstance As DataRow
        Dim strServerList As String
        Dim lngRegistryLong As Long

        strServerList = mtdSqlServerNamesExraUitRegister()

        lngRegistryLong = CLng(clsMtdRegistry.mtdRegistryValueGet(clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyLocalMachine, _
            clsMtdConstants.conStringFendaVelPreFolder, _
            "Administraties", _
            "SQLServerNamesExtraOnly", _
            "0"))
        If lngRegistryLong <> 0 Then
            Return strServerList
        End If

        dtaSqlServer = _
            Sql.SqlDataSourceEnumerator.Instance.GetDataSources
        For Each dtrSqlServerInstance In dtaSqlServer.Rows
            ' Keeps only instances whose server name equals this computer's name, ignoring case.
            ' Registry extras are kept whatever machine they name.
            If UCase(dtrSqlServerInstance.Item(0).ToString) = UCase(My.Computer.Name) Then
                If strServerList.Length > 0 Then
                    strServerList = strServerList & ";"
                End If
                strServerList = strServerList & dtrSqlServerInstance.Item(0).ToString
                If dtrSqlServerInstance.Item(1).ToString.Length > 0 Then
                    strServerList = strServerList & "\" & dtrSqlServerInstance.Item(1).ToString
                End If
            End If
        Next

        Return strServerList

    End Function

    ''' <summary>
    ''' Upper-cases the semicolon-separated SQLServerNamesExtra value and drops entries that are
    ''' blank after trimming. Kept entries are not trimmed, so " srvB" stays " SRVB". Returns an
    ''' empty string when nothing remains.
    ''' </summary>
    Private Function mtdSqlServerNamesExraUitRegister() As String


        Dim strFromRegistry As String
        Dim strServerName As String
        Dim strReturn As String

        strFromRegistry = clsMtdRegistry.mtdRegistryValueGet(clsMtdRegistry.enmBaseRegistryKey.encBaseRegistryKeyLocalMachine, _
                    clsMtdConstants.conStringFendaVelPreFolder, _
                    "Administraties", _
                    "SQLServerNamesExtra", _
                    "")

        strReturn = ""
        For Each strServerName In strFromRegistry.ToUpper.Split(";"c)
            If Not strServerName.Trim.Length = 0 Then
                If strReturn.Length > 0 Then
                    strReturn = strReturn & ";"
                End If
                strReturn = strReturn & strServerName
            End If
        Next strServerName

        mtdSqlServerNamesExraUitRegister = strReturn

    End Function

#End Region

End Class
