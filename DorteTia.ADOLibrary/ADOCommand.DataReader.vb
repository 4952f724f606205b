Imports System.Data.Common

Partial Public Class ADOCommand

    ''' <summary>
    ''' Runs the command and returns its reader. CommandText is first turned into the inner
    ''' command; a name that was guessed to be a table and fails is tried once more as a stored
    ''' procedure.
    ''' </summary>
    Friend Function CreateDataReader(ByVal behavior As CommandBehavior) As DbDataReader
        PrepareInnerCommand()
        EnsureTransaction()
        Try
            Return Command.ExecuteReader(behavior)
        Catch ex As DbException When Me.CommandType = ADOCommandTypeEnum.adCmdUnknown AndAlso
                Command.CommandType = System.Data.CommandType.Text AndAlso Not ADOHelpers.reSpace.IsMatch(Me.CommandText)
            PrepareInnerCommand(True)
            Return Command.ExecuteReader(behavior)
        End Try
    End Function

End Class
