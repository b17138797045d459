' Stand-in for the Microsoft Jet 4.0 OLE DB engine (MS Access .mdb files): this part rewrites the
' Jet SQL that the program sends into SQLite SQL. Only the forms found in the program are covered:
' #date# literals, TOP n, Delete * From, True/False, & concatenation, ? parameters, IsNull(), Now
' without parentheses and Sum over whole numbers (a Double in Jet). Everything else passes through unchanged.

''' <summary>
''' The result of translating one Jet statement: the SQLite text, the column each ? is compared
''' with or inserted into (Nothing when unknown), for each result column the column it sums (if
''' it is Sum(column)), the first table named, and table -> alias.
''' </summary>
Public Class JetStatement
    Public Text As String
    Public TableName As String
    Public ParamColumns As New List(Of String)
    Public SumColumns As New List(Of String)
    Public Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
End Class

Public Module JetSql

    ''' <summary>Dates are stored as this text so that they sort and compare in time order.</summary>
    Public Const DateFormat As String = "yyyy-MM-dd HH:mm:ss"

    Private ReadOnly UsCulture As CultureInfo = CultureInfo.GetCultureInfo("en-US")

    Private Enum TokenKind
        Space
        Str
        DateLit
        Bracket
        Word
        Number
        Param
        Symbol
    End Enum

    Private Class Token
        Public Kind As TokenKind
        Public Text As String
        Public Sub New(k As TokenKind, t As String)
            Kind = k
            Text = t
        End Sub
        Public Function IsWord(w As String) As Boolean
            Return Kind = TokenKind.Word AndAlso String.Equals(Text, w, StringComparison.OrdinalIgnoreCase)
        End Function
        Public Function IsSym(s As String) As Boolean
            Return Kind = TokenKind.Symbol AndAlso Text = s
        End Function
    End Class

    Public Function FormatDate(d As DateTime) As String
        Return d.ToString(DateFormat, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads a date as Jet does: month first (#3/7/2024# is March 7th), with or without a time and
    ''' AM/PM; a first number over 12 is read as the day. The stored form is read back too.
    ''' </summary>
    Public Function ParseDate(text As String) As DateTime
        Dim d As DateTime
        text = text.Trim()
        If DateTime.TryParseExact(text, DateFormat, CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then Return d
        If DateTime.TryParse(text, UsCulture, DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        If DateTime.TryParse(text, CultureInfo.GetCultureInfo("en-GB"), DateTimeStyles.AllowWhiteSpaces, d) Then Return d
        Throw New FormatException("Syntax error in date in query expression '#" & text & "#'.")
    End Function

    Private Function Tokenize(sql As String) As List(Of Token)
        Dim list As New List(Of Token)
        Dim i As Integer = 0
        While i < sql.Length
            Dim c As Char = sql(i)
            Dim start As Integer = i
            If Char.IsWhiteSpace(c) Then
                While i < sql.Length AndAlso Char.IsWhiteSpace(sql(i))
                    i += 1
                End While
                list.Add(New Token(TokenKind.Space, sql.Substring(start, i - start)))
            ElseIf c = "'"c OrElse c = """"c Then
                ' Jet takes "text" as a string literal too; it goes out in single quotes.
                Dim sb As New System.Text.StringBuilder()
                i += 1
                While i < sql.Length
                    If sql(i) = c Then
                        If i + 1 < sql.Length AndAlso sql(i + 1) = c Then
                            sb.Append(c)
                            i += 2
                            Continue While
                        End If
                        Exit While
                    End If
                    sb.Append(sql(i))
                    i += 1
                End While
                i += 1
                list.Add(New Token(TokenKind.Str, "'" & sb.ToString().Replace("'", "''") & "'"))
            ElseIf c = "#"c Then
                Dim e As Integer = sql.IndexOf("#"c, i + 1)
                If e < 0 Then Throw New FormatException("Syntax error in date in query expression.")
                list.Add(New Token(TokenKind.DateLit, sql.Substring(i + 1, e - i - 1)))
                i = e + 1
            ElseIf c = "["c Then
                Dim e As Integer = sql.IndexOf("]"c, i + 1)
                If e < 0 Then e = sql.Length - 1
                list.Add(New Token(TokenKind.Bracket, sql.Substring(i, e - i + 1)))
                i = e + 1
            ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c)
                    i += 1
                End While
                list.Add(New Token(TokenKind.Word, sql.Substring(start, i - start)))
            ElseIf Char.IsDigit(c) Then
                While i < sql.Length AndAlso (Char.IsDigit(sql(i)) OrElse sql(i) = "."c)
                    i += 1
                End While
                list.Add(New Token(TokenKind.Number, sql.Substring(start, i - start)))
            ElseIf c = "?"c Then
                list.Add(New Token(TokenKind.Param, "?"))
                i += 1
            Else
                list.Add(New Token(TokenKind.Symbol, c.ToString()))
                i += 1
            End If
        End While
        Return list
    End Function

    Private Function NextIndex(t As List(Of Token), i As Integer) As Integer
        i += 1
        While i < t.Count AndAlso t(i).Kind = TokenKind.Space
            i += 1
        End While
        Return i
    End Function

    Private Function PrevIndex(t As List(Of Token), i As Integer) As Integer
        i -= 1
        While i >= 0 AndAlso t(i).Kind = TokenKind.Space
            i -= 1
        End While
        Return i
    End Function

    Private Function TokenName(tok As Token) As String
        If tok.Kind = TokenKind.Bracket Then Return tok.Text.Substring(1, tok.Text.Length - 2)
        Return tok.Text
    End Function

    Private Function IsName(t As List(Of Token), i As Integer) As Boolean
        Return i >= 0 AndAlso i < t.Count AndAlso (t(i).Kind = TokenKind.Bracket OrElse (t(i).Kind = TokenKind.Word AndAlso Not Keywords.Contains(t(i).Text)))
    End Function

    Private ReadOnly Keywords As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
        "select", "from", "where", "on", "inner", "left", "right", "outer", "join", "order", "group", "by",
        "having", "union", "as", "and", "or", "not", "set", "values", "into", "limit", "is", "null", "in", "like"}

    Public Function Translate(sql As String) As JetStatement
        Dim t As List(Of Token) = Tokenize(sql)
        Dim result As New JetStatement

        ' Delete * From T -> Delete From T
        Dim first As Integer = NextIndex(t, -1)
        If first < t.Count AndAlso t(first).IsWord("delete") Then
            Dim star As Integer = NextIndex(t, first)
            If star < t.Count AndAlso t(star).IsSym("*") Then
                t.RemoveRange(first + 1, star - first)
            End If
        End If

        ' The table the statement works on, and the aliases given in FROM/JOIN lists.
        For i As Integer = 0 To t.Count - 1
            If t(i).IsWord("into") OrElse t(i).IsWord("update") OrElse t(i).IsWord("from") OrElse t(i).IsWord("join") OrElse
               (t(i).IsSym(",") AndAlso result.Aliases.Count > 0 AndAlso InFromList(t, i)) Then
                Dim n As Integer = NextIndex(t, i)
                ' FROM ((a LEFT JOIN b ...: the first table of a nested join follows the parentheses.
                While n < t.Count AndAlso t(n).IsSym("(") AndAlso Not t(i).IsWord("into")
                    n = NextIndex(t, n)
                End While
                If IsName(t, n) Then
                    Dim table As String = TokenName(t(n))
                    If result.TableName Is Nothing Then result.TableName = table
                    Dim a As Integer = NextIndex(t, n)
                    If a < t.Count AndAlso t(a).IsWord("as") Then a = NextIndex(t, a)
                    If IsName(t, a) AndAlso Not (t(i).IsWord("into") OrElse t(i).IsWord("update")) Then
                        result.Aliases(table) = TokenName(t(a))
                    ElseIf Not result.Aliases.ContainsKey(table) Then
                        result.Aliases(table) = table
                    End If
                End If
            End If
        Next

        ' Each ? gets the column it is set to or compared with, for type conversion of its value.
        Dim insertColumns As List(Of String) = InsertColumnList(t)
        Dim insertPos As Integer = 0
        Dim paramNumber As Integer = 0
        For i As Integer = 0 To t.Count - 1
            If t(i).Kind = TokenKind.Param Then
                Dim column As String = Nothing
                If insertColumns IsNot Nothing Then
                    If insertPos < insertColumns.Count Then column = insertColumns(insertPos)
                    insertPos += 1
                Else
                    Dim p As Integer = PrevIndex(t, i)
                    If p >= 0 AndAlso (t(p).IsSym("=") OrElse t(p).IsSym(">") OrElse t(p).IsSym("<")) Then
                        While p >= 0 AndAlso t(p).Kind = TokenKind.Symbol AndAlso "=<>".Contains(t(p).Text)
                            p = PrevIndex(t, p)
                        End While
                        If IsName(t, p) Then column = TokenName(t(p))
                    End If
                End If
                paramNumber += 1
                result.ParamColumns.Add(column)
                t(i) = New Token(TokenKind.Word, "@p" & paramNumber)
            End If
        Next

        For i As Integer = 0 To t.Count - 1
            Select Case t(i).Kind
                Case TokenKind.DateLit
                    t(i) = New Token(TokenKind.Str, "'" & FormatDate(ParseDate(t(i).Text)) & "'")
                Case TokenKind.Word
                    ' Jet's True is -1.
                    If t(i).IsWord("true") Then t(i) = New Token(TokenKind.Number, "-1")
                    If t(i).IsWord("false") Then t(i) = New Token(TokenKind.Number, "0")
                    ' Now written without parentheses (Update WebResSetup SET ServiceTag = Now).
                    If t(i).IsWord("now") AndAlso Not (NextIndex(t, i) < t.Count AndAlso t(NextIndex(t, i)).IsSym("(")) AndAlso
                       Not (i > 0 AndAlso t(i - 1).IsSym(".")) Then
                        t(i) = New Token(TokenKind.Word, "Now()")
                    End If
                    ' IsNull is an operator word in SQLite; the function goes by another name there.
                    If t(i).IsWord("isnull") AndAlso NextIndex(t, i) < t.Count AndAlso t(NextIndex(t, i)).IsSym("(") Then
                        t(i) = New Token(TokenKind.Word, "JetIsNull")
                    End If
                Case TokenKind.Symbol
                    If t(i).Text = "&" Then t(i) = New Token(TokenKind.Symbol, "||")
            End Select
        Next

        ' Which result columns sum a single column: Jet gives Sum of a Currency column as Currency.
        Dim sel As Integer = NextIndex(t, -1)
        If sel < t.Count AndAlso t(sel).IsWord("select") Then
            Dim depth As Integer = 0
            Dim sumColumn As String = Nothing
            For i As Integer = sel + 1 To t.Count - 1
                If t(i).IsSym("(") Then depth += 1
                If t(i).IsSym(")") Then depth -= 1
                If depth = 0 AndAlso (t(i).IsSym(",") OrElse t(i).IsWord("from")) Then
                    result.SumColumns.Add(sumColumn)
                    sumColumn = Nothing
                    If t(i).IsWord("from") Then Exit For
                End If
                If t(i).IsWord("sum") Then
                    ' Sum ( [table .] column )
                    Dim j As Integer = NextIndex(t, NextIndex(t, i))
                    Dim k As Integer = NextIndex(t, j)
                    If k < t.Count AndAlso t(k).IsSym(".") Then
                        j = NextIndex(t, k)
                        k = NextIndex(t, j)
                    End If
                    If IsName(t, j) AndAlso k < t.Count AndAlso t(k).IsSym(")") Then sumColumn = TokenName(t(j))
                End If
            Next
        End If

        ' Sum of whole numbers is a Double in Jet (SQLite would give an integer).
        For i As Integer = t.Count - 1 To 0 Step -1
            If t(i).IsWord("sum") Then
                Dim open As Integer = NextIndex(t, i)
                If open < t.Count AndAlso t(open).IsSym("(") Then
                    Dim close As Integer = MatchingParen(t, open)
                    t.Insert(close + 1, New Token(TokenKind.Symbol, "*1.0)"))
                    t.Insert(i, New Token(TokenKind.Symbol, "("))
                End If
            End If
        Next

        ' SELECT [DISTINCT] TOP n ... -> SELECT [DISTINCT] ... LIMIT n, at the end of that SELECT.
        For i As Integer = t.Count - 1 To 0 Step -1
            If t(i).IsWord("select") Then
                Dim n As Integer = NextIndex(t, i)
                If n < t.Count AndAlso (t(n).IsWord("distinct") OrElse t(n).IsWord("distinctrow")) Then
                    If t(n).IsWord("distinctrow") Then t(n) = New Token(TokenKind.Word, "DISTINCT")
                    n = NextIndex(t, n)
                End If
                If n < t.Count AndAlso t(n).IsWord("top") Then
                    Dim num As Integer = NextIndex(t, n)
                    Dim count As String = t(num).Text
                    Dim after As Integer = num + 1
                    t.RemoveRange(n, after - n)
                    Dim depth As Integer = 0
                    Dim e As Integer = n
                    While e < t.Count
                        If t(e).IsSym("(") Then depth += 1
                        If t(e).IsSym(")") Then
                            If depth = 0 Then Exit While
                            depth -= 1
                        End If
                        If depth = 0 AndAlso (t(e).IsSym(";") OrElse t(e).IsWord("union")) Then Exit While
                        e += 1
                    End While
                    t.Insert(e, New Token(TokenKind.Word, " LIMIT " & count & " "))
                End If
            End If
        Next

        Dim sb As New System.Text.StringBuilder()
        For Each tok As Token In t
            sb.Append(tok.Text)
        Next
        result.Text = sb.ToString()
        Return result
    End Function

    Private Function MatchingParen(t As List(Of Token), open As Integer) As Integer
        Dim depth As Integer = 0
        For i As Integer = open To t.Count - 1
            If t(i).IsSym("(") Then depth += 1
            If t(i).IsSym(")") Then
                depth -= 1
                If depth = 0 Then Return i
            End If
        Next
        Return t.Count - 1
    End Function

    ''' <summary>True when the comma at i separates tables of a FROM list (FROM a, b, c).</summary>
    Private Function InFromList(t As List(Of Token), i As Integer) As Boolean
        Dim depth As Integer = 0
        For j As Integer = i - 1 To 0 Step -1
            If t(j).IsSym(")") Then depth += 1
            If t(j).IsSym("(") Then
                If depth = 0 Then Return False
                depth -= 1
            End If
            If depth = 0 AndAlso t(j).Kind = TokenKind.Word Then
                If t(j).IsWord("from") Then Return True
                If Keywords.Contains(t(j).Text) AndAlso Not t(j).IsWord("as") Then Return False
            End If
        Next
        Return False
    End Function

    ''' <summary>The column list of INSERT INTO t (a, b) VALUES (...), or Nothing.</summary>
    Private Function InsertColumnList(t As List(Of Token)) As List(Of String)
        Dim i As Integer = NextIndex(t, -1)
        If i >= t.Count OrElse Not t(i).IsWord("insert") Then Return Nothing
        While i < t.Count AndAlso Not t(i).IsSym("(")
            i += 1
        End While
        Dim cols As New List(Of String)
        i += 1
        While i < t.Count AndAlso Not t(i).IsSym(")")
            If t(i).Kind = TokenKind.Word OrElse t(i).Kind = TokenKind.Bracket Then cols.Add(TokenName(t(i)))
            i += 1
        End While
        Return cols
    End Function

End Module
