' Returns the number group and decimal separators of the application's current culture.
Imports System.Windows.Forms

Public Class clsMtdInfo

    Public Shared Function mtdInfoSeperatorNumberGroupGet() As String
        Return Application.CurrentCulture.NumberFormat.NumberGroupSeparator
    End Function

    Public Shared Function mtdInfoSeperatorNumberDecimalGet() As String
        Return Application.CurrentCulture.NumberFormat.NumberDecimalSeparator
    End Function

End Class
