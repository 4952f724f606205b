' Provides the shared plumbing for ADO-style wrapper objects: a collection base that holds items
' in order and, optionally, by name; an element base that carries a library kind, a lazily built
' property set, disposal and an optional synchronizing object; and an error helper that raises
' numbered errors with built-in descriptions. Collection lookups go through EvalItemIndex or the
' Item overloads, and every failed lookup ends in ADOException.WrongCollectionIndex.
' ADOException.Raise calls Err.Raise, which throws, so the statements after each raising call
' never run. ADOElementBase pairs CreateNetObject, which registers event handlers, with Dispose,
' which unregisters them.
Imports System
Imports System.Collections.Generic

''' <summary>
''' Keeps items in a List for ordinal access and enumeration, plus an optional Hashtable from name
''' to item; the two must be changed together through Add, Remove, Clear and ChangeName so that
''' every named item is also in the list.
''' </summary>
Public Class ADOCollection(Of T As Class)
    Implements IEnumerable(Of T)

    Protected ReadOnly Items As New List(Of T)
    ''' <summary>
    ''' Stays Nothing when the parameterless constructor is used, which makes the collection
    ''' ordinal-only: string lookups then always fail and Add ignores the name.
    ''' </summary>
    Protected ReadOnly ItemDict As Hashtable

    Protected Friend Sub New()

    End Sub

    ''' <summary>
    ''' With caseInsensitive True, "Name" and "NAME" resolve to the same entry, so Add raises 3367
    ''' for either once the other is present.
    ''' </summary>
    Protected Friend Sub New(caseInsensitive As Boolean)
        If Not caseInsensitive Then
            ItemDict = New Hashtable
        Else
            ItemDict = Specialized.CollectionsUtil.CreateCaseInsensitiveHashtable()
        End If
    End Sub

    ''' <summary>
    ''' Resolves a position from an integer ordinal, a name, or the item itself, returning -1 when
    ''' nothing matches and throwIfNotFound is False. Only Integer, Short and Byte count as ordinals
    ''' here, so a Long or Double falls through to the not-found path.
    ''' </summary>
    Protected Overridable Function EvalItemIndex(nameOrIndex As Object, throwIfNotFound As Boolean) As Integer
        ' Unwraps the argument first, so a wrapped value is classified by what it holds rather
        ' than by the wrapper's type.
        nameOrIndex = ADOHelpers.GetRealValue(nameOrIndex)

        If TypeOf nameOrIndex Is Integer OrElse TypeOf nameOrIndex Is Short OrElse TypeOf nameOrIndex Is Byte Then
            Dim idx As Integer = nameOrIndex
            If idx >= 0 AndAlso idx < Items.Count Then Return idx
        ElseIf TypeOf nameOrIndex Is String Then
            Dim itemName As String = nameOrIndex
            ' A name maps to an item, not a position, so the item is then found in the list by
            ' reference; the scan costs one pass over Count items.
            If ItemDict IsNot Nothing AndAlso ItemDict.ContainsKey(itemName) Then
                Dim item As T = ItemDict(itemName)
                For i As Integer = 0 To Count - 1
                    If item Is Me(i) Then Return i
                Next
            End If
        ElseIf TypeOf nameOrIndex Is T Then
            Dim item As T = nameOrIndex
            For i As Integer = 0 To Count - 1
                If item Is Me(i) Then Return i
            Next
        End If

        If throwIfNotFound Then
            ADOException.WrongCollectionIndex()
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Finds a name by scanning the dictionary for the entry whose value is this exact item, a
    ''' linear pass over every entry.
    ''' </summary>
    Protected Overridable Function EvalItemKey(item As T, throwIfNotFound As Boolean) As String
        If ItemDict IsNot Nothing Then
            For Each entry As DictionaryEntry In ItemDict
                If entry.Value Is item Then Return entry.Key.ToString()
            Next
        End If
        ADOException.WrongArgument()
        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the dictionary before touching the list, so a duplicate name raises 3367 with both
    ''' structures unchanged.
    ''' </summary>
    Friend Function Add(item As T, name As String) As T
        If ItemDict IsNot Nothing Then
            If ItemDict.Contains(name) Then ADOException.AlreadyInCollection()
            ItemDict.Add(name, item)
        End If
        Items.Add(item)
        Return item
    End Function

    ''' <summary>
    ''' Takes a name, an ordinal or the item. A name argument is reused directly as the dictionary
    ''' key; for an ordinal or item the key is recovered with EvalItemKey after the list removal.
    ''' </summary>
    Friend Sub Remove(nameOrindex As Object)
        Dim index = EvalItemIndex(nameOrindex, True)
        ' Captured before RemoveAt because the index no longer points at this item afterwards.
        Dim item As T = Me(index)
        Items.RemoveAt(index)
        If ItemDict IsNot Nothing Then
            Dim name As String = TryCast(nameOrindex, String)
            If name Is Nothing Then name = EvalItemKey(item, True)
            ItemDict.Remove(name)
        End If
    End Sub

    Friend Sub Clear()
        Items.Clear()
        If ItemDict IsNot Nothing Then ItemDict.Clear()
    End Sub

    ''' <summary>
    ''' Does nothing when the collection has no dictionary or oldName is not present. Because
    ''' newName may already belong to the same item, renaming "a" to "A" in a case-insensitive
    ''' collection passes the check, removes "a" and re-adds the item under "A".
    ''' </summary>
    Friend Sub ChangeName(item As T, oldName As String, newName As String)
        If ItemDict IsNot Nothing AndAlso ItemDict.Contains(oldName) Then
            ' A name that another item holds raises 3367 before either key changes.
            If ItemDict.Contains(newName) AndAlso ItemDict(newName) IsNot item Then ADOException.AlreadyInCollection()
            ItemDict.Remove(oldName)
            ItemDict.Add(newName, item)
        End If
    End Sub

    Public Overridable ReadOnly Property Count As Integer
        Get
            Return Items.Count
        End Get
    End Property

    ''' <summary>
    ''' DispId 0 makes this the default member for late-bound callers, so coll("x") and coll(2)
    ''' route here.
    ''' </summary>
    <System.Runtime.InteropServices.DispId(0)>
    Default Public Overridable ReadOnly Property Item(index As Object) As T
        Get
            ' Strings are tested before IsNumeric so that a name such as "12" is looked up as a
            ' name, not as ordinal 12.
            index = ADOHelpers.GetRealValue(index)
            If TypeOf index Is String Then
                Return Me(CStr(index))
            ElseIf IsNumeric(index) Then
                Return Me(CInt(index))
            End If

            ADOException.WrongCollectionIndex()
            ' Unreachable because the raise throws; it only gives the getter a return path.
            Return Nothing
        End Get
    End Property

    Default Friend Overridable ReadOnly Property Item(index As Integer) As T
        Get
            If index >= 0 AndAlso index < Items.Count Then Return Items(index)

            ADOException.WrongCollectionIndex()
            Return Nothing
        End Get
    End Property

    Default Friend Overridable ReadOnly Property Item(index As String) As T
        Get
            ' Missing names raise 3265 instead of returning Nothing, so callers that want a soft
            ' lookup use EvalItemIndex with throwIfNotFound False.
            If ItemDict IsNot Nothing AndAlso ItemDict.ContainsKey(index) Then Return CType(ItemDict(index), T)

            ADOException.WrongCollectionIndex()
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' Enumerates the list, so order is insertion order, not dictionary order.
    ''' </summary>
    Public Overridable Function GetEnumerator() As IEnumerator(Of T) Implements IEnumerable(Of T).GetEnumerator
        Return Items.GetEnumerator
    End Function

    Private Function IEnumerable_GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
        Return GetEnumerator()
    End Function

