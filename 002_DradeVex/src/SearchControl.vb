Imports System.ComponentModel
Imports System.Drawing
Imports System.Security.Cryptography
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Composite web control that wraps one TextBox and turns its text into an SQL WHERE fragment
''' through getWhereClause. ToolboxData supplies the designer markup and DefaultEvent makes
''' TextChanged the default handler. ValidationProperty("Text") makes validators read Text, which is
''' the inner textbox's content.
''' </summary>
<ToolboxData("<{0}:SearchControl runat=server></{0}:SearchControl>"), DefaultEvent("TextChanged"), ValidationProperty("Text")> _
Public Class SearchControl
    Inherits WebControl
    Implements INamingContainer

#Region " Public events "

    ''' <summary>
    ''' Raised from SearchControl_TextChanged with the inner textbox's own sender and arguments, so
    ''' handlers receive txtSearch as sender rather than this control.
    ''' </summary>
    Public Event TextChanged(ByVal sender As Object, ByVal e As EventArgs)

#End Region

#Region " Control structure "

    ''' <summary>
    ''' Selects which clause builder getWhereClause runs. The type property has no initializer, so
    ''' it starts at the first member, ExactPhrase.
    ''' </summary>
    Public Enum enuTypeOfSearch
        ExactPhrase
        AllWords
        AnyWord
        Expression
    End Enum

    ''' <summary>
    ''' LikeKeyword builds LIKE patterns with '%' wildcards, while MSSQLFullTextSearch builds
    ''' CONTAINS predicates with '*' wildcards.
    ''' </summary>
    Public Enum enuWayOfSearch
        LikeKeyword
        MSSQLFullTextSearch
    End Enum

    ''' <summary>
    ''' Chooses the wildcards for ExactPhrase, AllWords and AnyWord. Beginning puts the wildcard
    ''' after the text, End puts it before, Middle puts it on both sides and ExactRecord adds none.
    ''' Expression LIKE terms are wrapped in '%' whatever this value is, and Expression CONTAINS
    ''' terms get no wildcard from it.
    ''' </summary>
    Public Enum enuWhereToSearch
        BeginningOfRecord
        EndOfRecord
        MiddleOfRecord
        ExactRecord
    End Enum

    ''' <summary>
    ''' Only Expression searches read this. It joins two adjacent terms that have no keyword between
    ''' them, so "red blue" becomes red AND blue under _AND.
    ''' </summary>
    Public Enum enuDefaultOperator
        _AND
        _OR
    End Enum

#End Region

#Region " Control properties (appearance) "

#Region " Design "

#Region " Textbox "

    ''' <summary>
    ''' Declared WithEvents so SearchControl_TextChanged can handle it. It is created in the
    ''' constructor, and Text and all the Textbox* properties forward to it.
    ''' </summary>
    Public WithEvents txtSearch As System.Web.UI.WebControls.TextBox

