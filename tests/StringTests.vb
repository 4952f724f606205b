Imports Xunit

Public Class StringTests

    <Fact>
    Public Sub ItemsToStringQuotesEachItem()
        ' Expects each item in double quotes, separated by one space, so "b c" stays a single
        ' quoted item.
        Assert.Equal("""a"" ""b c""", clsMtdStringNet.mtdStringItemsToString(New String() {"a", "b c"}))
    End Sub

    <Fact>
    Public Sub ABCFormatPutsEnBeforeTheLast()
        ' Each character of "abc" becomes an item, with commas between and "en" before the last.
        Assert.Equal("a, b en c", clsMtdStringNet.mtdStringABCFormatAkommaBenC("abc"))
    End Sub

End Class