End Class

''' <summary>
''' Base for all wrapper elements: each instance gets an ID from a shared counter, a validated
''' LibraryKind, a Properties set built on first access, and a Dispose sequence that unhooks events
''' before derived cleanup.
''' </summary>
<Serializable>
Public Class ADOElementBase : Implements IDisposable

    Private m_LibraryKind As ADOLibraryKind = ADOLibraryKind.Unknown
    Protected m_Properties As ADOProperties
    ''' <summary>
    ''' Set only after the derived Dispose(True) returns, so a second Dispose call is ignored.
    ''' </summary>
    Protected Friend hasBeenDisposed As Boolean
    ''' <summary>
    ''' Excluded from serialization, while the field initializer copies the ADOConfig default into
    ''' each new instance.
    ''' </summary>
    <NonSerialized>
    Private m_SynchronizingObject As Global.System.ComponentModel.ISynchronizeInvoke = ADOConfig.SynchronizingObject
    ''' <summary>
    ''' Shared counter is incremented without locking, so IDs are unique only when elements are
    ''' constructed from one thread at a time.
    ''' </summary>
    Friend ID As Integer
    Friend Shared LastID As Integer = 0


    Public Property LibraryKind As ADOLibraryKind
        Get
            Return m_LibraryKind
        End Get
        Protected Set
            ' Validation runs before the field is written, so a rejected value leaves the previous
            ' kind in place.
            ADOHelpers.CheckLibraryKindValue(Value)
            m_LibraryKind = Value
        End Set
    End Property

    Public Property Properties As ADOProperties
        Get
            ' Built on first read with Me as owner; an assignment through the Friend setter
            ' replaces it without this path running.
            If m_Properties Is Nothing Then m_Properties = New ADOProperties(Me, False)
            Return m_Properties
        End Get
        Friend Set
            m_Properties = Value
        End Set
    End Property

    ''' <summary>
    ''' Empty hook; derived elements override it to fill the given property set.
    ''' </summary>
    Protected Friend Overridable Sub RefreshProperties(properties As ADOProperties)
    End Sub

    ''' <summary>
    ''' Sets LibraryKind through the validating setter and only then registers handlers, so handlers
    ''' are never attached for a rejected kind.
    ''' </summary>
    Protected Overridable Sub CreateNetObject(libraryKind As ADOLibraryKind)
        Me.LibraryKind = libraryKind
        SetEventHandlers(True)
    End Sub

    Protected Overridable Sub SetEventHandlers(register As Boolean)
    End Sub

    ''' <summary>
    ''' Reads the Provider attribute of the connection string and narrows libraryKind to a matching
    ''' client. Example: Provider=SQLOLEDB.1 is lowercased to "sqloledb.1", matches the first prefix
    ''' and selects SqlClient. Both arguments are ByRef; connectionString comes back with Nothing
    ''' replaced by FixNullString's result.
    ''' </summary>
    Protected Sub SetLibraryKind(ByRef libraryKind As ADOLibraryKind, ByRef connectionString As String)
        connectionString = ADOHelpers.FixNullString(connectionString)
        Dim provider As String = ADOHelpers.FixNullString(ADOHelpers.GetAttribute(connectionString, "Provider", Nothing)).ToLower
        ' With no Provider attribute, libraryKind is returned unchanged.
        If provider.Length = 0 Then Return
        If (libraryKind Or ADOLibraryKind.SqlClient) <> 0 AndAlso
                provider.StartsWith("sqloledb") Then
            libraryKind = ADOLibraryKind.SqlClient
        ElseIf (libraryKind Or ADOLibraryKind.OracleClient) <> 0 AndAlso
                provider.StartsWith("oraoledb") Then
            libraryKind = ADOLibraryKind.OracleClient
        ElseIf (libraryKind Or ADOLibraryKind.OleDb) <> 0 Then
            libraryKind = ADOLibraryKind.OleDb
        End If
    End Sub

    ''' <summary>
    ''' Order matters: handlers are removed before derived cleanup so no event reaches a
    ''' half-disposed object, and finalization is suppressed last.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If hasBeenDisposed Then Return

        SetEventHandlers(False)
        Dispose(True)
        hasBeenDisposed = True
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
    End Sub

    Public Property SynchronizingObject() As Global.System.ComponentModel.ISynchronizeInvoke
        Get
            Return m_SynchronizingObject
        End Get
        Set(value As Global.System.ComponentModel.ISynchronizeInvoke)
            m_SynchronizingObject = value
        End Set
    End Property

    ''' <summary>
    ''' True only when an object is set and reports that the calling thread needs marshaling;
    ''' otherwise work runs on the current thread.
    ''' </summary>
    Protected Function UseSynchronizingObject() As Boolean
        If SynchronizingObject Is Nothing OrElse Not SynchronizingObject.InvokeRequired Then Return False
        Return True
    End Function

    ''' <summary>
    ''' ID starts at zero, so after the increment it equals the new LastID: the first element gets
    ''' 1, the second 2.
    ''' </summary>
    Protected Sub New()
        LastID += 1
        ID += LastID
    End Sub

