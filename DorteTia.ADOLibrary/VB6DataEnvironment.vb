Imports System.ComponentModel
Imports DorteTia.VB6Library

''' <summary>
''' Supports data connections and commands at runtime that you create in the Data Environment Designer at design time. 
''' When you create a connection and commands in the data environment, the code to create and set the connection and commands
''' is automatically added by the Data Environment Designer in a Data Environnement class that inherits from this class.
''' With the methods and properties of the DataEnvironment object, you can manage command execution.
''' </summary>
<VB6Object("DERuntimeObjects.DataEnvironment")>
Public Class VB6DataEnvironment
    Implements IVB6DataEnvironment
    Implements IDisposable

    ''' <summary>
    ''' The three collections are created once with the instance and never replaced, so
    ''' references handed out through the properties stay valid until Dispose empties them.
    ''' </summary>
    Private ReadOnly m_Connections As New VB6Connections
    Private ReadOnly m_Commands As New VB6Commands
    Private ReadOnly m_Recordsets As New VB6Recordsets

    ''' <summary>
    ''' This method is automatically called in a class that inherits from <see cref="VB6DataEnvironment"/> and that
    ''' defines a special Sub DataEnvironment_Initialize_VB6. This method is called after the constructor and after the InitializeComponent.
    ''' </summary>
    Protected Overridable Sub DataEnvironment_Initialize_VB6()
    End Sub

    ''' <summary>
    ''' This method is automatically called in a class that inherits from <see cref="VB6DataEnvironment"/> and that 
    ''' defines a special Sub DataEnvironment_Terminate_VB6. This method is called when the data environment is disposed.
    ''' </summary>
    Protected Overridable Sub DataEnvironment_Terminate_VB6()
    End Sub

    ''' <summary>
    ''' Returns the name of the data environment. This is the typeName.
    ''' </summary>
    Public ReadOnly Property Name As String Implements IVB6DataEnvironment.Name
        Get
            ' This uses the runtime type, so a derived data environment reports its own class
            ' name, not VB6DataEnvironment.
            Return Me.GetType().Name
        End Get
    End Property

    ''' <summary>
    ''' Represents the collection of connection objects in the data environment.
    ''' </summary>
    Public ReadOnly Property Connections As VB6Connections Implements IVB6DataEnvironment.Connections
        Get
            Return m_Connections
        End Get
    End Property

    ''' <summary>
    ''' Represents the collection of command objects in the data environment.
    ''' </summary>
    Public ReadOnly Property Commands As VB6Commands Implements IVB6DataEnvironment.Commands
        Get
            Return m_Commands
        End Get
    End Property

    ''' <summary>
    ''' Represents the collection of recordset objects in the data environment.
    ''' </summary>
    Public ReadOnly Property Recordsets As VB6Recordsets Implements IVB6DataEnvironment.Recordsets
        Get
            Return m_Recordsets
        End Get
    End Property

#Region " IDisposable Support "

    ''' <summary>
    ''' Once set, any later Dispose call does nothing, so result sets and connections are closed
    ''' at most once.
    ''' </summary>
    Private disposedValue As Boolean = False        ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not disposedValue Then
            If disposing Then
                ' Close all open recordsets.
                For Each r As ADORecordset In Recordsets
                    ' State is a bit mask and bit 1 marks open. A result set that is open
                    ' while also doing other work still matches and is closed.
                    If (r.State And ADOObjectStateEnum.adStateOpen) <> 0 Then r.Close()
                Next
                ' Close all opened connections.
                For Each c As ADOConnection In Connections
                    ' Connections are closed only after every result set has been closed, so
                    ' no result set is left open on a closed connection.
                    If (c.State And ADOObjectStateEnum.adStateOpen) <> 0 Then c.Close()
                Next
                ' The collections are emptied only after the close loops, because the loops
                ' enumerate these same collections.
                Recordsets.Clear()
                Connections.Clear()
                Commands.Clear()
                ' Call the sub Class_Terminate of the designer.
                DataEnvironment_Terminate_VB6()
            End If
            ' This is set even when disposing is False, so a later managed Dispose no longer
            ' closes anything.
            Me.disposedValue = True
        End If
    End Sub

    ' Do not change or add Overridable to these methods.
    ' Put cleanup code in Dispose(disposing As Boolean).
    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' The object is already cleaned up, so the finalizer does not need to run.
        GC.SuppressFinalize(Me)
    End Sub

#End Region

#Region " Hidden Object Property "

    <Browsable(False)>
    <DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    <Obsolete("The Object property isn't supported. This replacement property returns a reference to the control itself.")>
    <VB6Annotation(WarningID:=VB6WarningID.ReturningTheControlItself)>
    Public ReadOnly Property [Object] As Object
        Get
            Return Me
        End Get
    End Property
#End Region

