' Stand-in: a working replacement for System.Data.OleDb with the ACE Excel provider
' (Microsoft.ACE.OLEDB.12.0), for builds not on Windows. This is the small query engine behind
' OleDbCommand. It answers the query forms the program sends, and no others:
'   SELECT [DISTINCT] * | item, item, ...   (item: column, or sum/max/count/first(column), each with [AS alias])
'   FROM [Sheet$]
'   [WHERE column = 'text' | column = ? [AND ...]]   (the ? bound in order from Parameters)
'   [GROUP BY column, column, ...]
' Keywords and names are matched without regard to case; [brackets] quote a name.

Imports System.Collections.Generic
Imports System.Globalization
Imports System.Text

Namespace Global.System.Data.OleDb

    ''' <summary>
    ''' Parse splits the statement into tokens of four kinds: words, bracketed names, quoted text,
    ''' and punctuation or ?. It then walks them once with the myPos cursor, filling the select
    ''' list, sheet name, conditions and GROUP BY columns, and counting the ? markers. Column names
    ''' are matched against a sheet only in Run, so a misspelt column passes Parse and fails when
    ''' the command executes. Run keeps the rows that meet every condition and maps each output item
    ''' to a sheet column. It then copies cells straight through or, when an aggregate, GROUP BY or
    ''' DISTINCT is present, groups rows on a typed text key and computes one value per item per
    ''' group.
    ''' </summary>
    Friend Class ExcelQuery

        Private Class SelectItem
            Public Func As String       ' "" for a plain column, else sum, max, count or first
            Public Column As String
            Public AsName As String
        End Class

        Private Class Condition
            Public Column As String
            Public Literal As Object    ' the quoted text, when not a ? marker
            Public Marker As Integer = -1 ' the position of the ? among the markers
        End Class

        Private Class Token
            Public Kind As Char         ' w word, n [name], s 'text', p punctuation or ?
            Public Text As String
        End Class

        Private IsDistinct As Boolean
        Private AllColumns As Boolean
        Private ReadOnly Items As New List(Of SelectItem)
        Private Table As String
        Private ReadOnly Conditions As New List(Of Condition)
        Private ReadOnly GroupBy As New List(Of String)
        Private Markers As Integer

        Private myTokens As List(Of Token)
        Private myPos As Integer

