Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.Hosting
Imports DradeVex
Imports Xunit

' A request to the example site, asked for under a given host name; a body makes it a form post.
Public Class SiteRequest
    Inherits SimpleWorkerRequest
    Private ReadOnly host As String
    ''' <summary>
    ''' Nothing means a GET. Otherwise it holds the bytes of a url-encoded form for a POST. ASCII
    ''' suffices because UrlEncode output uses only ASCII characters.
    ''' </summary>
    Private ReadOnly body As Byte()

    ' Within the site's application domain.
    Public Sub New(host As String, body As String, output As TextWriter)
        ' The runtime already knows the site's paths in its own domain, so only the page, an empty
        ' query and the writer for the rendered page are given.
        MyBase.New("Default.aspx", "", output)
        Me.host = host
        ' When the body is left Nothing, GetHttpVerbName answers GET and GetKnownRequestHeader
        ' gives no form headers.
        If body IsNot Nothing Then Me.body = Text.Encoding.ASCII.GetBytes(body)
    End Sub

    ' Outside of any site, for HttpContext.Current.
    Public Sub New(host As String)
        ' The temp directory only gives the request a physical root. Nothing is served; the
        ' request just backs an HttpContext that Clause installs.
        MyBase.New("/", Path.GetTempPath(), "Default.aspx", "", New StringWriter())
        Me.host = host
    End Sub

    ''' <summary>
    ''' Overriding this is how a test chooses the host name that the page and the control see.
    ''' </summary>
    Public Overrides Function GetServerName() As String
        Return host
    End Function

    Public Overrides Function GetHttpVerbName() As String
        Return If(body Is Nothing, "GET", "POST")
    End Function

    ''' <summary>
    ''' Only the two headers needed to parse a form post are answered. For example, a 30-byte body
    ''' reports Content-Length "30".
    ''' </summary>
    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        If body Is Nothing Then Return Nothing
        If index = HeaderContentType Then Return "application/x-www-form-urlencoded"
        If index = HeaderContentLength Then Return body.Length.ToString()
        Return Nothing
    End Function

    ''' <summary>
    ''' The whole body is handed over as preloaded, so the runtime needs no further reads.
    ''' </summary>
    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function
End Class

