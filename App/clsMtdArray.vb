''' <summary>
''' Static helpers for string and byte arrays: copying into a new array of the same length, moving a
''' string item up to index 1, compacting non-empty strings toward the front and cutting off the
''' empty tail, and appending to an array that may be Nothing. Every method catches all exceptions.
''' When that happens, the copies return Nothing, the compaction returns the array as it stands, and
''' the two Subs just stop.
''' </summary>
Public Class clsMtdArray
    Public Shared Function mtdArrayCopy(ByVal parByteArray() As Byte) As Byte()
        Dim bytReturnArray() As Byte

        Try
            If parByteArray Is Nothing Then
                mtdArrayCopy = Nothing
                Exit Function
            End If

            ' ReDim to the source's upper bound gives the same length, and CopyTo copies each
            ' element. An empty source, with upper bound -1, yields an empty array.
            ReDim bytReturnArray(parByteArray.GetUpperBound(0))
            parByteArray.CopyTo(bytReturnArray, 0)
            mtdArrayCopy = bytReturnArray

        Catch
            mtdArrayCopy = Nothing
        End Try

    End Function

    Public Shared Function mtdArrayCopy(ByVal parStringArray() As String) As String()

        Dim strReturnArray() As String

        Try
            If parStringArray Is Nothing Then
                mtdArrayCopy = Nothing
                Exit Function
            End If

            ReDim strReturnArray(parStringArray.GetUpperBound(0))
            parStringArray.CopyTo(strReturnArray, 0)
            mtdArrayCopy = strReturnArray

        Catch
            mtdArrayCopy = Nothing
        End Try

    End Function

    Public Shared Sub mtdArrayMoveItemUp(ByVal parArrayString() As String, ByVal parItemIndex As Integer)
        Dim intItemIndex As Integer
        Dim strTemp As String

        Try
            ' The loop swaps the item leftward one step at a time down to index 1, so index 0 is
            ' never moved. For (a,b,c,d) and index 3 the result is (a,d,b,c). An index of 0 or 1,
            ' or one past the upper bound, leaves the array unchanged.
            If parItemIndex > 1 And parItemIndex <= UBound(parArrayString) Then
                For intItemIndex = parItemIndex To 2 Step -1
                    strTemp = parArrayString(intItemIndex)
                    parArrayString(intItemIndex) = parArrayString(intItemIndex - 1)
                    parArrayString(intItemIndex - 1) = strTemp
                Next intItemIndex
            End If
        Catch

        End Try
    End Sub

    Public Shared Function mtdArrayEmptyRemove(ByVal parArrayString() As String) As String()
        'Verwijder lege items door op te schuiven 

        Dim intIndexIsEmpty As Integer
        Dim intIndexSearch As Integer
        Dim blnFound As Boolean

        Try
            ' The scan starts at index 1, so element 0 is kept even when empty. Nothing counts as
            ' empty because VB compares it equal to "". The moves change the caller's array in
            ' place, but the shortened array exists only as the return value. Example: (x,"",y,"")
            ' becomes (x,y,"","") and is cut to (x,y).
            For intIndexIsEmpty = 1 To UBound(parArrayString)
                If parArrayString(intIndexIsEmpty) = "" Then
                    blnFound = False
                    For intIndexSearch = intIndexIsEmpty + 1 To UBound(parArrayString)
                        If parArrayString(intIndexSearch) <> "" Then
                            'shift array 1 op
                            parArrayString(intIndexIsEmpty) = parArrayString(intIndexSearch)
                            parArrayString(intIndexSearch) = ""
                            blnFound = True
                            Exit For
                        End If
                    Next intIndexSearch
                    If blnFound = False Then
                        ReDim Preserve parArrayString(intIndexIsEmpty - 1)
                        mtdArrayEmptyRemove = parArrayString
                        Exit Function
                    End If
                End If
            Next intIndexIsEmpty
            mtdArrayEmptyRemove = parArrayString

        Catch
            mtdArrayEmptyRemove = parArrayString

        Finally

        End Try

    End Function

    ''' <summary>
    ''' ByRef lets a Nothing array be replaced by a new one-element array. Each later call grows the
    ''' array by one through ReDim Preserve.
    ''' </summary>
    Public Shared Sub mtdArrayItemAdd(ByRef parArray() As String, ByVal parItem As String)
        Dim intNextIndex As Integer

        Try
            If parArray Is Nothing Then
                ReDim parArray(0)
                parArray(0) = parItem
                Exit Sub
            End If

            intNextIndex = UBound(parArray) + 1
            ReDim Preserve parArray(intNextIndex)
            parArray(intNextIndex) = parItem

        Catch

        End Try
    End Sub

End Class
