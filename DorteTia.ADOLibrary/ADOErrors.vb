Imports DorteTia.VB6Library
Imports DB = System.Data
Imports OleDb = System.Data.OleDb
Imports SqlClient = System.Data.SqlClient

''' <summary>
''' Contains all of the Error objects created in response to a single event involving the provider. 
''' </summary>
''' <remarks></remarks>
<System.ComponentModel.DefaultProperty("Item")> _
<System.Runtime.InteropServices.ProgId("ADOLibrary.Errors")> _
<VB6ObjectAttribute("ADODB.Errors")> _
Public Class ADOErrors
    Implements System.Collections.IEnumerable
    Private ReadOnly Parent As ADOConnection
    ''' <summary>
    ''' Backed by a Visual Basic Collection, which is 1-based. Item shifts 0-based indexes, while
    ''' RemoveAt and the Remove call in AddDatabaseError use 1-based positions directly.
    ''' </summary>
    Private Collection As New Collection

    Friend Sub New(ByVal parent As ADOConnection)
        Me.Parent = parent
    End Sub

    Friend Function Add(ByVal number As Integer, Optional ByVal description As String = "", Optional ByVal source As String = "") As ADOError
        Dim err As New ADOError(number, description, source)
        Collection.Add(err)
        Return err
    End Function

    ''' <summary>
    ''' Indicates the number of errors in the Errors collection. 
    ''' </summary>
    ''' <remarks></remarks>
    Public ReadOnly Property Count() As Integer
        Get
            Return Collection.Count
        End Get
    End Property

    ''' <summary>
    ''' A numerically indexed collection of error objects. The index for the first object is 0. 
    ''' </summary>
    ''' <param name="index"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.InteropServices.DispId(0)> _
    Default Public ReadOnly Property Item(ByVal index As Object) As ADOError
        Get
            index = ADOHelpers.GetRealValue(index)
            ' Byte, Short and Integer indexes are taken as 0-based and shifted by one, so Item(0)
            ' reads Collection(1). Any other index type, such as a key string, reaches the
            ' Collection unchanged.
            If TypeOf index Is Byte OrElse TypeOf index Is Short OrElse TypeOf index Is Integer Then index = CInt(index) + 1
            Return DirectCast(Collection(index), ADOError)
        End Get
    End Property

    ''' <summary>
    ''' Removes all of the Error objects from the collection. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Clear()
        Collection.Clear()
    End Sub

    ''' <summary>
    ''' Updates the Errors collection by retrieving appropriate Error objects. 
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Refresh()
        'Intentionally blank
    End Sub

    ''' <summary>
    ''' index is a 1-based Collection position, not the 0-based position Item uses.
    ''' </summary>
    Friend Sub RemoveAt(ByVal index As Integer)
        Collection.Remove(index)
    End Sub

    ''' <summary>
    ''' Appends one entry per provider error without clearing earlier entries. Any exception other
    ''' than the three provider types raises ArgumentException.
    ''' </summary>
    Friend Sub FillFromDBException(ByVal ex As Exception)
        If TypeOf ex Is OleDb.OleDbException Then
            For Each err As OleDb.OleDbError In DirectCast(ex, OleDb.OleDbException).Errors
                AddDatabaseError(ex, err.Message, err.Source, err.NativeError)
            Next
        ElseIf TypeOf ex Is SqlClient.SqlException Then
            For Each err As SqlClient.SqlError In DirectCast(ex, SqlClient.SqlException).Errors
                ' SqlError has no NativeError, so its Number fills that slot.
                AddDatabaseError(ex, err.Message, err.Source, err.Number)
            Next
        ElseIf TypeOf ex Is System.Data.Odbc.OdbcException Then
            For Each err As System.Data.Odbc.OdbcError In DirectCast(ex, System.Data.Odbc.OdbcException).Errors
                AddDatabaseError(ex, err.Message, err.Source, err.NativeError)
            Next
        Else
            Throw New ArgumentException("Unsupported exception type")
        End If
    End Sub

    Friend Function AddDatabaseError(ByVal ex As Exception, ByVal description As String, ByVal source As String, ByVal nativeError As Integer) As ADOError
        Dim errorNumber As Integer = DBMessageToErrorNumber(description)

        Dim err As New ADOError(errorNumber, description, source)
        err.NativeError = nativeError

        ' Keeps an entry with native error 3261 at the end. For example, [A(3261)] plus a new
        ' B(50) becomes [B, A]. If B also has 3261, A is dropped and only B remains. Item(Count -
        ' 1) and Remove(Count) both address the last entry because of the index shift.
        If Count > 0 AndAlso Item(Count - 1).NativeError = 3261 Then
            'Exception message contains more then one error and the first one in ADOBadDataForTypeException
            'Errors collection must contain ADOException.NumberBadDataForType and this exception
            'Remove last ADOBadDataForTypeException from Errors collection and add it as the last item
            Dim lastErr As ADOError = Item(Count - 1)
            Collection.Remove(Count)
            Collection.Add(err)
            If nativeError <> 3261 Then
                Collection.Add(lastErr)
            End If
        Else
            Collection.Add(err)
        End If

        Return err
    End Function

    ''' <summary>
    ''' Maps provider message text to an error number. Text matching neither check gets the final
    ''' return value.
    ''' </summary>
    Private Function DBMessageToErrorNumber(ByVal msg As String) As Integer
        If msg.StartsWith("Concurrency violation:") Then
            Return -2147217864
        End If
        If msg.Contains("The UPDATE statement conflicted with the FOREIGN KEY constraint") Then
            Return -2147217873
        End If
        Return -2147217900
    End Function

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements System.Collections.IEnumerable.GetEnumerator
        Return Collection.GetEnumerator()
    End Function

    Public Shared Widening Operator CType(ByVal var As VB6Variant) As ADOErrors
        Return VB6Variant.ConvertToType(Of ADOErrors)(var)
    End Operator

    Public Shared Widening Operator CType(ByVal obj As ADOErrors) As VB6Variant
        Return VB6Variant.ConvertFromType(Of ADOErrors)(obj)
    End Operator

End Class
