#Region "Used libraries"
Imports System
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
#End Region

Namespace DradeVex

	''' <summary>
	''' Turns the search text in the control's Text into an SQL WHERE-clause fragment covering the
	''' comma-separated column names in SearchFields, for a caller to append to its own query. The
	''' designer-visible properties (type of search, LIKE versus full-text CONTAINS, wildcard
	''' placement, default operator and the AND/OR/NOT keyword text) are only read when
	''' getWhereClause runs, so they can be set in any order before each call. getWhereClause cleans
	''' the text and picks wildcard characters. It then builds one parenthesized group per field and
	''' joins the groups with OR, using a character-by-character scanner in Expression mode. The
	''' class also holds TripleDES string helpers keyed by an MD5 hash of a password.
	''' </summary>
	Public Class WindowsSearchControl

		Private m_UserName As String = ""
		Private m_LicenceCode As String = ""
		Private m_KeywordAND As String = "AND"
		Private m_KeywordOR As String = "OR"
		Private m_KeywordNOT As String = "NOT"
		Private m_UseSpecialCharacters As Boolean = True
		Private m_Reserved As String
		''' <summary>
		''' Has no initializer, so the search type is ExactPhrase, the enum's first member, until
		''' TypeOfSearch is set.
		''' </summary>
		Private m_TypeOfSearch As enuTypeOfSearch
		Private m_SearchFields As String
		Private m_WayOfSearch As enuWayOfSearch = enuWayOfSearch.LikeKeyword
		Private m_WhereToSearch As enuWhereToSearch = enuWhereToSearch.MiddleOfRecord
		Private m_DefaultOperator As enuDefaultOperator = enuDefaultOperator._AND


		''' <summary>
		''' Every loop in getWhereClause uses these two fields as its counters, and each For resets
		''' them, so nothing else should rely on their values between calls.
		''' </summary>
		Private m_FieldIndex As Integer = 0
		Private m_WordIndex As Integer = 0
		Private m_Counter As Integer = 0
		Dim m_Word As String
		Dim m_LastWord As String
		Dim m_SecondaryKey As String = "oenoewqwfdmsoeefeeewf"
		Private Const PrimaryKey As String = "qpeoqapsocmjacijfqp"

		Public Sub New()
			MyBase.New()

			'This call is required by the Windows Form Designer.
			InitializeComponent()

			'Add any initialization after the InitializeComponent() call
			InitializeControl()
		End Sub

		Private Sub InitializeControl()
		End Sub

#Region "Password Encryption functions"

		''' <summary>
		''' Each character's code goes into one byte, and Convert.ToByte throws OverflowException
		''' for any character above 255. An empty string gives an empty array, because the upper
		''' bound becomes -1.
		''' </summary>
		Private Function StringToOneDimensionalByteArray(ByVal originalString As String) As Byte()
			Dim byteArray As Byte() = New Byte() {}
			Dim ContainerOfChars As Char() = originalString.ToCharArray()
			byteArray = New Byte(ContainerOfChars.GetLength(0) - 1) {}
			For count As Integer = 0 To byteArray.Length - 1
				byteArray(count) = Convert.ToByte(ContainerOfChars(count))
			Next count
			Return byteArray
		End Function

		''' <summary>
		''' The 16-byte MD5 hash of the ASCII password becomes a two-key TripleDES key. The ASCII
		''' bytes of the text are encrypted in ECB mode with the provider's default padding and
		''' returned as Base64 so the result can be stored as text. Non-ASCII characters in either
		''' input become '?' first.
		''' </summary>
		Private Function EncryptTripleDES(ByVal original As String, ByVal password As String) As String
			Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
			Dim hashOfKey As Byte() = md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(password))
			md5 = Nothing
			Dim algorithm As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
			algorithm.Key = hashOfKey
			algorithm.Mode = System.Security.Cryptography.CipherMode.ECB
			Dim buffer As Byte() = System.Text.Encoding.ASCII.GetBytes(original)
			Dim encryptedString As String = Convert.ToBase64String(algorithm.CreateEncryptor().TransformFinalBlock(buffer, 0, buffer.Length))
			algorithm = Nothing
			Return encryptedString
		End Function

		''' <summary>
		''' Reverses EncryptTripleDES, so the same password must be supplied because the key is
		''' re-derived from its MD5 hash. Text that is not valid Base64 throws FormatException, and
		''' a wrong key can make TransformFinalBlock throw on bad padding.
		''' </summary>
		Private Function DecryptTripleDES(ByVal encryptedString As String, ByVal password As String) As String
			Dim md5 As New System.Security.Cryptography.MD5CryptoServiceProvider()
			Dim hashOfKey As Byte() = md5.ComputeHash(System.Text.Encoding.ASCII.GetBytes(password))
			md5 = Nothing
			Dim des As New System.Security.Cryptography.TripleDESCryptoServiceProvider()
			des.Key = hashOfKey
			des.Mode = System.Security.Cryptography.CipherMode.ECB
			Dim buffer As Byte() = Convert.FromBase64String(encryptedString)
			Dim decryptedString As String = System.Text.Encoding.ASCII.GetString(des.CreateDecryptor().TransformFinalBlock(buffer, 0, buffer.Length))
			des = Nothing
			Return decryptedString
		End Function

#End Region

#Region "Control configuration / appearance"

		''' <summary>
		''' In Expression mode this operator is inserted between two terms the user wrote without
		''' AND or OR, and before a '(' that follows a term.
		''' </summary>
		Public Enum enuDefaultOperator
			_AND
			_OR
		End Enum

		''' <summary>
		''' AllWords and AnyWord split the text on spaces and join per-word tests with AND or OR.
		''' ExactPhrase tests the whole text as one string, and Expression parses keywords, NOT,
		''' parentheses and double quotes.
		''' </summary>
		Public Enum enuTypeOfSearch
			[ExactPhrase]
			[AllWords]
			[AnyWord]
			Expression
		End Enum

		''' <summary>
		''' Sets where the wildcard goes around each word or phrase: after it for BeginningOfRecord,
		''' before it for EndOfRecord, on both sides for MiddleOfRecord and nowhere for ExactRecord.
		''' Expression mode ignores this setting.
		''' </summary>
		Public Enum enuWhereToSearch
			BeginningOfRecord
			EndOfRecord
			MiddleOfRecord
			ExactRecord
		End Enum

		''' <summary>
		''' LikeKeyword builds column LIKE tests with % wildcards. MSSQLFullTextSearch builds SQL
		''' Server CONTAINS predicates with * wildcards, which need a full-text index on the
		''' columns.
		''' </summary>
		Public Enum enuWayOfSearch
			[LikeKeyword]
			[MSSQLFullTextSearch]
		End Enum


#Region "Content and Format"

		<Category("Appearance"), Bindable(True), Browsable(True), Description("User name")> _
		Public Property UserName() As String
			Get
				Return m_UserName
			End Get
			Set(ByVal Value As String)
				m_UserName = Value
			End Set
		End Property


		''' <summary>
		''' The replacement happens before the search type is considered, so it also changes the
		''' text used by AllWords, AnyWord and ExactPhrase.
		''' </summary>
		<Category("Appearance"), Bindable(True), Browsable(True), Description("If true, special characters +, - and | are used in queries like keywords AND, NOT and OR")> _
		Public Property UseSpecialCharacters() As Boolean
			Get
				Return m_UseSpecialCharacters
			End Get
			Set(ByVal Value As Boolean)
				m_UseSpecialCharacters = Value
			End Set
		End Property

		''' <summary>
		''' Stored upper-cased because the Expression scanner compares each word's ToUpper with this
		''' value, which makes keyword matching case-insensitive. It is also the text that '+' is
		''' replaced with.
		''' </summary>
		<Category("Appearance"), Bindable(True), Browsable(True), Description("Used in expression search for AND keyword (mostly used on non-english sites).")> _
		Public Property KeywordAND() As String
			Get
				Return m_KeywordAND
			End Get
			Set(ByVal Value As String)
				m_KeywordAND = Value.ToUpper
			End Set
		End Property

		''' <summary>
		''' Upper-cased for the same case-insensitive comparison, and it is the text that '|'
		''' becomes.
		''' </summary>
		<Category("Appearance"), Bindable(True), Browsable(True), Description("Used in expression search for OR keyword (mostly used on non-english sites).")> _
		Public Property KeywordOR() As String
			Get
				Return m_KeywordOR
			End Get
			Set(ByVal Value As String)
				m_KeywordOR = Value.ToUpper
			End Set
		End Property

		''' <summary>
		''' Upper-cased for the same reason, and it is the text that '-' becomes.
		''' </summary>
		<Category("Appearance"), Bindable(True), Browsable(True), Description("Used in expression search for NOT keyword (mostly used on non-english sites).")> _
		Public Property KeywordNOT() As String
			Get
				Return m_KeywordNOT
			End Get
			Set(ByVal Value As String)
				m_KeywordNOT = Value.ToUpper
			End Set
		End Property

		<Category("Appearance"), Bindable(True), Browsable(True), Description("Licence code for registering control")> _
		Public Property LicenceCode() As String
			Get
				Return m_LicenceCode
			End Get
			Set(ByVal Value As String)
				m_LicenceCode = Value
			End Set
		End Property


		<Category("Appearance"), Bindable(True), Browsable(True), Description("Can have four values: phrase, all words, any word and search expression")> _
		Public Property TypeOfSearch() As enuTypeOfSearch
			Get
				Return m_TypeOfSearch
			End Get
			Set(ByVal Value As enuTypeOfSearch)
				m_TypeOfSearch = Value
			End Set
		End Property

		''' <summary>
		''' The column names are pasted into the SQL as written, apart from trimming. The field
		''' starts as Nothing, and getWhereClause then fails on its first Trim and returns Nothing.
		''' </summary>
		<Category("Appearance"), Bindable(True), Browsable(True), Description("Table columns names separated by comma. The selected columns will be searched")> _
		Public Property SearchFields() As String
			Get
				Return m_SearchFields
			End Get
			Set(ByVal Value As String)
				m_SearchFields = Value
			End Set
		End Property

		<Category("Appearance"), Bindable(True), Browsable(True), Description("Searching technology, could be standard SQL or MS SQL Full Text Search")> _
		Public Property WayOfSearch() As enuWayOfSearch
			Get
				Return m_WayOfSearch
			End Get
			Set(ByVal Value As enuWayOfSearch)
				m_WayOfSearch = Value
			End Set
		End Property

		<Category("Appearance"), Bindable(True), Browsable(True), Description("Specifies what part of record will be searched: exact whole record, beginning, end or middle of record")> _
		Public Property WhereToSearch() As enuWhereToSearch
			Get
				Return m_WhereToSearch
			End Get
			Set(ByVal Value As enuWhereToSearch)
				m_WhereToSearch = Value
			End Set
		End Property

		<Category("Appearance"), Bindable(True), Browsable(True), Description("Used in expression searching, determine default operator (AND or OR) if user doesn't write anyone")> _
		Public Property DefaultOperator() As enuDefaultOperator
			Get
				Return m_DefaultOperator
			End Get
			Set(ByVal Value As enuDefaultOperator)
				m_DefaultOperator = Value
			End Set
		End Property

#End Region

#End Region

#Region "Getting where clause"

		''' <summary>
		''' Returns the fragment without a leading WHERE keyword, or an empty string when cleaning
		''' leaves no text. Any exception is swallowed by the empty Catch, and the function then
		''' returns Nothing because its return value was never assigned.
		''' </summary>
		Public Function getWhereClause() As String
			Try
				' A modal notice is shown on every call, so the method blocks until the user
				' closes it.
				MsgBox("This is a trial version of Search Control. Please register a full version on www.searchtools.example", MsgBoxStyle.OkOnly, "Search Tools")


				Dim Fields() As String
				Dim expression As String = ""
				Dim Phrase As String = ""
				Dim wildcardBefore As String = ""
				Dim wildcardAfter As String = ""

				Dim words() As String
				Dim whereClause As String = ""
				Dim chars() As Char
				Dim openParentheses As Integer
				Dim cont As Boolean
				Dim isPrefix As Boolean
				Dim currentWord As String
				Dim previousWord As String

				' Both trims write back, so the field and the visible Text stay trimmed after the
				' call. Stripping outer commas avoids an empty first or last column name.
				m_SearchFields = m_SearchFields.Trim(",")
				Text = Text.Trim(" ")

				'Choosing fields
				Fields = m_SearchFields.Split(",")

				'Building where clause
				expression = Text
				' Doubling each apostrophe keeps it inside the single-quoted SQL literals built
				' below instead of ending them. Semicolons become spaces, so they act as word
				' breaks.
				expression = expression.Replace("'", "''")
				expression = expression.Replace(";", " ")

				' Each special character becomes the configured keyword padded with spaces, so it
				' splits as its own word. With default keywords 'red+car' becomes 'red AND car',
				' and a hyphenated 'e-mail' becomes 'e NOT mail'.
				If m_UseSpecialCharacters Then
					expression = expression.Replace("+", " " & m_KeywordAND & " ")
					expression = expression.Replace("-", " " & m_KeywordNOT & " ")
					expression = expression.Replace("|", " " & m_KeywordOR & " ")
				End If

				'If microsoft full text search then throw out ! and | characters
				If m_WayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
					' Removing '|' only matters when UseSpecialCharacters is off, because
					' otherwise every '|' was already replaced by the OR keyword above.
					expression = expression.Replace("!", "")
					expression = expression.Replace("|", "")
				End If

				' When nothing is left after cleaning, the method returns an empty string, and
				' Exit Try jumps straight to End Try.
				If expression = "" Then
					getWhereClause = ""
					Exit Try
				End If

				' ExactRecord leaves both wildcards empty, so LIKE compares the whole column value
				' and CONTAINS gets the bare word.
				If m_WayOfSearch = enuWayOfSearch.LikeKeyword Then
					'Setting prefix and postfix
					If m_WhereToSearch = enuWhereToSearch.BeginningOfRecord Then
						wildcardAfter = "%"
					ElseIf m_WhereToSearch = enuWhereToSearch.EndOfRecord Then
						wildcardBefore = "%"
					ElseIf m_WhereToSearch = enuWhereToSearch.ExactRecord Then
					ElseIf m_WhereToSearch = enuWhereToSearch.MiddleOfRecord Then
						wildcardBefore = "%"
						wildcardAfter = "%"
					End If
				ElseIf m_WayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
					'Setting prefix and postfix for full text search
					If m_WhereToSearch = enuWhereToSearch.BeginningOfRecord Then
						wildcardAfter = "*"
					ElseIf m_WhereToSearch = enuWhereToSearch.EndOfRecord Then
						wildcardBefore = "*"
					ElseIf m_WhereToSearch = enuWhereToSearch.ExactRecord Then
					ElseIf m_WhereToSearch = enuWhereToSearch.MiddleOfRecord Then
						wildcardBefore = "*"
						wildcardAfter = "*"
					End If
				End If


				' Trims spaces around each column name, so 'Title, Body' yields 'Title' and
				' 'Body'.
				For m_FieldIndex = 0 To Fields.Length - 1
					Fields(m_FieldIndex) = Fields(m_FieldIndex).Trim(" ")
				Next

				'---------------------------------------------------
				'------------- All words type of search ------------
				'---------------------------------------------------

				If m_TypeOfSearch = enuTypeOfSearch.AllWords Then
					' Repeated spaces leave empty entries, which are skipped below. Keyword text
					' produced from special characters stays an ordinary word here, so 'red+car'
					' searches for red, AND and car.
					words = expression.Trim.Split(" ")

					If m_WayOfSearch = enuWayOfSearch.LikeKeyword Then

						' Every word is ANDed within a field's group, and the groups are ORed
						' together. With fields 'Title,Body', MiddleOfRecord and 'red car', the
						' first group is ( Title LIKE '%red%' AND Title LIKE '%car%' ), followed
						' by OR and the same group for Body.
						For m_FieldIndex = 0 To Fields.Length - 1
							whereClause = whereClause & " ( "

							For m_WordIndex = 0 To words.Length - 1
								If words(m_WordIndex).Trim <> "" Then
									whereClause = whereClause & Fields(m_FieldIndex) & " LIKE '" & wildcardBefore & words(m_WordIndex) & wildcardAfter & "' "
									' The separator is chosen by position in the raw split array.
									' That array came from a trimmed string, so its last entry is
									' a real word and no trailing AND is written.
									If m_WordIndex < words.Length - 1 Then
										whereClause = whereClause & " AND "
									End If
								End If
							Next

							whereClause = whereClause & " ) "

							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next

					ElseIf m_WayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
						' All words for one field go into a single CONTAINS literal, each in
						' double quotes so the engine reads it as one term with its * wildcard.
						' With MiddleOfRecord, 'red car' gives CONTAINS (Title, '"*red*" AND
						' "*car*"' ).
						For m_FieldIndex = 0 To Fields.Length - 1
							'Start the like field, and enclose it in the Contains function
							whereClause = whereClause & " CONTAINS (" & Fields(m_FieldIndex) & ", '"
							'Loop through each field
							For m_WordIndex = 0 To words.Length - 1
								'If the part of the field we are using does not equal "", then
								'create the like phrase
								If words(m_WordIndex).Trim <> "" Then
									'This section is added so only one set of quotes surround the entire
									'search
									whereClause = whereClause & ControlChars.Quote & wildcardBefore & words(m_WordIndex) & wildcardAfter & ControlChars.Quote
									'If we are not on the last split portion, then add an And so the user
									'does not have to enter it
									If m_WordIndex < words.Length - 1 Then
										whereClause = whereClause & " AND "
									Else
										' The closing apostrophe comes only after the last word,
										' so the literal stays open across all the words of the
										' field.
										whereClause = whereClause & "' "
									End If
								End If
							Next
							whereClause = whereClause & ")"
							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next
					End If

					'---------------------------------------------------
					'------------- Any word type of search -------------
					'---------------------------------------------------

				ElseIf m_TypeOfSearch = enuTypeOfSearch.AnyWord Then
					' The layout is the same as AllWords, but the words inside each field group
					' are joined with OR.
					words = expression.Trim.Split(" ")

					If m_WayOfSearch = enuWayOfSearch.LikeKeyword Then
						words = expression.Trim.Split(" ")
						For m_FieldIndex = 0 To Fields.Length - 1
							whereClause = whereClause & " ( "
							For m_WordIndex = 0 To words.Length - 1
								If words(m_WordIndex).Trim <> "" Then
									whereClause = whereClause & Fields(m_FieldIndex) & " LIKE '" & wildcardBefore & words(m_WordIndex) & wildcardAfter & "'"
									If m_WordIndex < words.Length - 1 Then
										whereClause = whereClause & " OR "
									End If
								End If
							Next
							whereClause = whereClause & " ) "

							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next
					ElseIf m_WayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
						For m_FieldIndex = 0 To Fields.Length - 1
							'Start the like field, and enclose it in the Contains function
							whereClause = whereClause & " CONTAINS (" & Fields(m_FieldIndex) & ", '"
							'Loop through each field
							For m_WordIndex = 0 To words.Length - 1
								'If the part of the field we are using does not equal "", then
								'create the like phrase
								If words(m_WordIndex).Trim <> "" Then
									'This section is added so only one set of quotes surround the entire
									'search
									whereClause = whereClause & ControlChars.Quote & wildcardBefore & words(m_WordIndex) & wildcardAfter & ControlChars.Quote
									'If we are not on the last split portion, then add an Or so the user
									'does not have to enter it
									If m_WordIndex < words.Length - 1 Then
										whereClause = whereClause & " OR "
									Else
										whereClause = whereClause & "' "
									End If
								End If
							Next
							whereClause = whereClause & ")"
							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next
					End If

					'---------------------------------------------------------------
					'------------- Exact phrase type of search        --------------
					'---------------------------------------------------------------
				ElseIf m_TypeOfSearch = enuTypeOfSearch.ExactPhrase Then
					' The whole cleaned text, including its spaces and any keyword text, becomes
					' one pattern per column. For example, MiddleOfRecord gives Title LIKE '%red
					' car%' OR Body LIKE '%red car%'.
					If m_WayOfSearch = enuWayOfSearch.LikeKeyword Then
						Phrase = expression
						For m_FieldIndex = 0 To Fields.Length - 1
							whereClause = whereClause & Fields(m_FieldIndex) & " LIKE '" & wildcardBefore & Phrase & wildcardAfter & "'"
							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next
					ElseIf m_WayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
						Phrase = expression
						For m_FieldIndex = 0 To Fields.Length - 1
							' The phrase sits in double quotes inside the CONTAINS literal, so the
							' full-text engine matches its words as one phrase.
							whereClause = whereClause & " CONTAINS ( " & Fields(m_FieldIndex) & ", ' " & ControlChars.Quote & wildcardBefore & Phrase & wildcardAfter & ControlChars.Quote & " ') "
							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next
					End If

					'---------------------------------------------------
					'------------- Expression type of search -----------
					'---------------------------------------------------
				ElseIf m_TypeOfSearch = enuTypeOfSearch.Expression Then
					' The scanner reads the text one character at a time for each field. Ordinary
					' characters build currentWord, and a space, parenthesis, '*' or double quote
					' ends it. The ended word is then treated as an AND/OR keyword, the NOT
					' keyword or a search term. Each term is tested as '%word%' whatever
					' WhereToSearch says.
					If m_WayOfSearch = enuWayOfSearch.LikeKeyword Then
						'+, | and - special characters are used
						expression = expression.Trim
						chars = expression.ToCharArray
						previousWord = ""
						currentWord = ""
						' openParentheses counts '(' written but not yet closed. cont is True
						' inside double quotes, and isPrefix is True after NOT until the next term
						' uses it.
						openParentheses = 0
						cont = False
						isPrefix = False

						For m_FieldIndex = 0 To Fields.Length - 1
							whereClause = whereClause & " ( "
							For m_WordIndex = 0 To chars.Length - 1
								' While cont is True every character joins the word, spaces
								' included, so a quoted "red car" becomes the single term red car.
								' The closing quote only clears cont and is not added.
								If (chars(m_WordIndex).ToString <> " " And _
									chars(m_WordIndex).ToString <> "(" And _
									chars(m_WordIndex).ToString <> ")" And _
									chars(m_WordIndex).ToString <> "*" And _
									chars(m_WordIndex).ToString <> ControlChars.Quote) Or _
									cont Then
									'string of characters
									If chars(m_WordIndex).ToString <> ControlChars.Quote Then
										currentWord = currentWord & chars(m_WordIndex).ToString
									Else
										cont = False
									End If
								ElseIf currentWord.ToUpper = m_KeywordAND Or currentWord.ToUpper = m_KeywordOR Then
									'separator of words
									If Not (previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordNOT Or previousWord = "") Then
										' An operator is written only when the previous item was a
										' term, so a leading operator is dropped and 'a OR OR b'
										' becomes 'a OR b'. Storing the keyword in previousWord
										' stops a default operator from being added before the
										' next term.
										If currentWord.ToUpper = m_KeywordAND Then
											whereClause = whereClause & " AND "
										ElseIf currentWord.ToUpper = m_KeywordOR Then
											whereClause = whereClause & " OR "
										Else
											whereClause = whereClause & " greška: " & currentWord.ToUpper & " "
										End If
									End If

									If currentWord <> "" Then
										previousWord = currentWord
									End If
									currentWord = ""
								ElseIf currentWord.ToUpper = m_KeywordNOT Then
									'operator NOT
									isPrefix = True
									' NOT leaves previousWord unchanged. So 'a NOT b' still gets
									' the default operator, giving a LIKE test AND a NOT LIKE
									' test, while 'a OR NOT b' gets no default operator.
									currentWord = ""
								Else
									'complete word
									If currentWord <> "" Then
										' A term that follows another term gets DefaultOperator
										' between them. Empty words from doubled spaces or
										' consecutive separators are skipped.
										If Not (previousWord = "" Or previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordNOT) Then
											If m_DefaultOperator = enuDefaultOperator._AND Then
												whereClause = whereClause & " AND "
											ElseIf m_DefaultOperator = enuDefaultOperator._OR Then
												whereClause = whereClause & " OR "
											End If
										End If

										If Not isPrefix Then
											whereClause = whereClause & " " & Fields(m_FieldIndex) & " LIKE '%" & currentWord & "%' "
											previousWord = currentWord
										Else
											whereClause = whereClause & " " & Fields(m_FieldIndex) & " NOT LIKE '%" & currentWord & "%' "
											previousWord = currentWord
											isPrefix = False
										End If
									End If
									currentWord = ""

									' A '(' after a term first adds the default operator and
									' records it as previousWord, so the first term inside the
									' group gets no extra operator. For 'a (b c)' with _AND the
									' output is a LIKE, AND, (, b LIKE, AND, c LIKE, ).
									If chars(m_WordIndex).ToString = "(" Then
										If Not (previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordNOT Or previousWord = "") Then
											If m_DefaultOperator = enuDefaultOperator._AND Then
												whereClause = whereClause & " AND "
												previousWord = m_KeywordAND
											ElseIf m_DefaultOperator = enuDefaultOperator._OR Then
												whereClause = whereClause & " OR "
												previousWord = m_KeywordOR
											End If
										End If
										whereClause = whereClause & "("
										openParentheses = openParentheses + 1
									ElseIf chars(m_WordIndex).ToString = ")" Then
										' A ')' with nothing open is dropped, which keeps the
										' parentheses in the output balanced.
										If openParentheses > 0 Then
											whereClause = whereClause & ")"
											openParentheses = openParentheses - 1
										End If
									ElseIf chars(m_WordIndex).ToString = ControlChars.Quote Then
										' An opening quote sets cont here. The matching close is
										' handled in the first branch, because cont sends every
										' later character there.
										If cont Then
											cont = False
										Else
											cont = True
										End If

									End If
								End If

								' On the last character the pending word is flushed, since no
								' separator will follow. A trailing keyword or NOT is dropped, and
								' any open parentheses are closed. For example, 'red -car' becomes
								' 'red  NOT car' and yields Title LIKE '%red%' AND Title NOT LIKE
								' '%car%' inside the field's group.
								If m_WordIndex = chars.Length - 1 Then
									If currentWord.ToUpper = m_KeywordAND Or currentWord.ToUpper = m_KeywordOR Or currentWord.ToUpper = m_KeywordNOT Or currentWord = "" Then
										'there is no separtor created or completed word, so parentheses must be closed
										Do While openParentheses > 0
											whereClause = whereClause & ")"
											openParentheses = openParentheses - 1
										Loop
									Else
										If Not (previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordNOT) And previousWord <> "" Then
											If m_DefaultOperator = enuDefaultOperator._AND Then
												whereClause = whereClause & " AND "
											ElseIf m_DefaultOperator = enuDefaultOperator._OR Then
												whereClause = whereClause & " OR "
											End If
										End If

										If Not isPrefix Then
											whereClause = whereClause & " " & Fields(m_FieldIndex) & " LIKE '%" & currentWord & "%' "
										Else
											whereClause = whereClause & " " & Fields(m_FieldIndex) & " NOT LIKE '%" & currentWord & "%' "
											isPrefix = False
										End If

										If currentWord <> "" Then
											previousWord = currentWord
										End If
										currentWord = ""

										Do While openParentheses > 0
											whereClause = whereClause & ")"
											openParentheses = openParentheses - 1
										Loop
									End If
								End If
							Next
							' Word state is reset before the next field, so operators do not carry
							' over between field groups. The whole character scan repeats for each
							' field.
							currentWord = ""
							previousWord = ""

							whereClause = whereClause & " ) "

							'If not last field, add OR
							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If

						Next


						'---------------------------------------------------
						'------------- Expression type of search (MS SQL Full text search)
						'---------------------------------------------------
					ElseIf m_WayOfSearch = enuWayOfSearch.MSSQLFullTextSearch Then
						' This uses the same scanner as the LIKE branch, but '*' stays part of a
						' word so it can act as a full-text prefix wildcard. Each term becomes
						' CONTAINS(field, 'word') or NOT CONTAINS, with no WhereToSearch
						' wildcards.
						expression = expression.Trim
						chars = expression.ToCharArray
						previousWord = ""
						currentWord = ""
						openParentheses = 0
						cont = False
						isPrefix = False

						For m_FieldIndex = 0 To Fields.Length - 1
							whereClause = whereClause & " ( "
							For m_WordIndex = 0 To chars.Length - 1
								If (chars(m_WordIndex).ToString <> " " And _
									chars(m_WordIndex).ToString <> "(" And _
									chars(m_WordIndex).ToString <> ")" And _
									chars(m_WordIndex).ToString <> ControlChars.Quote) Or _
									cont Then
									'string of characters
									If chars(m_WordIndex).ToString <> ControlChars.Quote Then
										currentWord = currentWord & chars(m_WordIndex).ToString
									Else
										cont = False
									End If
								ElseIf currentWord.ToUpper = m_KeywordAND Or currentWord.ToUpper = m_KeywordOR Then
									'separator of words
									If Not (previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordNOT Or previousWord = "") Then
										If currentWord.ToUpper = m_KeywordAND Then
											whereClause = whereClause & " AND "
										ElseIf currentWord.ToUpper = m_KeywordOR Then
											whereClause = whereClause & " OR "
										Else
											whereClause = whereClause & " " & currentWord.ToUpper & " "
										End If
									End If

									If currentWord <> "" Then
										previousWord = currentWord
									End If
									currentWord = ""
								ElseIf currentWord.ToUpper = m_KeywordNOT Then
									'operator NOT
									isPrefix = True
									currentWord = ""
								Else
									'complete word
									If currentWord <> "" And currentWord.Trim("*") <> "" And currentWord.Trim("?") <> "" Then
										' Only reached for words not made solely of '*' or solely
										' of '?', so a lone wildcard never becomes its own
										' CONTAINS term.
										If Not (previousWord = "" Or previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordNOT) Then
											If m_DefaultOperator = enuDefaultOperator._AND Then
												whereClause = whereClause & " AND "
											ElseIf m_DefaultOperator = enuDefaultOperator._OR Then
												whereClause = whereClause & " OR "
											End If
										End If

										If Not isPrefix Then
											whereClause = whereClause & " CONTAINS(" & Fields(m_FieldIndex) & ", '" & currentWord & "') "
											previousWord = currentWord
										Else
											whereClause = whereClause & " NOT CONTAINS(" & Fields(m_FieldIndex) & ", '" & currentWord & "') "
											previousWord = currentWord
											isPrefix = False
										End If
									End If
									currentWord = ""

									If chars(m_WordIndex).ToString = "(" Then
										If Not (previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordNOT Or previousWord = "") Then
											If m_DefaultOperator = enuDefaultOperator._AND Then
												whereClause = whereClause & " AND "
												previousWord = m_KeywordAND
											ElseIf m_DefaultOperator = enuDefaultOperator._OR Then
												whereClause = whereClause & " OR "
												previousWord = m_KeywordOR
											End If
										End If
										whereClause = whereClause & "("
										openParentheses = openParentheses + 1
									ElseIf chars(m_WordIndex).ToString = ")" Then
										If openParentheses > 0 Then
											whereClause = whereClause & ")"
											openParentheses = openParentheses - 1
										End If
									ElseIf chars(m_WordIndex).ToString = ControlChars.Quote Then
										If cont Then
											cont = False
										Else
											cont = True
										End If

									End If
								End If

								If m_WordIndex = chars.Length - 1 Then
									' Wildcard-only words are also dropped at the end of the text,
									' where the only remaining step is closing open parentheses.
									If currentWord.ToUpper = m_KeywordAND Or currentWord.ToUpper = m_KeywordOR Or currentWord.ToUpper = m_KeywordNOT Or currentWord = "" Or currentWord.Trim("*") = "" Or currentWord.Trim("?") = "" Then
										'there is no separtor created or completed word, so parentheses must be closed
										Do While openParentheses > 0
											whereClause = whereClause & ")"
											openParentheses = openParentheses - 1
										Loop
									Else
										If Not (previousWord.ToUpper = m_KeywordAND Or previousWord.ToUpper = m_KeywordOR Or previousWord.ToUpper = m_KeywordNOT Or previousWord = "") Then
											If m_DefaultOperator = enuDefaultOperator._AND Then
												whereClause = whereClause & " AND "
											ElseIf m_DefaultOperator = enuDefaultOperator._OR Then
												whereClause = whereClause & " OR "
											End If
										End If

										If Not isPrefix Then
											whereClause = whereClause & " CONTAINS(" & Fields(m_FieldIndex) & ", '" & currentWord & "') "
										Else
											whereClause = whereClause & " NOT CONTAINS(" & Fields(m_FieldIndex) & ", '" & currentWord & "') "
											isPrefix = False
										End If

										If currentWord <> "" Then
											previousWord = currentWord
										End If
										currentWord = ""

										Do While openParentheses > 0
											whereClause = whereClause & ")"
											openParentheses = openParentheses - 1
										Loop
									End If
								End If
							Next
							currentWord = ""
							previousWord = ""
							whereClause = whereClause & " ) "

							If m_FieldIndex < Fields.Length - 1 Then
								whereClause = whereClause & " OR "
							End If
						Next
					End If
				End If


				' Reached only when no exception occurred. The Exit Try taken for empty text skips
				' this line and keeps the empty string.
				getWhereClause = whereClause

			Catch
			End Try

		End Function

#End Region


	End Class

End Namespace
