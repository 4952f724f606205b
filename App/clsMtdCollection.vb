''' <summary>
''' Answers two membership questions about a VB Collection, both returning False for a Nothing
''' collection or argument. Key existence is tested by reading Item(key) and treating any exception
''' as absence, so an empty key is rejected up front. Object existence walks the items and matches
''' only the identical reference (Is), not an equal value.
''' </summary>
Public Class clsMtdCollection
    Public Shared Function mtdCollectionKeyExists(ByVal parCollection As Collection, ByVal parKey As String) As Boolean

        Try
            If parCollection Is Nothing Or parKey = vbNullString Then
                mtdCollectionKeyExists = False
                Exit Function
            End If

            Dim strTemp As String = parCollection.Item(parKey).ToString

            mtdCollectionKeyExists = True

        Catch
            mtdCollectionKeyExists = False

        End Try

    End Function

    Public Shared Function mtdCollectionObjectExists(ByVal parCollection As Collection, ByVal parObject As Object) As Boolean

        Try
            If parCollection Is Nothing Or parObject Is Nothing Then
                mtdCollectionObjectExists = False
                Exit Function
            End If

            For Each objTemp As Object In parCollection
                If objTemp Is parObject Then
                    mtdCollectionObjectExists = True
                    Exit Function
                End If
            Next


            mtdCollectionObjectExists = False

        Catch
            mtdCollectionObjectExists = False

        End Try

    End Function
End Class