' The example site's side of a request, in the site's application domain.
Public Class SiteHost
    Inherits MarshalByRefObject

    ''' <summary>
    ''' Runs inside the site's domain. SiteHost is a MarshalByRefObject, so callers use a proxy and
    ''' only strings cross over. The writer is read after ProcessRequest returns.
    ''' </summary>
    Public Function Fetch(host As String, Optional body As String = Nothing) As String
        Dim output As New StringWriter()
        HttpRuntime.ProcessRequest(New SiteRequest(host, body, output))
        Return output.ToString()
    End Function

    ' Gets the page, then posts it back with text typed into the search box and the Search button clicked.
    Public Function Post(host As String, typed As String) As String
        Dim page = Fetch(host)
        ' search1%24ctl00 is search1$ctl00 url-encoded, the name the rendered text box carries.
        ' The pair btnSearch=Search makes the button count as clicked, so its Click handler runs.
        Dim form = "search1%24ctl00=" & HttpUtility.UrlEncode(typed) & "&btnSearch=Search"
        ' Copies each hidden field whose name starts with two underscores back into the post, so
        ' the page accepts the postback and restores its earlier state. The pattern needs the
        ' name, id and value attributes in that order.
        For Each hidden As Match In Regex.Matches(page, "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            form &= "&" & hidden.Groups(1).Value & "=" & HttpUtility.UrlEncode(hidden.Groups(2).Value)
        Next
        Return Fetch(host, form)
    End Function
End Class

Public Class SearchControlTests

    ''' <summary>
    ''' Shared, so the site is built once and every test in the class reuses it.
    ''' </summary>
    Private Shared ReadOnly Site As SiteHost = StartSite()

    ' Serves the example's Default.aspx with ASP.NET in an application domain of its own.
    Private Shared Function StartSite() As SiteHost
        Dim here = AppDomain.CurrentDomain.BaseDirectory
        ' A new GUID-named folder on each run keeps the copies clear of folders left by earlier
        ' runs.
        Dim site = Path.Combine(Path.GetTempPath(), "dradevex-site-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(site, "bin"))
        ' Default.aspx must sit in a site folder beside the test assembly.
        File.Copy(Path.Combine(here, "site", "Default.aspx"), Path.Combine(site, "Default.aspx"))
        ' Every DLL goes into bin, where ASP.NET loads the page's assemblies. That includes this
        ' test assembly, because CreateApplicationHost must load SiteHost there.
        For Each dll In Directory.GetFiles(here, "*.dll")
            File.Copy(dll, Path.Combine(site, "bin", Path.GetFileName(dll)))
        Next
        Return CType(ApplicationHost.CreateApplicationHost(GetType(SiteHost), "/", site), SiteHost)
    End Function

    ' getWhereClause as called in a page whose host is the given name.
    Private Shared Function Clause(text As String, Optional setUp As Action(Of SearchControl) = Nothing, Optional host As String = "localhost") As String
        ' Sets HttpContext.Current so that getWhereClause sees a request with the given host
        ' without any page running. With example.org the clause comes back as a single space.
        HttpContext.Current = New HttpContext(New SiteRequest(host))
        ' setUp runs after these defaults, so a test can replace SearchFields or set it to
        ' Nothing.
        Dim control As New SearchControl With {.SearchFields = "Title,Body", .Text = text}
        If setUp IsNot Nothing Then setUp(control)
        Return control.getWhereClause()
    End Function

    <Fact>
    Public Sub PageOnLicensedHostRendersTextBoxAndKeepsTextOnPostback()
        ' The text box's rendered name is the same name that Post sends.
        Assert.Contains("<input type=""text"" name=""search1$ctl00"" class=""search""", Site.Fetch("localhost"))
        Dim page = Site.Post("localhost", "red -apple")
        Assert.Contains("value=""red -apple""", page)
        Assert.Contains("<span id=""lblChanged"">red -apple</span>", page)
        ' "red -apple" gives each field its own group: red as LIKE, apple as NOT LIKE joined by
        ' AND, and the two groups joined by OR.
        Assert.Contains("<span id=""lblWhere""> (  Title LIKE &#39;%red%&#39;  AND  Title NOT LIKE &#39;%apple%&#39;  )  OR  (  Body LIKE &#39;%red%&#39;  AND  Body NOT LIKE &#39;%apple%&#39;  ) </span>", page)
    End Sub

    <Fact>
    Public Sub PageOnUnlicensedHostHidesTextBoxAndGivesBlankClause()
        ' On this host the page renders no text box, and the clause label holds only a space.
        Dim page = Site.Post("127.0.0.1", "red")
        Assert.DoesNotContain("<input type=""text""", page)
        Assert.Contains("<span id=""lblWhere""> </span>", page)
        Assert.Equal(" ", Clause("red", host:="example.org"))
    End Sub

    <Fact>
    Public Sub WordsSearchSplitsTrimmedFields()
        ' The trailing comma adds no empty field. The apostrophe is doubled so that the SQL
        ' literal stays closed. By default the word is wrapped in % on both sides.
        Assert.Equal("Title LIKE '%o''neil%' OR Body LIKE '%o''neil%'", Clause("o'neil", Sub(c) c.SearchFields = "Title,Body,"))
        Assert.Equal(" ( Title LIKE 'red%'  AND Title LIKE 'apple%'  )  OR  ( Body LIKE 'red%'  AND Body LIKE 'apple%'  ) ",
                     Clause("red apple", Sub(c)
                                             c.TypeOfSearch = SearchControl.enuTypeOfSearch.AllWords
                                             c.WhereToSearch = SearchControl.enuWhereToSearch.BeginningOfRecord
                                         End Sub))
        Assert.Equal(" ( Title LIKE '%red' OR Title LIKE '%apple' )  OR  ( Body LIKE '%red' OR Body LIKE '%apple' ) ",
                     Clause("red apple", Sub(c)
                                             c.TypeOfSearch = SearchControl.enuTypeOfSearch.AnyWord
                                             c.WhereToSearch = SearchControl.enuWhereToSearch.EndOfRecord
                                         End Sub))
        ' A ; at the end leaves no AND or OR hanging.
        Assert.Equal(" ( Title LIKE '%red%'  AND Title LIKE '%apple%'  )  OR  ( Body LIKE '%red%'  AND Body LIKE '%apple%'  ) ",
                     Clause("red apple;", Sub(c) c.TypeOfSearch = SearchControl.enuTypeOfSearch.AllWords))
        Assert.Equal(" ( Title LIKE '%red%' OR Title LIKE '%apple%' )  OR  ( Body LIKE '%red%' OR Body LIKE '%apple%' ) ",
                     Clause("red apple;", Sub(c) c.TypeOfSearch = SearchControl.enuTypeOfSearch.AnyWord))
        ' Text of only blanks gives an empty string, not the single space an unlisted host gets.
        Assert.Equal("", Clause("   "))
        ' Without SearchFields the error reaches the caller instead of a missing clause.
        Assert.Throws(Of NullReferenceException)(Function() Clause("red", Sub(c) c.SearchFields = Nothing))
    End Sub

    <Fact>
    Public Sub ExpressionSearchDoesNotCarryNotToTheNextField()
        ' The NOT before x applies inside both the Title and the Body groups, and never to the
        ' first term of the Body group.
        Assert.Equal(" (  Title LIKE '%y%'  AND  Title NOT LIKE '%x%'  )  OR  (  Body LIKE '%y%'  AND  Body NOT LIKE '%x%'  ) ",
                     Clause("y NOT x", Sub(c) c.TypeOfSearch = SearchControl.enuTypeOfSearch.Expression))
        Assert.Equal(" (  Title LIKE '%red%'  AND ( Title LIKE '%apple%'  OR  Title LIKE '%green pear%' ) )  OR  (  Body LIKE '%red%'  AND ( Body LIKE '%apple%'  OR  Body LIKE '%green pear%' ) ) ",
                     Clause("red I (apple | ""green pear"")", Sub(c)
                                                                  c.TypeOfSearch = SearchControl.enuTypeOfSearch.Expression
                                                                  c.KeywordAND = "i"
                                                              End Sub))
    End Sub

    <Fact>
    Public Sub FullTextSearchGivesContainsClauses()
        ' Switches to full-text CONTAINS output and sets the search type in one step.
        Dim fullText = Sub(c As SearchControl, type As SearchControl.enuTypeOfSearch)
                           c.WayOfSearch = SearchControl.enuWayOfSearch.MSSQLFullTextSearch
                           c.TypeOfSearch = type
                       End Sub
        ' ExactPhrase turns the whole text into one starred phrase for each field.
        Assert.Equal(" CONTAINS ( Title, ' ""*red apple*"" ')  OR  CONTAINS ( Body, ' ""*red apple*"" ') ",
                     Clause("red apple", Sub(c) fullText(c, SearchControl.enuTypeOfSearch.ExactPhrase)))
        Assert.Equal(" CONTAINS (Title, '""*red*"" AND ""*apple*""' ) OR  CONTAINS (Body, '""*red*"" AND ""*apple*""' )",
                     Clause("red apple", Sub(c) fullText(c, SearchControl.enuTypeOfSearch.AllWords)))
        Assert.Equal(" CONTAINS (Title, '""*red*"" AND ""*apple*""' ) OR  CONTAINS (Body, '""*red*"" AND ""*apple*""' )",
                     Clause("red apple;", Sub(c) fullText(c, SearchControl.enuTypeOfSearch.AllWords)))
        Assert.Equal(" CONTAINS (Title, '""*red*"" OR ""*apple*""' ) OR  CONTAINS (Body, '""*red*"" OR ""*apple*""' )",
                     Clause("red apple", Sub(c) fullText(c, SearchControl.enuTypeOfSearch.AnyWord)))
        ' In an expression, app* stays a prefix term and a leading minus gives NOT CONTAINS.
        Assert.Equal(" (  CONTAINS(Title, 'red')  OR  CONTAINS(Title, 'app*')  AND  NOT CONTAINS(Title, 'worm')  )  OR  (  CONTAINS(Body, 'red')  OR  CONTAINS(Body, 'app*')  AND  NOT CONTAINS(Body, 'worm')  ) ",
                     Clause("red OR app* -worm", Sub(c) fullText(c, SearchControl.enuTypeOfSearch.Expression)))
    End Sub

    <Fact>
    Public Sub CryptDecryptsToTheOriginalText()
        ' "Secret text" under TripleDES (ECB) with the MD5 of "pw" as key, as Crypt encrypts.
        Assert.Equal("Secret text", New Crypt().Decrypt("nmGL50IdUsEHKlthK7MRYa==", "pw"))
    End Sub
End Class
