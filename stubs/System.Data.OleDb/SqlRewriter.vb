' Stands in for SQL Server's OLE DB provider, handing the work on to SQLite: this part turns the
' T-SQL the library's statements use, where SQLite lacks it, into SQLite SQL. Everything else is
' passed through unchanged, and text inside quotes is never touched.
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Namespace Global.System.Data.OleDb

    Friend Module SqlRewriter

        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant

        ''' <summary>
        ''' SQLite has no IDENTITY_INSERT setting, so each SET IDENTITY_INSERT line outside quotes
        ''' is removed together with its line break.
        ''' </summary>
        Private ReadOnly IdentityInsert As New Regex("^[ \t]*SET\s+IDENTITY_INSERT\s+\S+\s+(ON|OFF)[ \t]*(\r?\n)?", Opts Or RegexOptions.Multiline)
        ''' <summary>
        ''' SQLite's ifnull returns the fallback as it is given. SQL Server's ISNULL converts the
        ''' fallback to the type of its first argument, so a long fallback can be cut short there
        ''' but not here.
        ''' </summary>
        Private ReadOnly IsNullCall As New Regex("\bisnull(?=\s*\()", Opts)
        ''' <summary>
        ''' Only a varchar target is rewritten. A convert to any other type, or a convert with a
        ''' style argument, reaches SQLite unchanged.
        ''' </summary>
        Private ReadOnly ConvertCall As New Regex("\bconvert\s*\(\s*(varchar(\s*\(\s*\d+\s*\))?)\s*,", Opts)
        Private ReadOnly DayTrunc As New Regex("\bdateadd\s*\(\s*(d|dd|day)\s*,\s*0\s*,\s*datediff\s*\(\s*(d|dd|day)\s*,\s*0\s*,", Opts)
        ''' <summary>
        ''' Only the parenthesized form top(N) is matched. TOP N without parentheses and TOP ...
        ''' PERCENT, both valid in SQL Server, pass through unchanged.
        ''' </summary>
        Private ReadOnly TopN As New Regex("\bselect(\s+distinct)?\s+(top\s*\(\s*(\d+)\s*\))", Opts)

        Public Function Rewrite(sql As String) As String
            Dim s As String = If(sql, "")
            s = ReplaceOutsideQuotes(s, IdentityInsert, Function(m) "")
            s = Unwrap(s)
            s = Concatenation(s)
            s = ReplaceOutsideQuotes(s, IsNullCall, Function(m) "ifnull")
            s = ConvertToCast(s)
            s = DateAddDay(s)
            s = TopToLimit(s)
            Return s
        End Function

        ' ---- rules ----

        ''' <summary>(select ...) as a whole statement: drop the outer parentheses.</summary>
        Private Function Unwrap(s As String) As String
            Do
                Dim t As String = s.Trim()
                If Not t.StartsWith("(") OrElse CloseOf(t, 0, QuoteMask(t)) <> t.Length - 1 Then Return s
                s = t.Substring(1, t.Length - 2)
            Loop
        End Function

        ''' <summary>'+' with a string operand on either side becomes '||'; numeric '+' stays.</summary>
        Private Function Concatenation(s As String) As String
            Dim mask As Boolean() = QuoteMask(s)
            Dim plusAt As New List(Of Integer)
            For i As Integer = 0 To s.Length - 1
                If s(i) = "+"c AndAlso Not mask(i) AndAlso (StringBefore(s, i, mask) OrElse StringAfter(s, i, mask)) Then plusAt.Add(i)
            Next
            For n As Integer = plusAt.Count - 1 To 0 Step -1
                s = s.Substring(0, plusAt(n)) & "||" & s.Substring(plusAt(n) + 1)
            Next
            Return s
        End Function

        ''' <summary>convert(varchar[(n)], x) becomes cast(x as varchar[(n)]).</summary>
        Private Function ConvertToCast(s As String) As String
            Do
                Dim mask As Boolean() = QuoteMask(s)
                Dim m As Match = FirstMatch(ConvertCall, s, mask)
                If m Is Nothing Then Return s
                Dim open As Integer = s.IndexOf("("c, m.Index)
                Dim close As Integer = CloseOf(s, open, mask)
                If close < 0 Then Return s
                Dim x As String = s.Substring(m.Index + m.Length, close - m.Index - m.Length).Trim()
                ' SQLite ignores the (n) of varchar(n), so this cast does not shorten text to n
                ' characters. SQL Server's convert does shorten it, and it uses a length of 30
                ' when no n is given.
                s = s.Substring(0, m.Index) & "cast(" & x & " as " & m.Groups(1).Value & ")" & s.Substring(close + 1)
            Loop
        End Function

        ''' <summary>
        ''' DATEADD(D, 0, DATEDIFF(D, 0, x)) (x at midnight) becomes that day at midnight in the text form
        ''' bound DateTimes take: strftime('%Y-%m-%d 00:00:00', x).
        ''' </summary>
        Private Function DateAddDay(s As String) As String
            Do
                Dim mask As Boolean() = QuoteMask(s)
                Dim m As Match = FirstMatch(DayTrunc, s, mask)
                If m Is Nothing Then Return s
                Dim innerClose As Integer = CloseOf(s, s.LastIndexOf("("c, m.Index + m.Length - 1), mask)
                If innerClose < 0 Then Return s
                Dim outerClose As Integer = NextCode(s, innerClose + 1)
                If outerClose < 0 OrElse s(outerClose) <> ")"c Then Return s
                Dim x As String = s.Substring(m.Index + m.Length, innerClose - m.Index - m.Length).Trim()
                s = s.Substring(0, m.Index) & "strftime('%Y-%m-%d 00:00:00', " & x & ")" & s.Substring(outerClose + 1)
            Loop
        End Function

        ''' <summary>select top(N) ... becomes select ... limit N, at the end of its own select (subqueries too).</summary>
        Private Function TopToLimit(s As String) As String
            Do
                Dim mask As Boolean() = QuoteMask(s)
                Dim m As Match = FirstMatch(TopN, s, mask)
                If m Is Nothing Then Return s
                Dim top As Group = m.Groups(2)
                ' The select ends at the ')' closing the group it sits in, or at the end of the text.
                Dim depth As Integer = 0, endAt As Integer = s.Length
                For i As Integer = top.Index + top.Length To s.Length - 1
                    If mask(i) Then Continue For
                    If s(i) = "("c Then depth += 1
                    If s(i) = ")"c Then
                        If depth = 0 Then endAt = i : Exit For
                        depth -= 1
                    End If
                Next
                ' When no enclosing ')' is found, the limit is placed before any trailing
                ' whitespace, so "select top(5) a from t " becomes "select a from t limit 5 ".
                If endAt = s.Length Then endAt = s.TrimEnd().Length
                Dim limit As String = " limit " & m.Groups(3).Value
                s = s.Substring(0, top.Index) & " " & s.Substring(top.Index + top.Length, endAt - top.Index - top.Length) & limit & s.Substring(endAt)
            Loop
        End Function

        ' ---- string operands of '+' ----

        Private Function StringBefore(s As String, plus As Integer, mask As Boolean()) As Boolean
            Dim j As Integer = plus - 1
            While j >= 0 AndAlso Char.IsWhiteSpace(s(j))
                j -= 1
            End While
            If j < 0 Then Return False
            If s(j) = "'"c AndAlso mask(j) Then Return True
            If s(j) <> ")"c Then Return False
            Dim open As Integer = OpenOf(s, j, mask)
            If open < 0 Then Return False
            Dim k As Integer = open - 1
            While k >= 0 AndAlso Char.IsWhiteSpace(s(k))
                k -= 1
            End While
            Dim nameEnd As Integer = k + 1
            While k >= 0 AndAlso (Char.IsLetterOrDigit(s(k)) OrElse s(k) = "_"c)
                k -= 1
            End While
            Return IsStringCall(s.Substring(k + 1, nameEnd - k - 1), s, open, j, mask)
        End Function

        Private Function StringAfter(s As String, plus As Integer, mask As Boolean()) As Boolean
            Dim k As Integer = NextCode(s, plus + 1)
            If k < 0 Then Return False
            If s(k) = "'"c Then Return True
            Dim nameStart As Integer = k
            While k < s.Length AndAlso (Char.IsLetterOrDigit(s(k)) OrElse s(k) = "_"c)
                k += 1
            End While
            Dim open As Integer = NextCode(s, k)
            If open < 0 OrElse s(open) <> "("c Then Return False
            Dim close As Integer = CloseOf(s, open, mask)
            Return close > 0 AndAlso IsStringCall(s.Substring(nameStart, k - nameStart), s, open, close, mask)
        End Function

        ''' <summary>convert(varchar..., x), or isnull/ifnull(x, '...') with a string literal fallback.</summary>
        Private Function IsStringCall(name As String, s As String, open As Integer, close As Integer, mask As Boolean()) As Boolean
            Dim args As List(Of String) = Arguments(s, open, close, mask)
            Select Case name.ToLowerInvariant()
                Case "convert"
                    Return args(0).Trim().StartsWith("varchar", StringComparison.OrdinalIgnoreCase)
                Case "isnull", "ifnull"
                    Return args.Count = 2 AndAlso args(1).Trim().StartsWith("'")
            End Select
            Return False
        End Function

        ' ---- scanning helpers (quotes are skipped through the mask) ----

        ''' <summary>True for every character of a quoted literal, quotes included ('' inside stays covered).</summary>
        Private Function QuoteMask(s As String) As Boolean()
            Dim mask(s.Length - 1) As Boolean
            Dim inQuote As Boolean = False
            For i As Integer = 0 To s.Length - 1
                If s(i) = "'"c Then
                    mask(i) = True
                    inQuote = Not inQuote
                Else
                    mask(i) = inQuote
                End If
            Next
            Return mask
        End Function

        Private Function ReplaceOutsideQuotes(s As String, re As Regex, by As Func(Of Match, String)) As String
            Dim mask As Boolean() = QuoteMask(s)
            Return re.Replace(s, Function(m) If(mask(m.Index), m.Value, by(m)))
        End Function

        Private Function FirstMatch(re As Regex, s As String, mask As Boolean()) As Match
            Dim m As Match = re.Match(s)
            While m.Success AndAlso mask(m.Index)
                m = m.NextMatch()
            End While
            Return If(m.Success, m, Nothing)
        End Function

        Private Function NextCode(s As String, from As Integer) As Integer
            For i As Integer = from To s.Length - 1
                If Not Char.IsWhiteSpace(s(i)) Then Return i
            Next
            Return -1
        End Function

        Private Function CloseOf(s As String, open As Integer, mask As Boolean()) As Integer
            Dim depth As Integer = 0
            For i As Integer = open To s.Length - 1
                If mask(i) Then Continue For
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Return -1
        End Function

        Private Function OpenOf(s As String, close As Integer, mask As Boolean()) As Integer
            Dim depth As Integer = 0
            For i As Integer = close To 0 Step -1
                If mask(i) Then Continue For
                If s(i) = ")"c Then depth += 1
                If s(i) = "("c Then
                    depth -= 1
                    If depth = 0 Then Return i
                End If
            Next
            Return -1
        End Function

        ''' <summary>The top-level comma-separated arguments between open and close.</summary>
        Private Function Arguments(s As String, open As Integer, close As Integer, mask As Boolean()) As List(Of String)
            Dim args As New List(Of String)
            Dim depth As Integer = 0, start As Integer = open + 1
            For i As Integer = open + 1 To close - 1
                If mask(i) Then Continue For
                If s(i) = "("c Then depth += 1
                If s(i) = ")"c Then depth -= 1
                If s(i) = ","c AndAlso depth = 0 Then
                    args.Add(s.Substring(start, i - start))
                    start = i + 1
                End If
            Next
            args.Add(s.Substring(start, close - start))
            Return args
        End Function

    End Module

End Namespace
