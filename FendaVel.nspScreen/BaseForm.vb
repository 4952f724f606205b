Namespace ssMethods.FendaVel.Controls

    ''' <summary>
    ''' The font that the program's forms share.
    ''' </summary>
    Public Class BaseForm
        Public Const _FONTFAMILY As String = "Microsoft Sans Serif"
        Public Const _FONTSIZE As Single = 8.25F
    End Class

End Namespace
