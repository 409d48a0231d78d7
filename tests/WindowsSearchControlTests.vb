Imports System.Windows.Forms
Imports Aspose.Obfuscator
Imports DradeVex
Imports Xunit

''' <summary>
''' WatermarkCarriesItsToken reads this attribute back by reflection. The named Token argument "b"
''' is the value it expects, while "a" is only the constructor argument.
''' </summary>
<Watermark("a", Token:="b")>
Public Class WindowsSearchControlTests

    ' Calls getWhereClause as a host would; the trial message box must show, and is clicked away.
    Private Shared Function Clause(text As String, Optional setUp As Action(Of WindowsSearchControl) = Nothing) As String
        ' There is a space after the comma, yet the expected clauses show "Body" with none, so the
        ' field names are trimmed.
        Dim control As New WindowsSearchControl With {.SearchFields = "Title, Body", .Text = text}
        If setUp IsNot Nothing Then setUp(control)
        Dim caption As String = Nothing
        ' A Windows Forms timer ticks through the message loop. The message box runs its own loop
        ' while getWhereClause waits, so ticks still fire during that wait.
        Dim clicker As New Timer With {.Interval = 50}
        AddHandler clicker.Tick,
            Sub()
                ' OpenForms is copied into a list first, because clicking a button closes the box
                ' and changes the collection during the loop.
                For Each box As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                    ' Keeps the caption of the last form found, so it can be checked once the call
                    ' returns.
                    caption = box.Text
                    ' Clicking the box's first button closes it, which lets getWhereClause return.
                    box.Controls.OfType(Of Button)().First().PerformClick()
                Next
            End Sub
        clicker.Start()
        Dim result = control.getWhereClause()
        ' Stopped right away, so that no later tick clicks forms belonging to other tests.
        clicker.Stop()
        ' If no box appeared, the caption stays Nothing and this check fails.
        Assert.Equal("Search Tools", caption)
        Return result
    End Function

    <Fact>
    Public Sub WordsSearchPlacesWildcardsAndDoublesQuotes()
        ' The default settings give a word match anywhere in the field, with % on both sides.
        Assert.Equal("Title LIKE '%o''neil%' OR Body LIKE '%o''neil%'", Clause("o'neil"))
        Assert.Equal(" ( Title LIKE 'red%'  AND Title LIKE 'apple%'  )  OR  ( Body LIKE 'red%'  AND Body LIKE 'apple%'  ) ",
                     Clause("red apple", Sub(c)
                                             c.TypeOfSearch = WindowsSearchControl.enuTypeOfSearch.AllWords
                                             c.WhereToSearch = WindowsSearchControl.enuWhereToSearch.BeginningOfRecord
                                         End Sub))
        Assert.Equal(" ( Title LIKE '%red' OR Title LIKE '%apple' )  OR  ( Body LIKE '%red' OR Body LIKE '%apple' ) ",
                     Clause("red apple", Sub(c)
                                             c.TypeOfSearch = WindowsSearchControl.enuTypeOfSearch.AnyWord
                                             c.WhereToSearch = WindowsSearchControl.enuWhereToSearch.EndOfRecord
                                         End Sub))
        ' A ; at the end leaves no AND or OR hanging.
        Assert.Equal(" ( Title LIKE '%red%'  AND Title LIKE '%apple%'  )  OR  ( Body LIKE '%red%'  AND Body LIKE '%apple%'  ) ",
                     Clause("red apple;", Sub(c) c.TypeOfSearch = WindowsSearchControl.enuTypeOfSearch.AllWords))
        Assert.Equal(" ( Title LIKE '%red%' OR Title LIKE '%apple%' )  OR  ( Body LIKE '%red%' OR Body LIKE '%apple%' ) ",
                     Clause("red apple;", Sub(c) c.TypeOfSearch = WindowsSearchControl.enuTypeOfSearch.AnyWord))
        ' ExactRecord adds no wildcards, so LIKE compares the whole field value.
        Assert.Equal("Title LIKE 'red' OR Body LIKE 'red'",
                     Clause("red", Sub(c) c.WhereToSearch = WindowsSearchControl.enuWhereToSearch.ExactRecord))
    End Sub

    <Fact>
    Public Sub ExpressionSearchReadsKeywordsSignsParenthesesAndPhrases()
        ' The NOT of the last word, -worm, must not be carried over to Body.
        Dim expression = Sub(c As WindowsSearchControl) c.TypeOfSearch = WindowsSearchControl.enuTypeOfSearch.Expression
        ' The parentheses nest apple and the phrase inside one OR group. -worm becomes NOT LIKE
        ' within each field's group.
        Assert.Equal(" (  Title LIKE '%red%'  AND ( Title LIKE '%apple%'  OR  Title LIKE '%green pear%' ) AND  Title NOT LIKE '%worm%'  )  OR  (  Body LIKE '%red%'  AND ( Body LIKE '%apple%'  OR  Body LIKE '%green pear%' ) AND  Body NOT LIKE '%worm%'  ) ",
                     Clause("red I (apple | ""green pear"") -worm", Sub(c)
                                                                                  expression(c)
                                                                                  c.KeywordAND = "i"
                                                                              End Sub))
        ' With UseSpecialCharacters False, the hyphen in red-apple is kept as text. With
        ' DefaultOperator _OR, adjacent words are joined by OR.
        Assert.Equal(" (  Title LIKE '%red-apple%'  OR  Title LIKE '%pie%'  )  OR  (  Body LIKE '%red-apple%'  OR  Body LIKE '%pie%'  ) ",
                     Clause("red-apple pie", Sub(c)
                                                  expression(c)
                                                  c.DefaultOperator = WindowsSearchControl.enuDefaultOperator._OR
                                                  c.UseSpecialCharacters = False
                                              End Sub))
    End Sub

    <Fact>
    Public Sub FullTextSearchGivesContainsClauses()
        Dim fullText = Sub(c As WindowsSearchControl, type As WindowsSearchControl.enuTypeOfSearch)
                           c.WayOfSearch = WindowsSearchControl.enuWayOfSearch.MSSQLFullTextSearch
                           c.TypeOfSearch = type
                       End Sub
        Assert.Equal(" CONTAINS ( Title, ' ""*red apple*"" ')  OR  CONTAINS ( Body, ' ""*red apple*"" ') ",
                     Clause("red apple", Sub(c) fullText(c, WindowsSearchControl.enuTypeOfSearch.ExactPhrase)))
        Assert.Equal(" CONTAINS (Title, '""*red*"" AND ""*apple*""' ) OR  CONTAINS (Body, '""*red*"" AND ""*apple*""' )",
                     Clause("red apple", Sub(c) fullText(c, WindowsSearchControl.enuTypeOfSearch.AllWords)))
        Assert.Equal(" CONTAINS (Title, '""*red*"" OR ""*apple*""' ) OR  CONTAINS (Body, '""*red*"" OR ""*apple*""' )",
                     Clause("red apple", Sub(c) fullText(c, WindowsSearchControl.enuTypeOfSearch.AnyWord)))
        ' A trailing semicolon gives the same clause as the same text without it.
        Assert.Equal(" CONTAINS (Title, '""*red*"" OR ""*apple*""' ) OR  CONTAINS (Body, '""*red*"" OR ""*apple*""' )",
                     Clause("red apple;", Sub(c) fullText(c, WindowsSearchControl.enuTypeOfSearch.AnyWord)))
        Assert.Equal(" (  CONTAINS(Title, 'red')  OR  CONTAINS(Title, 'app*')  AND  NOT CONTAINS(Title, 'worm')  )  OR  (  CONTAINS(Body, 'red')  OR  CONTAINS(Body, 'app*')  AND  NOT CONTAINS(Body, 'worm')  ) ",
                     Clause("red OR app* -worm", Sub(c) fullText(c, WindowsSearchControl.enuTypeOfSearch.Expression)))
    End Sub

    <Fact>
    Public Sub EmptyTextGivesEmptyClause()
        ' Blank text still shows the message box, and Clause checks its caption before returning.
        Assert.Equal("", Clause("   "))
    End Sub

    <Fact>
    Public Sub WatermarkCarriesItsToken()
        ' The constructor argument alone sets Token.
        Assert.Equal("a", New Watermark("a").Token)
        ' Reads the attribute from this class itself, where the named Token argument replaces the
        ' constructor's value.
        Dim mark = CType(Attribute.GetCustomAttribute(GetType(WindowsSearchControlTests), GetType(Watermark)), Watermark)
        Assert.Equal("b", mark.Token)
    End Sub
End Class