#Region "Parsing"

        Friend Shared Function Parse(ByVal sql As String) As ExcelQuery
            Dim q As New ExcelQuery()
            q.myTokens = Tokenize(sql)
            q.ParseSelect()
            Return q
        End Function

        Private Shared Function Tokenize(ByVal sql As String) As List(Of Token)
            Dim tokens As New List(Of Token)
            Dim i As Integer = 0
            While i < sql.Length
                Dim c As Char = sql(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "["c Then
                    Dim close As Integer = sql.IndexOf("]"c, i + 1)
                    If close < 0 Then Throw SyntaxError(sql)
                    tokens.Add(New Token With {.Kind = "n"c, .Text = sql.Substring(i + 1, close - i - 1)})
                    i = close + 1
                ElseIf c = "'"c Then
                    ' A quoted literal; '' stands for one quote. Everything else inside is taken as it is.
                    Dim text As New StringBuilder()
                    i += 1
                    Do
                        If i >= sql.Length Then Throw SyntaxError(sql)
                        If sql(i) = "'"c Then
                            If i + 1 < sql.Length AndAlso sql(i + 1) = "'"c Then
                                text.Append("'"c)
                                i += 2
                            Else
                                i += 1
                                Exit Do
                            End If
                        Else
                            text.Append(sql(i))
                            i += 1
                        End If
                    Loop
                    tokens.Add(New Token With {.Kind = "s"c, .Text = text.ToString()})
                ElseIf Char.IsLetterOrDigit(c) OrElse c = "_"c OrElse c = "$"c Then
                    Dim start As Integer = i
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c OrElse sql(i) = "$"c)
                        i += 1
                    End While
                    tokens.Add(New Token With {.Kind = "w"c, .Text = sql.Substring(start, i - start)})
                ElseIf "(),=*?".IndexOf(c) >= 0 Then
                    tokens.Add(New Token With {.Kind = "p"c, .Text = c.ToString()})
                    i += 1
                Else
                    ' Any other character, such as <, >, +, - or a double quote, throws here,
                    ' while the provider accepts comparison operators, arithmetic and
                    ' double-quoted text.
                    Throw SyntaxError(sql)
                End If
            End While
            Return tokens
        End Function

        Private Sub ParseSelect()
            ExpectWord("SELECT")
            If IsWord("DISTINCT") Then
                IsDistinct = True
                myPos += 1
            End If

            If IsPunct("*") Then
                AllColumns = True
                myPos += 1
            Else
                Do
                    Dim item As New SelectItem With {.Func = ""}
                    Dim name As String = TakeName()
                    If IsPunct("(") Then
                        item.Func = name.ToLowerInvariant()
                        ' Access SQL also has Avg, Min, Last and other aggregates; here any name
                        ' other than these four before a parenthesis throws Undefined function, as
                        ' the provider does only for names it truly lacks.
                        If item.Func <> "sum" AndAlso item.Func <> "max" AndAlso item.Func <> "count" AndAlso item.Func <> "first" Then
                            Throw New Exception("Undefined function '" & name & "' in expression.")
                        End If
                        myPos += 1
                        item.Column = TakeName()
                        ExpectPunct(")")
                    Else
                        item.Column = name
                    End If
                    If IsWord("AS") Then
                        myPos += 1
                        item.AsName = TakeName()
                    End If
                    Items.Add(item)
                    If Not IsPunct(",") Then Exit Do
                    myPos += 1
                Loop
            End If

            ExpectWord("FROM")
            Table = TakeName()

            If IsWord("WHERE") Then
                myPos += 1
                Do
                    Dim cond As New Condition With {.Column = TakeName()}
                    ExpectPunct("=")
                    If IsPunct("?") Then
                        cond.Marker = Markers
                        Markers += 1
                        myPos += 1
                    ElseIf myPos < myTokens.Count AndAlso myTokens(myPos).Kind = "s"c Then
                        cond.Literal = myTokens(myPos).Text
                        myPos += 1
                    Else
                        Throw SyntaxError()
                    End If
                    Conditions.Add(cond)
                    ' Only = joined by AND is read here. LIKE fails at the = check, < fails in
                    ' Tokenize, and OR or NOT end the loop and fail at the final check, though the
                    ' provider accepts all of them.
                    If Not IsWord("AND") Then Exit Do
                    myPos += 1
                Loop
            End If

            If IsWord("GROUP") Then
                myPos += 1
                ExpectWord("BY")
                Do
                    GroupBy.Add(TakeName())
                    If Not IsPunct(",") Then Exit Do
                    myPos += 1
                Loop
            End If

            ' An ORDER BY, HAVING or other trailing clause the provider would accept throws here.
            ' Rows therefore always come back in sheet order, and grouped rows in the order of
            ' each group's first row, never sorted.
            If myPos < myTokens.Count Then Throw SyntaxError()
        End Sub

        Private Function IsWord(ByVal word As String) As Boolean
            Return myPos < myTokens.Count AndAlso myTokens(myPos).Kind = "w"c AndAlso
                String.Equals(myTokens(myPos).Text, word, StringComparison.OrdinalIgnoreCase)
        End Function

        Private Function IsPunct(ByVal p As String) As Boolean
            Return myPos < myTokens.Count AndAlso myTokens(myPos).Kind = "p"c AndAlso myTokens(myPos).Text = p
        End Function

        Private Sub ExpectWord(ByVal word As String)
            If Not IsWord(word) Then Throw SyntaxError()
            myPos += 1
        End Sub

        Private Sub ExpectPunct(ByVal p As String)
            If Not IsPunct(p) Then Throw SyntaxError()
            myPos += 1
        End Sub

        ' A plain or [bracketed] name.
        Private Function TakeName() As String
            If myPos >= myTokens.Count OrElse (myTokens(myPos).Kind <> "w"c AndAlso myTokens(myPos).Kind <> "n"c) Then
                Throw SyntaxError()
            End If
            myPos += 1
            Return myTokens(myPos - 1).Text
        End Function

        Private Function SyntaxError() As Exception
            Dim near As String = If(myPos < myTokens.Count, myTokens(myPos).Text, "end of statement")
            Return New Exception("Syntax error in query: this stand-in for the Excel provider does not understand the statement near '" & near & "'.")
        End Function

        Private Shared Function SyntaxError(ByVal sql As String) As Exception
            Return New Exception("Syntax error in query expression '" & sql & "'.")
        End Function

#End Region

