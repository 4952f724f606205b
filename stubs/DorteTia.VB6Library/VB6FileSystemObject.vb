' Stand-in for the maker's VB6 support library (DorteTia.VB6Library): the name parts of
' VB6FileSystemObject that this project calls.
Imports System.IO

Namespace DorteTia.VB6Library

    Public Class VB6FileSystemObject

        ''' <summary>The last part of a path without its extension.</summary>
        Public Function GetBaseName(ByVal path As String) As String
            Return System.IO.Path.GetFileNameWithoutExtension(path.TrimEnd("\"c, "/"c).Replace("\"c, "/"c))
        End Function

        ''' <summary>The extension of the last part of a path, without the dot.</summary>
        Public Function GetExtensionName(ByVal path As String) As String
            Return System.IO.Path.GetExtension(path.TrimEnd("\"c, "/"c).Replace("\"c, "/"c)).TrimStart("."c)
        End Function

    End Class

End Namespace