#Region " Command/CreateConnection/CreateCommand/CreateParameter/... functions "

    ''' <summary>
    ''' Executes the command.
    ''' </summary>
    Protected Overridable Sub ExecuteCommand(command As ADOCommand, connection As ADOConnection)
        ' A state of 0 means closed. A connection in any other state is reused as is, and a
        ' closed one is opened with its stored connection string.
        If connection.State = ADOObjectStateEnum.adStateClosed Then connection.Open(Nothing, Nothing, Nothing, -1)
        ' The connection is assigned on every run, so the same command can run against
        ' different connections.
        command.ActiveConnection = connection
        command.Execute(Nothing, Nothing, -1)
    End Sub

    ''' <summary>
    ''' Executes the command and set the command's results in the recordset provided.
    ''' </summary>
    Protected Overridable Sub ExecuteCommand(command As ADOCommand, connection As ADOConnection, recordset As ADORecordset)
        If connection.State = ADOObjectStateEnum.adStateClosed Then connection.Open(Nothing, Nothing, Nothing, -1)
        ' Any non-zero state closes the result set first, so it can be opened again with the
        ' new results and the previous rows are dropped.
        If recordset.State <> ADOObjectStateEnum.adStateClosed Then recordset.Close()
        command.ActiveConnection = connection
        recordset.Open(command, Nothing, ADOCursorTypeEnum.adOpenUnspecified, ADOLockTypeEnum.adLockUnspecified, -1)
    End Sub

    ''' <summary>
    ''' Creates a new instance of a Connection object.
    ''' </summary>
    Protected Function CreateConnection(name As String, connectionString As String) As ADOConnection
        ' The connection is only created and registered here. ExecuteCommand opens it on first
        ' use.
        Dim connection As New ADOConnection
        ' Set the connectionstring.
        connection.ConnectionString = connectionString
        ' Add the name of the connection in the Connections collection.
        Connections.Add(name, connection)
        Return connection
    End Function

    ''' <summary>
    ''' Creates a new instance of a Command object.
    ''' </summary>
    Protected Function CreateCommand(name As String, commandText As String, commandType As Integer,
                                 Optional commandTimeout As Integer = -1, Optional prepared As Boolean = Nothing) As ADOCommand
        ' An argument of -1 means "not given" and leaves the command's own default in place.
        Dim command As New ADOCommand()
        ' Set the properties of the Command object.
        command.Name = name
        ' Set the text of the DB-Command.
        command.CommandText = commandText
        ' Set the type of the command.
        command.CommandType = CType(commandType, ADOCommandTypeEnum)
        ' Set the timeout for the execution of the command.
        If commandTimeout <> -1 Then command.CommandTimeout = commandTimeout
        ' Set whether the command is to be prepared.
        command.Prepared = prepared
        ' Add the name of the command in the Commands collection.
        Commands.Add(name, command)
        Return command
    End Function

    ''' <summary>
    ''' Returns a new instance of a VB6Recordset object.
    ''' </summary>
    Protected Function CreateRecordset(name As String, command As ADOCommand, Optional cursorLocation As Integer = -1,
                                       Optional lockType As Integer = -1, Optional maxRecords As Integer = -1,
                                       Optional cacheSize As Integer = -1) As ADORecordset
        ' The result set is only configured here, with the command as its source.
        ' ExecuteCommand opens it later. Each optional argument equal to -1 is skipped.
        Dim recordset As New ADORecordset()
        ' Set the command source.
        recordset.Source = command
        ' Set the optionally properties of the recordset.
        If cursorLocation <> -1 Then recordset.CursorLocation = CType(cursorLocation, ADOCursorLocationEnum)
        If lockType <> -1 Then recordset.LockType = CType(lockType, ADOLockTypeEnum)
        If maxRecords <> -1 Then recordset.MaxRecords = maxRecords
        If cacheSize <> -1 Then recordset.CacheSize = cacheSize
        Recordsets.Add(name, recordset)
        Return recordset
    End Function

    ''' <summary>
    ''' Creates a new instance of a Parameter object.
    ''' </summary>
    Protected Function CreateParameter(command As ADOCommand, name As String, Optional dataType As Integer = -1,
                                       Optional direction As Integer = -1, Optional size As Integer = -1,
                                       Optional precision As Integer = -1, Optional numericScale As Integer = -1) As ADOParameter
        ' The parameter starts with empty type, input direction and size 0. Each later
        ' argument that is not -1 replaces one of these values.
        Dim parameter As ADOParameter = command.CreateParameter(name, ADODataTypeEnum.adEmpty, ADOParameterDirectionEnum.adParamInput, 0, Nothing)
        If dataType <> -1 Then parameter.Type = CType(dataType, ADODataTypeEnum)
        If direction <> -1 Then parameter.Direction = CType(direction, ADOParameterDirectionEnum)
        If size <> -1 Then parameter.Size = size
        ' CByte throws OverflowException for values outside 0 to 255, including negatives
        ' other than -1. The same applies to numericScale.
        If precision <> -1 Then parameter.Precision = CByte(precision)
        If numericScale <> -1 Then parameter.NumericScale = CByte(numericScale)
        ' Parameters are appended in call order, so their position in the command follows the
        ' order of the CreateParameter calls.
        command.Parameters.Append(parameter)
        Return parameter
    End Function

#End Region

    ''' <summary>
    ''' Returns a recordset from the Recordsets collection.
    ''' </summary>
    Public Function GetDataMember(dataMember As String) As Object Implements IVB6DataEnvironment.GetDataMember
        ' The lookup goes through the collection's default Item member, using the data member
        ' name as the key.
        Return Recordsets(dataMember)
    End Function

End Class
