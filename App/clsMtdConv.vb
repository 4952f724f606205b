''' <summary>
''' Converts loosely typed values to whole numbers without throwing. The Integer and Long converters
''' return 0 for an empty string and for any value whose CInt or CLng conversion fails or overflows,
''' so 0 does not tell bad input from a real zero. The round-up helper takes CInt's nearest value,
''' which rounds halves to even, and adds 1 when that lies below the input: 2.3 gives 2 then 3, 2.5
''' gives 2 then 3, and -2.3 gives -2. Doubles out of Integer range clamp to Integer.MaxValue or
''' MinValue by sign.
''' </summary>
Public Class clsMtdConv

    Public Shared Function mtdConvToInteger(ByVal parObject As Object) As Integer

        Dim strType As String

        Try
            strType = TypeName(parObject)
            If strType = "String" Then
                If parObject.ToString = "" Then
                    mtdConvToInteger = 0
                    Exit Function
                End If
                mtdConvToInteger = CInt(parObject)
            Else
                mtdConvToInteger = CInt(parObject)
            End If

        Catch
            mtdConvToInteger = 0

        End Try

    End Function

    Public Shared Function mtdConvToLong(ByVal parObject As Object) As Long

        Dim strType As String

        Try
            strType = TypeName(parObject)
            If strType = "String" Then
                If parObject.ToString = "" Then
                    mtdConvToLong = 0
                    Exit Function
                End If
                mtdConvToLong = CLng(parObject)
            Else
                mtdConvToLong = CLng(parObject)
            End If

        Catch
            mtdConvToLong = 0

        End Try

    End Function

    Public Shared Function mtdConvDblToIntRoundUp(ByVal parDouble As Double) As Integer
        Try
            Dim intTemp As Integer
            intTemp = CInt(parDouble)
            If intTemp < parDouble Then
                mtdConvDblToIntRoundUp = intTemp + 1
            Else
                mtdConvDblToIntRoundUp = intTemp
            End If
        Catch
            If parDouble > 0 Then
                Return Integer.MaxValue
            Else
                Return Integer.MinValue
            End If
        End Try
    End Function

End Class
