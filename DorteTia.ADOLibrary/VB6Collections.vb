Imports DorteTia.VB6Library

''' <summary>
''' Represents the collection of connection objects in the data environment.
''' </summary>
<VB6Object("DERuntimeObjects.Connections", DefaultMember:="Item")>
Public Class VB6Connections
    Inherits VB6CaseInsensitiveReadOnlyCollection(Of ADOConnection)

    ''' <summary>
    ''' Protected Friend keeps Clear and Add inside this assembly and derived classes. Outside
    ''' callers see only the read-only base collection.
    ''' </summary>
    Protected Friend Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' The name becomes the lookup key. CreateConnection passes the designer's connection name
    ''' here.
    ''' </summary>
    Protected Friend Overloads Sub Add(key As String, item As ADOConnection)
        MyBase.Add(key, item)
    End Sub

End Class

''' <summary>
''' Represents the collection of command objects in the data environment.
''' </summary>
<VB6Object("DERuntimeObjects.Commands", DefaultMember:="Item")>
Public Class VB6Commands
    Inherits VB6CaseInsensitiveReadOnlyCollection(Of ADOCommand)

    Protected Friend Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' The command name becomes the lookup key, and it matches the ADOCommand's own Name
    ''' property.
    ''' </summary>
    Protected Friend Overloads Sub Add(key As String, item As ADOCommand)
        MyBase.Add(key, item)
    End Sub

End Class

''' <summary>
''' Represents the collection of recordset objects in the data environment.
''' </summary>
<VB6Object("DERuntimeObjects.Recordsets", DefaultMember:="Item")>
Public Class VB6Recordsets
    Inherits VB6CaseInsensitiveReadOnlyCollection(Of ADORecordset)

    Protected Friend Overloads Sub Clear()
        MyBase.Clear()
    End Sub

    ''' <summary>
    ''' The key is the name passed to CreateRecordset, which GetDataMember later uses to find
    ''' the result set.
    ''' </summary>
    Protected Friend Overloads Sub Add(key As String, item As ADORecordset)
        MyBase.Add(key, item)
    End Sub

End Class
