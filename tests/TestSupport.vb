''' <summary>
''' What several test classes share: the SQL Server stand-in that build.sh starts
''' (stubs/SqlServer, on SQLSERVER_PORT) with its sa login, new object names, and the ADO error
''' number that an action raises.
''' </summary>
Friend Module TestSupport

    Friend ReadOnly StandInServer As String = "127.0.0.1," & If(Environment.GetEnvironmentVariable("SQLSERVER_PORT"), "14330")
    Friend ReadOnly SaPassword As String = If(Environment.GetEnvironmentVariable("SQLSERVER_SA_PASSWORD"), "StandIn#1")
    Friend ReadOnly SaConnectionString As String = "Server=" & StandInServer & ";User ID=sa;Password=" & SaPassword

    Friend Function NewName(ByVal prefix As String) As String
        Return prefix & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    Friend Function ErrorNumberOf(ByVal action As Action) As Integer
        Err.Clear()
        Try
            action()
        Catch ex As Exception
            Return Err.Number
        End Try
        Return 0
    End Function

End Module