End Class

''' <summary>
''' Maps error numbers to descriptions and raises them through Err.Raise; the helpers at the end
''' throw NotSupportedException or Exception instead and so bypass LastException.
''' </summary>
Friend Class ADOException

    Public Shared Property LastException As Exception   ' Used to keep a reference to the last raised exception

    ''' <summary>
    ''' An explicit description wins over the built-in text. LastException is overwritten on every
    ''' call, set to Nothing when no exception is passed, so it reflects only the latest raise.
    ''' </summary>
    Public Shared Sub Raise(number As Integer, Optional description As String = Nothing, Optional exception As Exception = Nothing)
        description = GetDescription(number, description)
        LastException = exception
        Err.Raise(number, Nothing, description)
    End Sub


    ''' <summary>
    ''' Returns the caller's text when it is non-empty; for a number not listed, the input
    ''' description comes back unchanged.
    ''' </summary>
    Public Shared Function GetDescription(number As Integer, Optional description As String = Nothing) As String
        If Not String.IsNullOrEmpty(description) Then Return description

        Select Case number
            Case 11 : description = "Type mismatch"
            Case 58 : description = "File already exists"
            Case 424 : description = "Object required"
            Case 3001 : description = "Arguments are of the wrong type, are out of acceptable range, or are in conflict with one another." ' ADO
            Case 3004 : description = "Write to file failed." ' ADO
            Case 3021 : description = "Either BOF or EOF is True, or the current record has been deleted. Requested operation requires a current record."
            Case 3219 : description = "Operation is not allowed in this context."
            Case 3251 : description = "Current Recordset doesn't support updating. This may be a limitation of the provider, or the selected locktype"
            Case 3265 : description = "Item cannot found in the collection corresponding to the requested name or ordinal."
            Case 3367 : description = "Object is already in collection. Cannot append."
            Case 3704 : description = "Operation is not allowed when then object is closed." ' ADO
            Case 3705 : description = "Operation is not allowed when then object is open." ' ADO
            Case 3706 : description = "Provider cannot be found. It may not be properly installed." ' ADO
            Case 3707 : description = "Cannot change the ActiveConnection property of a Recordset object which has a Command object as its source."
            Case 3708 : description = "Parameter object is improperly defined. Inconsistent or incomplete information was provided."
            Case 3709 : description = "The connection cannot be used to perform this operation. It is either closed or invalid for this context." ' ADO
            Case 3712 : description = "Operation has been canceled by the user." ' ADO
            Case 3713 : description = "Operation cannot be performed while connecting asynchronously." ' ADO

            Case 3420 : description = "Object is no longer valid."

            ' The {0} placeholder is filled by FileCannotBeFound, not here.
            Case -2147287038 : description = "File {0} cannot be found."
            Case -2147467259 : description = "Property value is invalid. Make sure the value is typed correctly."
            Case -2147217900 : description = "Incorrect syntax near the word DEFAULT."
            Case -2147217887 : description = "Read-only property value was not set."
            Case -2147168242 : description = "You tried to commit or rollback a transaction without first beginning a transaction." ' SQL
            Case -2147168237 : description = "Cannot start more transactions on this session." ' SQL
            Case -2147217908 : description = "Command text was not set for the command object."
            Case -2147217885 : description = "Row handle referred to a deleted row or a row marked for deletion."
            Case -2147217884 : description = "Rowset does not support fetching backward."
            Case -2147217879 : description = "Rowset does not support scrolling backward."
            Case -2147217842 : description = "Operation was canceled."
            Case -2147024773 : description = "The filename, directory name, or volume label syntax is incorrect"

            Case -2146825037 : description = "Object or provider is not capable of performing requested operation."

        End Select
        Return description
    End Function


    Public Shared Sub FileAlreadyExists()
        Raise(58)
    End Sub

    Public Shared Sub TypeMismatch()
        Raise(11)
    End Sub

    Public Shared Sub ObjectRequired()
        Raise(424)
    End Sub

    Public Shared Sub WrongArgument()
        Raise(3001)
    End Sub

    Public Shared Sub WriteToFileFailed()
        Raise(3004)
    End Sub

    Public Shared Sub ObjectIsClosed()
        Raise(3704)
    End Sub

    Public Shared Sub ObjectIsOpen()
        Raise(3705)
    End Sub

    Public Shared Sub ConnectingAsynchronously()
        Raise(3713)
    End Sub

    Public Shared Sub CanceledByUser()
        Raise(3712)
    End Sub


    Public Shared Sub ReadOnlyValueNotSet()
        Raise(-2147217887)
    End Sub

    Public Shared Sub InvalidValue(Optional exception As Exception = Nothing)
        Raise(-2147467259, , exception)
    End Sub

    Public Shared Sub InvalidContext()
        Raise(3219)
    End Sub

    Public Shared Sub InvalidConnection()
        Raise(3709)
    End Sub

    Public Shared Sub WrongCollectionIndex()
        Raise(3265)
    End Sub

    Public Shared Sub NoBackwardFetching()
        Raise(-2147217884)
    End Sub

    Public Shared Sub NoBackwardScrolling()
        Raise(-2147217879)
    End Sub

    ''' <summary>
    ''' Example: fileName "data.xml" yields "File data.xml cannot be found.", raised under
    ''' 1073938434 with that text, so the Select Case lookup is skipped.
    ''' </summary>
    Public Shared Sub FileCannotBeFound(fileName As String)
        Dim description As String = String.Format(GetDescription(-2147287038), fileName)
        Raise(1073938434, description)
    End Sub

    Public Shared Sub UnsupportedFilterAndSort()
        Raise(3251, "Current provider does not support the necessary interfaces for sorting or filtering.")
    End Sub

    Public Shared Sub NoCurrentRecord()
        Raise(3021)
    End Sub

    Public Shared Sub UpdateNotSupported()
        Raise(3251)
    End Sub

    Public Shared Sub BookmarksNotSupported()
        Raise(3251, "Current Recordset does not support bookmarks. This may be a limitation of the provider or of the selected cursortype.")
    End Sub

    Public Shared Sub FetchingBackwardsNotSupported()
        Raise(-2147217884)
    End Sub

    Public Shared Sub CurrentRowIsDeleted()
        Raise(-2147217885)
    End Sub

    Public Shared Sub SessionRequired()
        Raise(3709, "Requested operation requires an OLE DB Session object, which is not supported by the current provider.")
    End Sub

    Public Shared Sub InvalidObject()
        Raise(3420)
    End Sub

    Public Shared Sub InvalidParameter()
        Raise(3708)
    End Sub

    Public Shared Sub AlreadyInCollection()
        Raise(3367)
    End Sub

    Public Shared Sub MissingParameter()
        Raise(-2147217900)
    End Sub

    Public Shared Sub WrongArrayParameterType()
        Raise(-2147217887, "Invalid character value for cast specification.")
    End Sub

    Public Shared Sub CannotChangeActiveConnection()
        Raise(3707)
    End Sub

    Public Shared Sub NonNullableColumn()
        Raise(-2147217887, "Non-nullable column cannot updated to Null.")
    End Sub

    ''' <summary>
    ''' The same message can be raised under a caller-chosen number; the default reuses -2147217887.
    ''' </summary>
    Public Shared Sub MultipleStepOperation(Optional errorCode As Integer = -2147217887)
        Raise(errorCode, "Multiple-step operation generated errors. Check each status value.")
    End Sub

    Public Shared Sub DeletedRow()
        Raise(-2147217885, "Row handle referred to a deleted row or a row marked for deletion.")
    End Sub

    Public Shared Sub OperationWasCanceled()
        Raise(-2147217842)
    End Sub

    Public Shared Sub UpdateConcurrencyError()
        Raise(-2147217864, "Row cannot be located for updating. Some values may have been changed since it was last read.")
    End Sub


    Public Shared Sub UnsupportedServerSideFeature()
        Raise(999, "ADOLibrary doesn't currently support this feature for server-side cursors")
    End Sub

    Public Shared Sub ValueNotAvailable()
        Raise(-2147217887, "Provider cannot determine the value. Possible reasons: the record was just created, the default value for the field was not available, or the user has not set a new value.")
    End Sub

    Public Shared Sub ProviderUnableToPerformOperation()
        Raise(3251, "Object or provider is not capable to perform requested operation.")
    End Sub

    Public Shared Sub ConnectionCantBeClosedWhileInTransaction()
        Raise(3246, "Connection object cannot be explicitly closed while in a transaction.")
    End Sub

    Public Shared Sub RequiresSelectStatement()
        Raise(11, "Source SQL string must be an explicit SELECT command.")
    End Sub

    Public Shared Sub EmptyRowCannotBeInserted()
        Raise(-2147467259, "Empty row cannot be inserted. Row must have at least one column value set.")
    End Sub

    Public Shared Sub RowCannotBeLocatedForUpdating()
        Raise(-2147217864, "Row cannot be located for updating. Some values may have been changed since it was last read.")
    End Sub

    Public Shared Sub ProviderNotCapableOfPerformingRequestedOperation()
        Raise(-2146825037)
    End Sub

    Public Shared Sub IncorrectFilenameSyntax()
        Raise(-2147024773)
    End Sub

    ''' <summary>
    ''' These helpers throw ordinary .NET exceptions, so Err.Number is not one of the codes above
    ''' and LastException is left as it was.
    ''' </summary>
    Public Shared Sub UnsupportedLibraryKind()
        Throw New NotSupportedException("Unsupported ADOLibrary kind")
    End Sub

    Public Shared Sub UnsupportedMember(message As String)
        Throw New NotSupportedException(message)
    End Sub

    Public Shared Sub UnsupportedFilterValue()
        Throw New NotSupportedException("Unsupported filter value")
    End Sub

    Public Shared Sub MissingKeyFields()
        Throw New NotSupportedException("UpdateBatch method requires that fetched fields include key fields.")
    End Sub

    Public Shared Sub MemberNotYetAvailable()
        Throw New Exception("Member not available. Asynchronous operation still progressing.")
    End Sub

    ''' <summary>
    ''' Returns an error object for an error collection instead of throwing.
    ''' </summary>
    Public Shared Function CreateCanceledError() As ADOError
        Return New ADOError(3712, "", "")
    End Function

    Public Shared Function CreateOperationWasCanceledError() As ADOError
        Return New ADOError(-2147217842, "", "")
    End Function


    ''' <summary>
    ''' Fixed message texts describing unsupported members; they are only constants and raise
    ''' nothing themselves.
    ''' </summary>
    Public Const Recordset_MarshalOptions As String = "The MarshalOptions property isn't supported. This replacement property always returns 0-adMarshalAll. Assigning a nonzero value to it throws an exception."
    Public Const Recordset_StayInSync As String = "The StayInSync property isn't supported. This replacement property always returns True. Assigning it a False value throws an exception."
    Public Const Recordset_Index As String = "The Index property isn't supported. This replacement property always returns an empty string. Assigning it a non-empty string throws an exception."
    Public Const Recordset_FetchProgress As String = "The ADORecordset object never raises the FetchProgress event."
    Public Const Recordset_Seek As String = "The Seek method isn't supported. Calls to this method throw a runtime exception."

    Public Const Command_CommandStream As String = "The CommandStream property isn't supported. This replacement property always returns Nothing. Assigning it a non-Nothing value throws an exception."
    Public Const Command_NamedParameters As String = "The NamedParameters property isn't supported. This replacement property always returns False. Assigning True to it throws an exception."
    Public Const Command_Dialect As String = "The Dialect property isn't supported. This replacement property always the GUID corrisponding to Standard SQL dialect, and throws if a different value is assigned."
    Public Const Command_Prepared As String = "The CommandPrepared property isn't supported. This replacement property always returns False. Assigning True to it throws an exception."

    Public Const Field_Status As String = "The Status property isn't supported. This replacement property always returns 0."

    Public Const Fields_Record As String = "The Update, CancelUpdate, and Resync methods of the Fields collection aren't supported because they are only valid with Record objects. Invoking these methods throws an exception."

    Public Const UnsupportedCursorType As String = "Unsupported CursorType value"
    Public Const RecordClass As String = "The ADORecord class isn't supported"
    Public Const Error_ As String = _
      "Unsupported. This class only exists within an Error collection. It provides Number, Description, and" & ControlChars.CrLf & "" & ControlChars.CrLf & _
      "SQLState properties."

End Class

''' <summary>
''' Declares no members.
''' </summary>
Public Class ADOObjectCollection

End Class