#Region "Running"

        Friend Function Run(ByVal connection As OleDbConnection, ByVal parameters As List(Of Object)) As OleDbDataReader
            Dim sheet As ExcelSheet = connection.FindSheet(Table)
            If parameters.Count < Markers Then
                Throw New Exception("No value given for one or more required parameters.")
            End If

            ' WHERE: every condition must hold.
            Dim whereColumns As New List(Of Integer)
            For Each cond As Condition In Conditions
                whereColumns.Add(ColumnIndex(sheet, cond.Column))
            Next
            Dim rows As New List(Of Object())
            For Each row As Object() In sheet.Rows
                Dim keep As Boolean = True
                For c As Integer = 0 To Conditions.Count - 1
                    Dim wanted As Object = If(Conditions(c).Marker >= 0, parameters(Conditions(c).Marker), Conditions(c).Literal)
                    If Not SameValue(row(whereColumns(c)), wanted) Then
                        keep = False
                        Exit For
                    End If
                Next
                If keep Then rows.Add(row)
            Next

            ' The output columns: every sheet column for *, else the items as listed.
            Dim outItems As New List(Of SelectItem)
            If AllColumns Then
                For Each heading As String In sheet.Columns
                    outItems.Add(New SelectItem With {.Func = "", .Column = heading})
                Next
            Else
                outItems.AddRange(Items)
            End If
            Dim names(outItems.Count - 1) As String
            Dim sources(outItems.Count - 1) As Integer
            Dim exprNumber As Integer = 1000
            For i As Integer = 0 To outItems.Count - 1
                sources(i) = ColumnIndex(sheet, outItems(i).Column)
                If outItems(i).AsName IsNot Nothing Then
                    names(i) = outItems(i).AsName
                ElseIf outItems(i).Func = "" Then
                    names(i) = sheet.Columns(sources(i))
                Else
                    names(i) = "Expr" & exprNumber.ToString()
                    exprNumber += 1
                End If
            Next

            Dim aggregated As Boolean = outItems.Exists(Function(item) item.Func <> "")
            If Not aggregated AndAlso GroupBy.Count = 0 AndAlso Not IsDistinct Then
                Dim result As New List(Of Object())
                For Each row As Object() In rows
                    Dim values(outItems.Count - 1) As Object
                    For i As Integer = 0 To outItems.Count - 1
                        values(i) = row(sources(i))
                    Next
                    result.Add(values)
                Next
                Return New OleDbDataReader(names, result)
            End If

            ' GROUP BY (or DISTINCT, which groups on every output column): plain columns must be keys.
            Dim keyColumns As New List(Of Integer)
            For Each heading As String In GroupBy
                keyColumns.Add(ColumnIndex(sheet, heading))
            Next
            If GroupBy.Count = 0 AndAlso Not aggregated Then keyColumns.AddRange(sources)
            For i As Integer = 0 To outItems.Count - 1
                If outItems(i).Func = "" AndAlso Not keyColumns.Contains(sources(i)) Then
                    Throw New Exception("You tried to execute a query that does not include the specified expression '" &
                        outItems(i).Column & "' as part of an aggregate function.")
                End If
            Next

            ' Groups keep the order in which their first row appears.
            Dim groups As New List(Of List(Of Object()))
            Dim byKey As New Dictionary(Of String, List(Of Object()))
            For Each row As Object() In rows
                Dim key As New StringBuilder()
                For Each k As Integer In keyColumns
                    key.Append(GroupKey(row(k))).Append(ChrW(0))
                Next
                Dim group As List(Of Object()) = Nothing
                If Not byKey.TryGetValue(key.ToString(), group) Then
                    group = New List(Of Object())
                    byKey.Add(key.ToString(), group)
                    groups.Add(group)
                End If
                group.Add(row)
            Next
            ' Aggregates over no rows and no GROUP BY still give one row (count 0, the rest Null).
            If groups.Count = 0 AndAlso GroupBy.Count = 0 AndAlso aggregated Then groups.Add(New List(Of Object()))

            Dim grouped As New List(Of Object())
            For Each group As List(Of Object()) In groups
                Dim values(outItems.Count - 1) As Object
                For i As Integer = 0 To outItems.Count - 1
                    values(i) = AggregateValue(outItems(i).Func, group, sources(i))
                Next
                grouped.Add(values)
            Next
            Return New OleDbDataReader(names, grouped)
        End Function

        Private Shared Function ColumnIndex(ByVal sheet As ExcelSheet, ByVal name As String) As Integer
            For i As Integer = 0 To sheet.Columns.Length - 1
                If String.Equals(sheet.Columns(i), name, StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            ' The provider takes an unknown name for a parameter it was not given.
            Throw New Exception("No value given for one or more required parameters. (The sheet '" & sheet.Name &
                "$' has no column '" & name & "'.)")
        End Function

        Private Shared Function AggregateValue(ByVal func As String, ByVal group As List(Of Object()), ByVal column As Integer) As Object
            Select Case func
                Case ""
                    Return group(0)(column)
                Case "first"
                    Return If(group.Count = 0, DBNull.Value, group(0)(column))
                Case "count"
                    Dim count As Integer = 0
                    For Each row As Object() In group
                        If row(column) IsNot DBNull.Value Then count += 1
                    Next
                    Return count
                Case "sum"
                    Dim total As Double = 0
                    Dim any As Boolean = False
                    For Each row As Object() In group
                        If row(column) IsNot DBNull.Value Then
                            Dim number As Double
                            If Not TryNumber(row(column), number) Then Throw New Exception("Data type mismatch in criteria expression.")
                            total += number
                            any = True
                        End If
                    Next
                    Return If(any, CObj(total), DBNull.Value)
                Case Else ' max
                    Dim best As Object = DBNull.Value
                    For Each row As Object() In group
                        If row(column) IsNot DBNull.Value AndAlso (best Is DBNull.Value OrElse CompareValues(row(column), best) > 0) Then
                            best = row(column)
                        End If
                    Next
                    Return best
            End Select
        End Function

#End Region

#Region "Values"

        ' Equality as the provider does it, loosely across types: text without regard to case, a
        ' number cell against text that reads as that number (InvRef 1001 = "1001"), a date likewise.
        ' Null equals nothing.
        Private Shared Function SameValue(ByVal cell As Object, ByVal wanted As Object) As Boolean
            If cell Is DBNull.Value OrElse wanted Is Nothing OrElse wanted Is DBNull.Value Then Return False
            If IsNumber(cell) OrElse IsNumber(wanted) Then
                Dim a, b As Double
                If TryNumber(cell, a) AndAlso TryNumber(wanted, b) Then Return a = b
            End If
            If TypeOf cell Is DateTime OrElse TypeOf wanted Is DateTime Then
                Dim a, b As DateTime
                If TryDate(cell, a) AndAlso TryDate(wanted, b) Then Return a = b
            End If
            Return String.Equals(Convert.ToString(cell), Convert.ToString(wanted), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function CompareValues(ByVal a As Object, ByVal b As Object) As Integer
            If IsNumber(a) AndAlso IsNumber(b) Then Return Convert.ToDouble(a).CompareTo(Convert.ToDouble(b))
            If TypeOf a Is DateTime AndAlso TypeOf b Is DateTime Then Return DirectCast(a, DateTime).CompareTo(DirectCast(b, DateTime))
            Return String.Compare(Convert.ToString(a), Convert.ToString(b), StringComparison.OrdinalIgnoreCase)
        End Function

        Private Shared Function GroupKey(ByVal value As Object) As String
            If value Is DBNull.Value Then Return "N"
            If IsNumber(value) Then Return "D" & Convert.ToDouble(value).ToString("R", CultureInfo.InvariantCulture)
            If TypeOf value Is DateTime Then Return "T" & DirectCast(value, DateTime).Ticks.ToString()
            If TypeOf value Is String Then Return "S" & DirectCast(value, String).ToUpperInvariant()
            Return "O" & Convert.ToString(value, CultureInfo.InvariantCulture)
        End Function

        Private Shared Function IsNumber(ByVal value As Object) As Boolean
            Return TypeOf value Is Double OrElse TypeOf value Is Integer OrElse TypeOf value Is Long OrElse
                TypeOf value Is Short OrElse TypeOf value Is Single OrElse TypeOf value Is Decimal
        End Function

        Private Shared Function TryNumber(ByVal value As Object, ByRef number As Double) As Boolean
            If IsNumber(value) Then
                number = Convert.ToDouble(value)
                Return True
            End If
            Dim text As String = TryCast(value, String)
            If text Is Nothing Then Return False
            Return Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, number) OrElse
                Double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, number)
        End Function

        Private Shared Function TryDate(ByVal value As Object, ByRef result As DateTime) As Boolean
            If TypeOf value Is DateTime Then
                result = DirectCast(value, DateTime)
                Return True
            End If
            Dim text As String = TryCast(value, String)
            If text Is Nothing Then Return False
            Return DateTime.TryParse(text, CultureInfo.CurrentCulture, DateTimeStyles.None, result) OrElse
                DateTime.TryParse(text, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
        End Function

#End Region

    End Class

End Namespace