#End Region

    ''' <summary>
    ''' The replacement runs before the search type is chosen, so it applies in every mode, not only
    ''' Expression. For example, AllWords turns "a-b" into "a NOT b" and then searches the three
    ''' words a, NOT and b.
    ''' </summary>
    <Browsable(True), _
    Category("Appearance"), _
    Bindable(True), _
    Description("If true, special characters +, - and | are used in queries like keywords AND, NOT and OR")> _
    Public Property UseSpecialCharacters() As Boolean
        Get
            Return Me._useSpecialCharacters
        End Get

        Set(ByVal value As Boolean)
            Me._useSpecialCharacters = value
        End Set
    End Property

    ''' <summary>
    ''' The setter uppercases the value, and the parser compares uppercased tokens against it, so
    ''' keyword matching ignores case. Assigning Nothing throws because ToUpper is called. This
    ''' value is also what '+' expands to when special characters are on.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Used in expression search for AND keyword (mostly used on non-english sites).")> _
    Public Property KeywordAND() As String
        Get
            Return Me._keywordAND
        End Get

        Set(ByVal Value As String)
            Me._keywordAND = Value.ToUpper()
        End Set
    End Property

    ''' <summary>
    ''' Uppercased like KeywordAND. This value is what '|' expands to when special characters are
    ''' on.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Used in expression search for OR keyword (mostly used on non-english sites).")> _
    Public Property KeywordOR() As String
        Get
            Return Me._keywordOR
        End Get

        Set(ByVal Value As String)
            Me._keywordOR = Value.ToUpper()
        End Set
    End Property


    ''' <summary>
    ''' Uppercased like KeywordAND. This value is what '-' expands to. In Expression searches it
    ''' marks the next term for NOT LIKE or NOT CONTAINS.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Used in expression search for NOT keyword (mostly used on non-english sites).")> _
    Public Property KeywordNOT() As String
        Get
            Return Me._keywordNOT
        End Get

        Set(ByVal Value As String)
            Me._keywordNOT = Value.ToUpper()
        End Set
    End Property


    ''' <summary>
    ''' Compared with the Base64 output of Encrypt applied to the request host or the local server
    ''' address. When neither matches and the host does not contain "localhost", CreateChildControls
    ''' leaves out the textbox and getWhereClause returns a single space.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Licence code for registering control")> _
    Public Property LicenceCode() As String
        Get
            Return Me._licenceCode
        End Get

        Set(ByVal Value As String)
            Me._licenceCode = Value
        End Set
    End Property


#End Region

    ''' <summary>
    ''' Defaults to ExactPhrase because the backing field is never initialized.
    ''' </summary>
    <Category("Appearance"), _
    Bindable(True), _
    Browsable(True), _
    Description("Can have four values: phrase, all words, any word and search expression")> _
    Public Property TypeOfSearch() As enuTypeOfSearch
        Get
            Return Me._typeOfSearch
        End Get

        Set(ByVal Value As enuTypeOfSearch)
            Me._typeOfSearch = Value
        End Set
    End Property

    ''' <summary>
    ''' getWhereClause trims commas from both ends of the list and spaces around each name, so ",
    ''' Title , Body," yields Title and Body. Each name is copied into the SQL as written. The
    ''' property must be set before getWhereClause is called, because Trim is called on it.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Table columns names separated by comma. The selected columns will be searched")> _
    Public Property SearchFields() As String
        Get
            Return Me._searchFields
        End Get

        Set(ByVal Value As String)
            Me._searchFields = Value
        End Set
    End Property


    ''' <summary>
    ''' Defaults to LikeKeyword through the field initializer.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Searching technology, could be standard SQL or MS SQL Full Text Search")> _
    Public Property WayOfSearch() As enuWayOfSearch
        Get
            Return Me._wayOfSearch
        End Get

        Set(ByVal Value As enuWayOfSearch)
            Me._wayOfSearch = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to MiddleOfRecord, which wraps each word in wildcards on both sides.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Specifies what part of record will be searched: exact whole record, beginning, end or middle of record")> _
    Public Property WhereToSearch() As enuWhereToSearch
        Get
            Return Me._whereToSearch
        End Get

        Set(ByVal Value As enuWhereToSearch)
            Me._whereToSearch = Value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to _AND through the field initializer.
    ''' </summary>
    <Bindable(True), _
    Browsable(True), _
    Category("Appearance"), _
    Description("Used in expression searching, determine default operator (AND or OR) if user doesn't write anyone")> _
    Public Property DefaultOperator() As enuDefaultOperator
        Get
            Return Me._defaultOperator
        End Get

        Set(ByVal Value As enuDefaultOperator)
            Me._defaultOperator = Value
        End Set
    End Property

#End Region

#Region " Control properties "

    ''' <summary>
    ''' Has no storage of its own; it reads and writes the inner textbox, so it follows whatever the
    ''' textbox posted back. getWhereClause writes the trimmed text back through this property.
    ''' </summary>
    <Bindable(True), _
    Category("TextBox"), _
    DefaultValue("")> Public Property Text() As String
        Get
            Return Me.txtSearch.Text
        End Get
        Set(ByVal Value As String)
            Me.txtSearch.Text = Value
        End Set
    End Property

    ''' <summary>
    ''' This and the following Textbox* properties style only the inner textbox. The outer element
    ''' keeps the inherited WebControl styling.
    ''' </summary>
    <Bindable(True), _
    DefaultValue(""), _
    Category("TextBox")> _
    Public Shadows Property TextboxBackColor() As Color
        Get
            Return Me.txtSearch.BackColor
        End Get
        Set(ByVal Value As Color)
            Me.txtSearch.BackColor = Value
        End Set
    End Property

    <Bindable(True), _
    Category("TextBox"), _
    DefaultValue("")> _
    Public Shadows Property TextboxBorderColor() As Color
        Get
            Return Me.txtSearch.BorderColor
        End Get
        Set(ByVal Value As Color)
            Me.txtSearch.BorderColor = Value
        End Set
    End Property

    <DefaultValue(""), _
    Category("TextBox"), _
    Bindable(True)> _
    Public Shadows Property TextboxBorderStyle() As BorderStyle
        Get
            Return Me.txtSearch.BorderStyle
        End Get
        Set(ByVal Value As BorderStyle)
            Me.txtSearch.BorderStyle = Value
        End Set
    End Property

    <Category("TextBox"), _
    DefaultValue(""), _
    Bindable(True)> _
    Public Shadows Property TextboxBorderWidth() As Unit
        Get
            Return Me.txtSearch.BorderWidth
        End Get

        Set(ByVal Value As Unit)
            Me.txtSearch.BorderWidth = Value
        End Set
    End Property

    <Bindable(True), _
    Category("TextBox"), _
    DefaultValue("")> _
    Public Shadows Property TextBoxCssClass() As String
        Get
            Return Me.txtSearch.CssClass
        End Get
        Set(ByVal Value As String)
            Me.txtSearch.CssClass = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwarded to the inner textbox. MultiLine renders a text area, and the Wrap property below
    ''' only affects that mode.
    ''' </summary>
    <DefaultValue(""), _
    Category("TextBox"), _
    Bindable(True)> _
    Public Shadows Property TextMode() As TextBoxMode
        Get
            Return Me.txtSearch.TextMode
        End Get
        Set(ByVal Value As TextBoxMode)
            Me.txtSearch.TextMode = Value
        End Set
    End Property

    <Bindable(True), _
    Category("TextBox"), _
    DefaultValue("")> _
    Public Shadows Property Wrap() As Boolean
        Get
            Return Me.txtSearch.Wrap
        End Get
        Set(ByVal Value As Boolean)
            Me.txtSearch.Wrap = Value
        End Set
    End Property

#End Region

#Region " Private variables "

    Private _licenceCode As [String] = ""

    ' Private variables

    ' Keywords in active control
    Private _keywordAND As [String] = "AND"
    ''' <summary>
    ''' The defaults are already uppercase, so they match uppercased tokens even though the setters
    ''' never ran on them.
    ''' </summary>
    Private _keywordOR As [String] = "OR"
    Private _keywordNOT As [String] = "NOT"

    ''' <summary>
    ''' Special characters are on by default, so '+', '-' and '|' are rewritten unless a page turns
    ''' this off.
    ''' </summary>
    Private _useSpecialCharacters As Boolean = True

    Private _text As String
    Private _typeOfSearch As enuTypeOfSearch
    Private _searchFields As String

    Private _wayOfSearch As enuWayOfSearch = enuWayOfSearch.LikeKeyword
    Private _whereToSearch As enuWhereToSearch = enuWhereToSearch.MiddleOfRecord
    Private _defaultOperator As enuDefaultOperator = enuDefaultOperator._AND

    Private i As Integer = 0
    Private j As Integer = 0
    Private k As Integer = 0

    Public TextBox As New System.Web.UI.WebControls.TextBox()

    Private myDomain As String
    Private myServer As String
    ''' <summary>
    ''' Hashed with MD5 inside Encrypt to form the TripleDES key. The same key is used for both the
    ''' host check and the address check.
    ''' </summary>
    Private pass As String = "LICENCE_PASSWORD_PLACEHOLDER"
    Private Const _DefaultPasswordm As String = "DEFAULT_PASSWORD_PLACEHOLDER"

    Private lnkBean As New System.Web.UI.WebControls.HyperLink()
    Private ibtnBean As New System.Web.UI.WebControls.Image()
    Private tblTable As New System.Web.UI.WebControls.Table()

#End Region

#Region " Public function getWhereClause "
    ''' <summary>
    ''' Returns a fragment without the WHERE keyword, with one group per field joined by OR. It
    ''' returns an empty string when the cleaned text is empty and a single space when the licence
    ''' check fails, so callers can tell these two cases apart.
    ''' </summary>
    Public Function getWhereClause() As String
        Try

            ' Reads the host from the request URL and the address from the LOCAL_ADDR server
            ' variable. Outside a request HttpContext.Current is Nothing, so this line throws.
            myDomain = System.Web.HttpContext.Current.Request.Url.Host
            myServer = System.Web.HttpContext.Current.Request.ServerVariables("LOCAL_ADDR")

            ' Any one of three conditions lets the search run: a host containing "localhost" as a
            ' substring, the encrypted host, or the encrypted local address. OrElse skips Encrypt
            ' entirely for localhost.
            If myDomain.IndexOf("localhost") > -1 OrElse Me.Encrypt(myDomain, pass) = _licenceCode OrElse Me.Encrypt(myServer, pass) = _licenceCode Then

                ' Variables used in searching
                Dim searchFields() As String
                Dim SearchText As String
                Dim SearchKeywords() As String
                Dim SearchExpression As String
                Dim SearchPhrase As String
                Dim BegWith As String
                Dim EndsWith As String
                Dim WhereClause As String

                Dim tempString As String

                SearchPhrase = ""
                SearchExpression = ""

                WhereClause = ""
                ' Despite their names, EndsWith is written before the search text and BegWith
                ' after it; the wildcard block below relies on this placement.
                BegWith = "" ' Represents SQL symbol '%' in LIKE keyword
                EndsWith = "" ' Represents SQL symbol '%' in LIKE keyword

                ' Removing the outer commas keeps a leading or trailing comma from producing an
                ' empty field name.
                tempString = _searchFields.Trim(",")
                ' Writing the trimmed value back means the textbox shows the trimmed text after
                ' this call.
                Me.Text = Me.Text.Trim(" ")

                searchFields = tempString.Split(",")

                ' Initialize variables
                SearchPhrase = Me.Text
                ' Doubling apostrophes keeps the text inside single-quoted SQL literals, so O'Neil
                ' becomes O''Neil. Semicolons become spaces, so "a;b" later splits into two words.
                SearchPhrase = SearchPhrase.Replace("'", "''")
                SearchPhrase = SearchPhrase.Replace(";", " ")

                If _useSpecialCharacters Then
                    ' This runs after the apostrophes are doubled and before the full-text
                    ' stripping. With special characters on, any '|' is therefore already the OR
                    ' keyword by the time the full-text step runs.
                    SearchPhrase = SearchPhrase.Replace("+", " " + _keywordAND + " ")
                    SearchPhrase = SearchPhrase.Replace("-", " " + _keywordNOT + " ")
                    SearchPhrase = SearchPhrase.Replace("|", " " + _keywordOR + " ")
                End If

                ' Special characters for MS SQL Full Text Search
                If _wayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
                    ' In full-text mode '!' is dropped. A '|' is only still present to be dropped
                    ' when UseSpecialCharacters is off.
                    SearchPhrase = SearchPhrase.Replace("!", "")
                    SearchPhrase = SearchPhrase.Replace("|", "")
                End If

                ' The check comes after cleaning, so "!!" in full-text mode, or text that was only
                ' spaces, yields an empty result.
                If SearchPhrase = "" Then
                    Return ""
                End If

                ' Initialize wildcard characters
                If _wayOfSearch = enuWayOfSearch.LikeKeyword Then
                    ' Trace for "net": BeginningOfRecord gives 'net%', which matches values
                    ' starting with net. EndOfRecord gives '%net', MiddleOfRecord gives '%net%',
                    ' and ExactRecord leaves plain 'net'.
                    If _whereToSearch = enuWhereToSearch.BeginningOfRecord Then
                        BegWith = "%"
                    ElseIf _whereToSearch = enuWhereToSearch.EndOfRecord Then
                        EndsWith = "%"
                    ElseIf _whereToSearch = enuWhereToSearch.MiddleOfRecord Then
                        EndsWith = "%"
                        BegWith = "%"
                    End If
                ElseIf _wayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
                    ' Full-text wildcards use '*', so BeginningOfRecord gives "net*" and
                    ' MiddleOfRecord gives "*net*".
                    If _whereToSearch = enuWhereToSearch.BeginningOfRecord Then
                        BegWith = "*"
                    ElseIf _whereToSearch = enuWhereToSearch.EndOfRecord Then
                        EndsWith = "*"
                    ElseIf _whereToSearch = enuWhereToSearch.MiddleOfRecord Then
                        EndsWith = "*"
                        BegWith = "*"
                    End If
                End If

                ' Trimming each name lets "Title, Body" yield Body without its leading space.
                For i = 0 To searchFields.Length - 1
                    searchFields(i) = searchFields(i).Trim(" ")
                Next

                If _typeOfSearch = enuTypeOfSearch.AllWords Then
                    ' Fetch keywords. Keywords stands for every word from searchPhrase
                    SearchKeywords = SearchPhrase.Trim().Split(" ")

                    If _wayOfSearch = enuWayOfSearch.LikeKeyword Then

                        ' Splitting is on single spaces, and empty tokens from doubled spaces are
                        ' not written. For Title,Body with "red car" and MiddleOfRecord the result
                        ' is ( Title LIKE '%red%' AND Title LIKE '%car%' ) OR ( Body ... ), so a
                        ' row matches when any one field contains every word.
                        For i = 0 To searchFields.Length - 1
                            WhereClause += " ( "
                            For j = 0 To SearchKeywords.Length - 1
                                If SearchKeywords(j).Trim() <> "" Then
                                    WhereClause += searchFields(i) + " LIKE '" + EndsWith + SearchKeywords(j) + BegWith + "' "
                                    If j < SearchKeywords.Length - 1 Then
                                        WhereClause += " AND "
                                    End If
                                End If
                            Next
                            WhereClause += " ) "
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    ElseIf _wayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then

                        ' Each keyword is wrapped in double quotes inside one CONTAINS string,
                        ' giving CONTAINS (Title, '"*red*" AND "*car*"' ) for the same input. The
                        ' closing apostrophe is written only after the last keyword.
                        For i = 0 To searchFields.Length - 1
                            WhereClause += " CONTAINS (" + searchFields(i) + ", '"
                            For j = 0 To SearchKeywords.Length - 1
                                If SearchKeywords(j).Trim() <> "" Then
                                    WhereClause += ControlChars.Quote + EndsWith + SearchKeywords(j) + BegWith + ControlChars.Quote
                                    If j < SearchKeywords.Length - 1 Then
                                        WhereClause += " AND "
                                    Else
                                        WhereClause += "' "
                                    End If
                                End If
                            Next
                            WhereClause += ")"
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    End If


                ElseIf _typeOfSearch = enuTypeOfSearch.AnyWord Then

                    ' Fetch keywords. Keywords stands for every word from searchPhrase
                    SearchKeywords = SearchPhrase.Trim().Split(" ")

                    If _wayOfSearch = enuWayOfSearch.LikeKeyword Then

                        ' Fetch keywords. Keywords stands for every word from searchPhrase
                        SearchKeywords = SearchPhrase.Trim().Split(" ")

                        ' Built the same way as AllWords, but the words inside each field group
                        ' are joined by OR. A row matches when any field contains any of the
                        ' words.
                        For i = 0 To searchFields.Length - 1
                            WhereClause += " ( "
                            For j = 0 To SearchKeywords.Length - 1
                                If SearchKeywords(j).Trim() <> "" Then
                                    WhereClause += searchFields(i) + " LIKE '" + EndsWith + SearchKeywords(j) + BegWith + "'"
                                    If j < SearchKeywords.Length - 1 Then
                                        WhereClause += " OR "
                                    End If
                                End If
                            Next
                            WhereClause += " ) "
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    ElseIf _wayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then

                        ' Produces CONTAINS (Title, '"*red*" OR "*car*"' ) for each field, with
                        ' the field groups joined by OR.
                        For i = 0 To searchFields.Length - 1
                            WhereClause += " CONTAINS (" + searchFields(i) + ", '"
                            For j = 0 To SearchKeywords.Length - 1
                                If SearchKeywords(j).Trim() <> "" Then
                                    WhereClause += ControlChars.Quote + EndsWith + SearchKeywords(j) + BegWith + ControlChars.Quote
                                    If j < SearchKeywords.Length - 1 Then
                                        WhereClause += " OR "
                                    Else
                                        WhereClause += "' "
                                    End If
                                End If
                            Next
                            WhereClause += ")"
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    End If

                ElseIf _typeOfSearch = enuTypeOfSearch.ExactPhrase Then
                    ' Search whole exact phrase

                    If _wayOfSearch = enuWayOfSearch.LikeKeyword Then

                        ' The whole cleaned phrase becomes one pattern per field, with no grouping
                        ' parentheses. "red car" with MiddleOfRecord gives Title LIKE '%red car%'
                        ' OR Body LIKE '%red car%'.
                        SearchText = SearchPhrase

                        ' Iterate throu SearchFields and write query
                        For i = 0 To searchFields.Length - 1
                            WhereClause += searchFields(i) + " LIKE '" + EndsWith + SearchText + BegWith + "'"
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    ElseIf _wayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then

                        SearchText = SearchPhrase

                        ' Iterate throu SearchFields and write query
                        For i = 0 To searchFields.Length - 1
                            ' The phrase goes in double quotes inside the CONTAINS string, so for
                            ' example ' "*red car*" ' is searched as one phrase term.
                            WhereClause += " CONTAINS ( " + searchFields(i) + ", ' " + ControlChars.Quote + EndsWith + SearchText + BegWith + ControlChars.Quote + " ') "
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    End If

                ElseIf _typeOfSearch = enuTypeOfSearch.Expression Then
                    ' Make query for searching expression

                    If _wayOfSearch = enuWayOfSearch.LikeKeyword Then


                        ' Expression parsing works one character at a time. The same character
                        ' array is parsed again for each field, and each pass emits that field's
                        ' terms.
                        SearchExpression = SearchPhrase
                        SearchExpression = SearchExpression.Trim()
                        Dim chars() As Char = SearchExpression.ToCharArray()

                        ' for every searchField 
                        Dim lastOperand As [String] = ""
                        ' SearchExpr holds the token currently being read. lastOperand holds the
                        ' last term or keyword written and is empty at the start of each field.
                        Dim SearchExpr As [String] = ""
                        ' Counts '(' written to the clause and not yet closed. It is used to drop
                        ' unmatched ')' and to close leftover ones at the end of the input.
                        Dim brojacCrtica As Integer = 0
                        ' True between double quotes; while it is set, spaces and brackets become
                        ' part of the token.
                        Dim pregledaniEnteri As Boolean = False
                        ' Set by the NOT keyword so the next term is written as NOT LIKE; it is
                        ' cleared once that term has been written.
                        Dim imaNot As Boolean = False

                        ' Each field's whole expression is wrapped in parentheses, and the field
                        ' groups are joined by OR.
                        For i = 0 To searchFields.Length - 1

                            WhereClause += " ( "

                            ' Iterate throu SearchExpression, CHAR by CHAR for every searchField
                            For j = 0 To chars.Length - 1

                                ' Outside quotes a token ends at a space, '(', ')', '*' or a
                                ' double quote; '*' counts as a separator here because LIKE uses
                                ' '%'. Inside quotes every character except the closing quote is
                                ' kept, so a quoted "red car" becomes one term.
                                If (chars(j).ToString() <> " " And chars(j).ToString() <> "(" And chars(j).ToString() <> ")" And chars(j).ToString() <> "*" And chars(j).ToString() <> """") Or pregledaniEnteri Then
                                    ' CHAR isn't ' ', '(' or ')', so we write CHAR to the end of SearchExpr string
                                    If chars(j).ToString() <> """" Then
                                        SearchExpr += chars(j).ToString()
                                    Else
                                        ' The closing quote only ends quoted mode. The collected
                                        ' term is written at the next separator or at the end of
                                        ' the input.
                                        pregledaniEnteri = False
                                    End If

                                ElseIf SearchExpr.ToUpper() = _keywordAND Or SearchExpr.ToUpper() = _keywordOR Then
                                    ' Write AND or OR to the end of WhereClause

                                    ' Check is last operand not AND or OR or if previous operand was ( write nothing
                                    If lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordNOT And lastOperand <> "" Then
                                        ' This is expession: ... OR AND, OR OR, OR NOT, OR ( or AND AND...
                                        ' This is OK because before we check is expression "X AND", and here "AND"
                                        If SearchExpr.ToUpper() = _keywordAND Then
                                            ' A keyword is written only when the previous item was
                                            ' a term. Trace "red AND OR blue": AND is written
                                            ' after red, OR follows a keyword and is dropped, and
                                            ' blue gets no default operator, giving red AND blue.
                                            WhereClause += " AND "
                                        ElseIf SearchExpr.ToUpper() = _keywordOR Then
                                            WhereClause += " OR "
                                        Else
                                            ' This is error.
                                            WhereClause += " greška: " + SearchExpr.ToUpper() + " "
                                        End If
                                    End If

                                    ' Recording the keyword as lastOperand stops the next term
                                    ' from receiving a second, default operator.
                                    If SearchExpr <> "" Then
                                        lastOperand = SearchExpr
                                    End If

                                    SearchExpr = ""

                                ElseIf SearchExpr.ToUpper() = _keywordNOT Then
                                    ' NOT writes nothing by itself and leaves lastOperand on the
                                    ' earlier term. "red NOT blue" therefore becomes red LIKE, the
                                    ' default AND, then blue NOT LIKE.
                                    imaNot = True
                                    SearchExpr = ""
                                Else
                                    ' SearchExpr could be empty only if CHAR = ' ' or '(' or ')'

                                    If SearchExpr <> "" Then
                                        ' Two terms in a row, such as "red blue", get
                                        ' DefaultOperator between them.
                                        If lastOperand <> "" And lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordNOT Then
                                            ' if SearchExpr isn't empty and operators between expessions
                                            If _defaultOperator = enuDefaultOperator._AND Then
                                                WhereClause += " AND "
                                            ElseIf _defaultOperator = enuDefaultOperator._OR Then
                                                WhereClause += " OR "
                                            End If
                                        End If
                                        If imaNot = False Then
                                            ' The term is wrapped in '%' on both sides here
                                            ' regardless of WhereToSearch.
                                            WhereClause += " " + searchFields(i) + " LIKE '%" + SearchExpr + "%' "
                                            lastOperand = SearchExpr ' if searching expression => AND AND we need "greška: AND"
                                        Else
                                            WhereClause += " " + searchFields(i) + " NOT LIKE '%" + SearchExpr + "%' "
                                            lastOperand = SearchExpr ' if searching expression => AND AND we need "greška: AND"
                                            imaNot = False
                                        End If
                                    End If

                                    ' The token is cleared on every separator path, whether or not
                                    ' anything was written.
                                    SearchExpr = ""

                                    ' When '(' follows a term, the default operator is written and
                                    ' lastOperand is set to that keyword, so the first term inside
                                    ' the brackets gets no second operator. "red (blue OR green)"
                                    ' becomes red AND (blue OR green).
                                    If chars(j).ToString() = "(" Then
                                        ' if CHAR = '('
                                        If lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordNOT And lastOperand <> "" Then
                                            ' if lastOperand isn't (OR, AND, or empty) adn if it is beginning of expression at this searchField (i) then 
                                            'enter AND or OR bethewen two expessions
                                            If _defaultOperator = enuDefaultOperator._AND Then
                                                WhereClause += " AND "
                                                lastOperand = _keywordAND
                                            ElseIf _defaultOperator = enuDefaultOperator._OR Then
                                                WhereClause += " OR "
                                                lastOperand = _keywordOR
                                            End If
                                        End If
                                        ' Write ( to the end of WhereClause
                                        WhereClause += "("
                                        ' Each '(' written raises the count that later ')' and the
                                        ' end-of-input step use.
                                        brojacCrtica += 1
                                    ElseIf chars(j).ToString() = ")" Then
                                        ' If CHAR = ')'
                                        If brojacCrtica > 0 Then
                                            ' if counter isn't 0, then do the same as ( but decrease it
                                            WhereClause += ")"
                                            ' A ')' with no open bracket is dropped, so "red)
                                            ' blue" writes no closing bracket.
                                            brojacCrtica -= 1
                                        End If
                                    ElseIf chars(j).ToString() = """" Then
                                        ' An opening quote switches on quoted mode; the quote
                                        ' character itself is never added to the token.
                                        If pregledaniEnteri Then ' else reverse pregledaniEnteri
                                            pregledaniEnteri = False
                                        Else
                                            pregledaniEnteri = True
                                        End If
                                    End If
                                End If


                                ' The last token never meets a separator, so it is written here
                                ' unless it is a keyword; a trailing AND, OR or NOT writes
                                ' nothing. This check runs after the last character was appended
                                ' above.
                                If j = chars.Length - 1 Then
                                    ' if j is at the end of Expression 
                                    If SearchExpr.ToUpper() <> _keywordAND And SearchExpr.ToUpper() <> _keywordOR And SearchExpr.ToUpper() <> _keywordNOT And SearchExpr <> "" Then
                                        ' if SearchExpr isn't OR, AND, nor empty
                                        If lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordNOT And lastOperand <> "" Then
                                            ' if lastOperand isn't OR, AND nor empty
                                            If _defaultOperator = enuDefaultOperator._AND Then
                                                WhereClause += " AND "
                                            ElseIf _defaultOperator = enuDefaultOperator._OR Then
                                                WhereClause += " OR "
                                            End If
                                        End If
                                        ' if we shoul make pattern %SearchExpr%
                                        If imaNot = False Then
                                            WhereClause += " " + searchFields(i) + " LIKE '%" + SearchExpr + "%' "
                                        Else
                                            WhereClause += " " + searchFields(i) + " NOT LIKE '%" + SearchExpr + "%' "
                                            imaNot = False
                                        End If
                                        If SearchExpr <> "" Then
                                            lastOperand = SearchExpr
                                        End If
                                        SearchExpr = ""
                                    End If
                                    ' Closes every bracket still open, so "(red OR blue" ends with
                                    ' ')'.
                                    While brojacCrtica > 0
                                        ' if brojacCrtica > 0 write ')' this is same like above
                                        WhereClause += ")"
                                        brojacCrtica -= 1
                                    End While

                                End If
                            Next
                            ' for every Field reset to start values
                            SearchExpr = ""
                            ' Clearing lastOperand means the next field's first term gets no
                            ' leading operator.
                            lastOperand = ""

                            ' close current field expression and open new one
                            WhereClause += " ) "

                            ' The field groups are joined by OR, so a row matches when the
                            ' expression holds in any field.
                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    ElseIf _wayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then


                        ' Uses the same parser as the LIKE branch, with three differences. '*'
                        ' stays inside tokens, so "comp*" reaches CONTAINS unchanged. Tokens made
                        ' only of '*' or only of '?' are skipped. Each term becomes
                        ' CONTAINS(field, 'term') or NOT CONTAINS.
                        SearchExpression = SearchPhrase
                        SearchExpression = SearchExpression.Trim()
                        Dim chars() As Char = SearchExpression.ToCharArray()

                        ' for every searchField 
                        Dim lastOperand As [String] = ""
                        Dim SearchExpr As [String] = ""
                        Dim brojacCrtica As Integer = 0
                        Dim pregledaniEnteri As Boolean = False
                        Dim imaNot As Boolean = False

                        For i = 0 To searchFields.Length - 1

                            WhereClause += " ( "

                            ' Iterate throu SearchExpression, CHAR by CHAR for every searchField
                            For j = 0 To chars.Length - 1

                                If (chars(j).ToString() <> " " And chars(j).ToString() <> "(" And chars(j).ToString() <> ")" And chars(j).ToString() <> """" Or pregledaniEnteri) Then
                                    ' CHAR isn't ' ', '(' or ')', so we write CHAR to the end of SearchExpr string
                                    If chars(j).ToString() <> """" Then
                                        SearchExpr += chars(j).ToString()
                                    Else
                                        pregledaniEnteri = False
                                    End If

                                ElseIf SearchExpr.ToUpper() = _keywordAND Or SearchExpr.ToUpper() = _keywordOR Then
                                    ' Write AND or OR to the end of WhereClause

                                    ' Check is last operand not AND or OR or if previous operand was ( write nothin
                                    If lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordNOT And lastOperand <> "" Then
                                        ' This is expession: ... OR AND, OR OR, OR NOT, OR ( or AND AND...
                                        ' This is OK because before we check is expression "X AND", and here "AND"
                                        If SearchExpr.ToUpper() = _keywordAND Then
                                            WhereClause += " AND "
                                        ElseIf SearchExpr.ToUpper() = _keywordOR Then
                                            WhereClause += " OR "
                                        Else
                                            ' This is error.
                                            WhereClause += " " + SearchExpr.ToUpper() + " "
                                        End If
                                    End If

                                    If SearchExpr <> "" Then
                                        lastOperand = SearchExpr
                                    End If

                                    SearchExpr = ""

                                ElseIf SearchExpr.ToUpper() = _keywordNOT Then
                                    imaNot = True
                                    SearchExpr = ""
                                Else
                                    ' SearchExpr could be empty only if CHAR = ' ', '(' or ')'

                                    If SearchExpr <> "" And SearchExpr.Trim("*") <> "" And SearchExpr.Trim("?") <> "" Then
                                        ' SearchExpr should contain words and * chars.
                                        If lastOperand <> "" And lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordNOT Then
                                            ' if SearchExpr isn't empty and operators between expessions
                                            If _defaultOperator = enuDefaultOperator._AND Then
                                                WhereClause += " AND "
                                            ElseIf _defaultOperator = enuDefaultOperator._OR Then
                                                WhereClause += " OR "
                                            End If
                                        End If
                                        ' Reached only for tokens containing a character other
                                        ' than '*' and other than '?'; a lone "*" writes nothing
                                        ' and leaves lastOperand unchanged.
                                        If imaNot = False Then
                                            ' With field Body, "comp* NOT test" gives
                                            ' CONTAINS(Body, 'comp*') AND NOT CONTAINS(Body,
                                            ' 'test') under the default AND.
                                            WhereClause += " CONTAINS(" + searchFields(i) + ", '" + SearchExpr + "') "
                                            lastOperand = SearchExpr ' if searching expression => AND AND we need "greška: AND"
                                        Else
                                            WhereClause += " NOT CONTAINS(" + searchFields(i) + ", '" + SearchExpr + "') "
                                            lastOperand = SearchExpr ' if searching expression => AND AND we need "greška: AND"
                                            imaNot = False
                                        End If
                                    End If

                                    SearchExpr = ""

                                    If chars(j).ToString() = "(" Then
                                        ' if CHAR = '('
                                        If lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordNOT And lastOperand <> "" Then
                                            ' if lastOperand isn't (OR, AND, or empty) adn if it is beginning of expression at this searchField (i) then 
                                            'enter AND or OR bethewen two expessions
                                            If _defaultOperator = enuDefaultOperator._AND Then
                                                WhereClause += " AND "
                                                lastOperand = _keywordAND
                                            ElseIf _defaultOperator = enuDefaultOperator._OR Then
                                                WhereClause += " OR "
                                                lastOperand = _keywordOR
                                            End If
                                        End If
                                        ' Write ( to the end of WhereClause
                                        WhereClause += "("
                                        brojacCrtica += 1
                                    ElseIf chars(j).ToString() = ")" Then
                                        ' If CHAR = ')'
                                        If brojacCrtica > 0 Then
                                            ' if counter isn't 0, then do the same as ( but decrease it
                                            WhereClause += ")"
                                            brojacCrtica -= 1
                                        End If
                                    ElseIf chars(j).ToString() = """" Then
                                        If pregledaniEnteri Then ' else reverse pregledaniEnteri
                                            pregledaniEnteri = False
                                        Else
                                            pregledaniEnteri = True
                                        End If
                                    End If
                                End If


                                ' This end-of-input check uses the same rules as the LIKE branch
                                ' and also skips tokens made only of wildcard characters.
                                If j = chars.Length - 1 Then
                                    ' if j is at the end of Expression 
                                    If SearchExpr.ToUpper() <> _keywordAND And SearchExpr.ToUpper() <> _keywordOR And SearchExpr.ToUpper() <> _keywordNOT And SearchExpr <> "" And SearchExpr.Trim("*") <> "" And SearchExpr.Trim("?") <> "" Then
                                        ' if SearchExpr isn't OR, AND, nor empty
                                        If lastOperand.ToUpper() <> _keywordAND And lastOperand.ToUpper() <> _keywordOR And lastOperand.ToUpper() <> _keywordNOT And lastOperand <> "" Then
                                            ' if lastOperand isn't OR, AND nor empty
                                            If _defaultOperator = enuDefaultOperator._AND Then
                                                WhereClause += " AND "
                                            ElseIf _defaultOperator = enuDefaultOperator._OR Then
                                                WhereClause += " OR "
                                            End If
                                        End If
                                        ' if we shoul make pattern %SearchExpr%
                                        If imaNot = False Then
                                            WhereClause += " CONTAINS(" + searchFields(i) + ", '" + SearchExpr + "') "
                                        Else
                                            WhereClause += " NOT CONTAINS(" + searchFields(i) + ", '" + SearchExpr + "') "
                                            imaNot = False
                                        End If
                                        If SearchExpr <> "" Then
                                            lastOperand = SearchExpr
                                        End If
                                        SearchExpr = ""
                                    End If
                                    While brojacCrtica > 0
                                        ' if brojacCrtica > 0 write ')' this is same like above
                                        WhereClause += ")"
                                        brojacCrtica -= 1
                                    End While

                                End If
                            Next
                            ' for every Field reset to start values
                            SearchExpr = ""
                            lastOperand = ""

                            ' close current field expression and open new one
                            WhereClause += " ) "

                            If i < searchFields.Length - 1 Then
                                WhereClause += " OR "
                            End If
                        Next

                    End If

                End If

                ' This is where an unfinished keyword or bracket at the end has already been
                ' handled.
                Return WhereClause
            Else
                ' A single space, not an empty string, signals that the licence check did not
                ' pass.
                Return " "
            End If

        Catch
            ' A bare Throw rethrows the same exception and keeps its stack trace.
            Throw
        End Try

    End Function
#End Region

#Region " Control methods "

    ' Control methods

#End Region

#Region " Private methods "

    ' Private methods

    Private Sub SearchControl_TextChanged(ByVal sender As Object, ByVal e As EventArgs) Handles txtSearch.TextChanged

        ' Forwards the inner textbox's change notification as this control's TextChanged.
        RaiseEvent TextChanged(sender, e)

    End Sub

    ''' <summary>
    ''' Clear removes the textbox the constructor added, and it is re-added only when a licence
    ''' condition holds. The checks run encrypted host first, then encrypted address, then the
    ''' "localhost" substring.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        Me.Controls.Clear()

        ' ForeColor is copied now, so a change made after the child controls exist does not reach
        ' the textbox until this runs again.
        AdaptProperties()

        myDomain = System.Web.HttpContext.Current.Request.Url.Host
        myServer = System.Web.HttpContext.Current.Request.ServerVariables("LOCAL_ADDR")


        If Me.Encrypt(myDomain, pass) = _licenceCode Then
            Controls.Add(txtSearch)
        Else
            If Me.Encrypt(myServer, pass) = _licenceCode Then
                Controls.Add(txtSearch)
            Else
                If myDomain.IndexOf("localhost") > -1 Then
                    Controls.Add(txtSearch)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setting 100% width and height makes the textbox fill the outer element, whose size comes
    ''' from the inherited Width and Height.
    ''' </summary>
    Private Sub AdaptProperties()
        txtSearch.Width = System.Web.UI.WebControls.Unit.Percentage(100)
        txtSearch.Height = System.Web.UI.WebControls.Unit.Percentage(100)

        txtSearch.ForeColor = ForeColor
    End Sub

#End Region

    ''' <summary>
    ''' The textbox is created here rather than in CreateChildControls because Text and the Textbox*
    ''' properties dereference it as soon as they are set.
    ''' </summary>
    Public Sub New()
        MyBase.new()
        'Control declaration
        Me.txtSearch = New System.Web.UI.WebControls.TextBox()


        ' add controls to the container
        Me.Controls.Add(Me.txtSearch)

        ' At this point ForeColor still holds its default; CreateChildControls copies it again
        ' later.
        AdaptProperties()

    End Sub
#Region " Encryption "
    ''' <summary>
    ''' Maps each character to one byte. Convert.ToByte throws OverflowException for any character
    ''' code of 256 or more.
    ''' </summary>
    Private Function GetByteArray(ByVal originalString As String) As Byte()
        Dim sourceCharacters() As Char
        Dim bytes() As Byte
        Dim i As Integer

        ' Extract string into array of characters
        sourceCharacters = originalString.ToCharArray()

        ' Size dimensions of destination byte array to unicode byte array
        ReDim bytes(sourceCharacters.GetLength(0) - 1)

        ' Loop through and convert each character
        For i = 0 To bytes.Length - 1
            bytes(i) = Convert.ToByte(sourceCharacters(i))
        Next
        Return bytes
    End Function

    ' This function encrypts a string with TripleDES
    Private Function Encrypt(ByVal original As String, ByVal password As String) As String

        ' Instantiate new MD5CryptoServiceProvider to get Hash of the password for encrypting
        Dim myMD5 As New MD5CryptoServiceProvider()
        ' Compute Hash from password
        Dim myKey As Byte() = myMD5.ComputeHash(Encoding.ASCII.GetBytes(password))
        ' Set myMD5 object to nothing (release resorces)
        myMD5 = Nothing
        ' Create instance of new TripleDESCryptoServiceProvider
        Dim myTripleDES As New TripleDESCryptoServiceProvider
        ' Set the key of the myTripleDES object to the Hash of password which we have just made
        myTripleDES.Key = myKey
        ' Set cypher mode of myTripleDES object to ECB (CBC default)
        myTripleDES.Mode = CipherMode.ECB

        ' Convert the original string to the byte array (we need that because myTripleDES object can support only such)
        Dim DataToEncrypt As Byte() = _
          Encoding.ASCII.GetBytes(original)
        ' The MD5 hash gives a 16-byte key, which TripleDES accepts. ECB mode uses no IV, so the
        ' same input and password always produce the same Base64 string, which the licence
        ' comparison depends on. Encoding.ASCII turns non-ASCII characters into '?'.
        Dim Encryptor As ICryptoTransform = myTripleDES.CreateEncryptor()
        ' Under the default PKCS7 padding the output is rounded up to the next multiple of 8
        ' bytes. A 9-byte input becomes 16 bytes and 24 Base64 characters, and an 8-byte input
        ' also becomes 16 bytes because a full padding block is added.
        Dim Results As Byte() = _
         Encryptor.TransformFinalBlock(DataToEncrypt, _
         0, DataToEncrypt.Length)

        ' return a Base64 string from our byte array
        ' Base64 strings look like:
        '    rP80RERDSDIwNTA104EDHHSJQND8+fwh5 rather than
        '    System.Byte[] when converting its byte array
        '    to a string
        Encrypt = Convert.ToBase64String(Results)

        myTripleDES = Nothing

        ' Returns the Base64 text that is compared with LicenceCode.
        Return Encrypt


    End Function

    ' This subroutine decrypts the byte array we got in the previous function    
    Private Function Decrypt(ByVal encryptedString As String, ByVal password As String) As String

        ' Instantiate new MD5CryptoServiceProvider to get Hash of the password for encrypting
        Dim myMD5 As New MD5CryptoServiceProvider()
        ' Compute Hash from password
        Dim myKey As Byte() = myMD5.ComputeHash(Encoding.ASCII.GetBytes(password))
        ' Set myMD5 object to nothing (release resorces)
        myMD5 = Nothing
        ' Create instance of new TripleDESCryptoServiceProvider
        Dim myTripleDES As New TripleDESCryptoServiceProvider
        ' Set the key of the myTripleDES object to the Hash of password which we have just made
        myTripleDES.Key = myKey
        ' Set cypher mode of myTripleDES object to ECB (CBC default)
        myTripleDES.Mode = CipherMode.ECB

        ' Convert the encrypted string to the Byte Array (we need that because decryptor can use only byte array but not the string)
        Dim DataToDecrypt As Byte() = Convert.FromBase64String(encryptedString)
        ' Reverses Encrypt using the same key derivation and mode. The input must be valid Base64,
        ' or FromBase64String throws FormatException.
        Dim Decryptor As ICryptoTransform = myTripleDES.CreateDecryptor()
        Dim Results As Byte() = _
         Decryptor.TransformFinalBlock(DataToDecrypt, _
         0, DataToDecrypt.Length)

        ' Decodes the bytes as ASCII, matching the encoding Encrypt used.
        Decrypt = Encoding.ASCII.GetString(Results)

        myTripleDES = Nothing

        Return Decrypt


    End Function
#End Region

End Class
