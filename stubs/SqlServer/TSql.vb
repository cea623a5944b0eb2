' Part of the stand-in for Microsoft SQL Server (see Tds.vb): turns the T-SQL that the library
' sends into PostgreSQL. Only the text changes are made here; the built-ins and behaviours that
' PostgreSQL can take on itself are in TSql.sql.
Imports System.Globalization

Module TSql

    ''' <summary>A token with the white space before it, or a group in parentheses.</summary>
    Private Class Node
        Public Lead As String = ""
        Public Text As String
        Public Kind As Char ' w word, n number, s string, p punctuation, g group, r translated text
        Public Children As New List(Of Node)
        Public CloseLead As String = ""
    End Class

    Public Function Translate(ByVal sql As String, ByVal parameters As Dictionary(Of String, Object)) As String
        Dim position As Integer = 0
        Dim nodes As List(Of Node) = Parse(sql, position)
        ' EXEC name args  ->  SELECT * FROM name(args)
        If nodes.Count > 1 AndAlso IsWord(nodes(0), "EXEC", "EXECUTE") Then
            Dim name As New StringBuilder
            Dim j As Integer = 1
            name.Append(nodes(j).Text)
            While j + 2 < nodes.Count AndAlso nodes(j + 1).Text = "."
                name.Append("." & nodes(j + 2).Text)
                j += 2
            End While
            Dim args As List(Of Node) = nodes.GetRange(j + 1, nodes.Count - j - 1)
            nodes = New List(Of Node) From {Raw("SELECT * FROM " & name.ToString() & "(" & Emit(Transform(args, parameters)).Trim() & ")")}
        End If
        ' table WITH (UPDLOCK, HOLDLOCK)  ->  the table locked against other writers until the transaction ends
        Dim locks As String = ""
        For i As Integer = nodes.Count - 2 To 1 Step -1
            If IsWord(nodes(i), "WITH") AndAlso nodes(i + 1).Kind = "g"c AndAlso nodes(i + 1).Children.Exists(Function(n) IsWord(n, "UPDLOCK", "HOLDLOCK")) Then
                ' SQL Server's UPDLOCK and HOLDLOCK lock only the rows or key range the statement
                ' reads, until the transaction ends; here the whole table named before WITH is
                ' locked instead.
                locks &= "LOCK TABLE " & nodes(i - 1).Text & " IN SHARE ROW EXCLUSIVE MODE; "
                nodes.RemoveRange(i, 2)
            End If
        Next
        Return locks & Emit(Transform(nodes, parameters))
    End Function

    Private Function Parse(ByVal sql As String, ByRef position As Integer) As List(Of Node)
        Dim nodes As New List(Of Node)
        While position < sql.Length
            Dim start As Integer = position
            While position < sql.Length AndAlso Char.IsWhiteSpace(sql(position))
                position += 1
            End While
            If position >= sql.Length Then Exit While
            Dim lead As String = sql.Substring(start, position - start)
            Dim c As Char = sql(position)
            Dim node As New Node With {.Lead = lead}
            If c = ")"c Then
                position += 1
                nodes.Add(New Node With {.Lead = lead, .Text = ")", .Kind = "p"c})
                Return nodes
            ElseIf c = "("c Then
                position += 1
                node.Kind = "g"c
                node.Children = Parse(sql, position)
                If node.Children.Count > 0 AndAlso node.Children(node.Children.Count - 1).Text = ")" Then
                    node.CloseLead = node.Children(node.Children.Count - 1).Lead
                    node.Children.RemoveAt(node.Children.Count - 1)
                End If
            ElseIf c = "'"c OrElse ((c = "N"c OrElse c = "n"c) AndAlso position + 1 < sql.Length AndAlso sql(position + 1) = "'"c) Then
                If c <> "'"c Then position += 1
                Dim quote As Integer = position
                ' A doubled quote inside the text is read as two strings in a row, which stay joined.
                Do
                    position = sql.IndexOf("'"c, position + 1) + 1
                Loop While position > 0 AndAlso position < sql.Length AndAlso sql(position) = "'"c
                If position = 0 Then position = sql.Length
                node.Text = sql.Substring(quote, position - quote)
                node.Kind = "s"c
            ElseIf Char.IsDigit(c) Then
                While position < sql.Length AndAlso (Char.IsDigit(sql(position)) OrElse sql(position) = "."c)
                    position += 1
                End While
                node.Text = sql.Substring(start + lead.Length, position - start - lead.Length)
                node.Kind = "n"c
            ElseIf Char.IsLetter(c) OrElse c = "_"c OrElse c = "@"c OrElse c = "#"c Then
                While position < sql.Length AndAlso (Char.IsLetterOrDigit(sql(position)) OrElse "_@#$".Contains(sql(position)))
                    position += 1
                End While
                node.Text = sql.Substring(start + lead.Length, position - start - lead.Length)
                node.Kind = "w"c
            Else
                Dim length As Integer = If(position + 1 < sql.Length AndAlso {"<>", "<=", ">=", "!=", "::"}.Contains(sql.Substring(position, 2)), 2, 1)
                node.Text = sql.Substring(position, length)
                node.Kind = "p"c
                position += length
            End If
            nodes.Add(node)
        End While
        Return nodes
    End Function

    Private Function Transform(ByVal nodes As List(Of Node), ByVal parameters As Dictionary(Of String, Object)) As List(Of Node)
        Dim result As New List(Of Node)
        Dim limit As String = Nothing
        Dim i As Integer = 0
        While i < nodes.Count
            Dim node As Node = nodes(i)
            Dim nextNode As Node = If(i + 1 < nodes.Count, nodes(i + 1), Nothing)
            ' Parameter values are written into the statement text as literals, where SQL Server
            ' receives them as typed values apart from the text; a name missing from the
            ' dictionary stays in the text as it is.
            If node.Kind = "w"c AndAlso node.Text.StartsWith("@") AndAlso parameters.ContainsKey(node.Text) Then
                result.Add(Raw(Literal(parameters(node.Text)), node.Lead))
            ElseIf nextNode IsNot Nothing AndAlso nextNode.Kind = "g"c AndAlso IsWord(node, "CONVERT", "DATEADD", "DATEPART") Then
                Dim args As List(Of String) = Arguments(nextNode.Children, parameters)
                Select Case node.Text.ToUpperInvariant()
                    Case "CONVERT" : result.Add(Raw(Convert(nextNode.Children, args), node.Lead))
                    Case "DATEADD" : result.Add(Raw("tsql_dateadd('" & args(0) & "', " & args(1) & ", " & args(2) & ")", node.Lead))
                    Case Else : result.Add(Raw("tsql_datepart('" & args(0) & "', " & args(1) & ")", node.Lead))
                End Select
                i += 1
            ElseIf IsWord(node, "SELECT") AndAlso IsWord(nextNode, "TOP") AndAlso i + 2 < nodes.Count AndAlso nodes(i + 2).Kind = "n"c Then
                result.Add(node)
                limit = nodes(i + 2).Text
                i += 2
            ElseIf node.Kind = "g"c Then
                node.Children = Transform(node.Children, parameters)
                result.Add(node)
            Else
                ' A number glued to a keyword ("= 0AND") is two tokens in T-SQL.
                If node.Kind = "w"c AndAlso node.Lead = "" AndAlso result.Count > 0 AndAlso result(result.Count - 1).Kind = "n"c Then node.Lead = " "
                result.Add(node)
            End If
            i += 1
        End While
        If limit IsNot Nothing Then result.Add(Raw(" LIMIT " & limit))
        Return result
    End Function

    ''' <summary>CONVERT(type[(n)], expr[, style]) as a typed call of a shim function.</summary>
    Private Function Convert(ByVal children As List(Of Node), ByVal args As List(Of String)) As String
        Dim typeName As String = children(0).Text.ToLowerInvariant()
        Dim length As String = "30"
        If children.Count > 1 AndAlso children(1).Kind = "g"c Then length = Emit(children(1).Children).Trim()
        Select Case typeName
            Case "varchar", "nvarchar", "char", "nchar"
                Return "tsql_varchar(" & args(1) & ", " & length & ", " & If(args.Count > 2, args(2), "0") & ")"
            Case "datetime", "smalldatetime", "date"
                Return "tsql_datetime(" & args(1) & ")"
            Case Else
                Return "CAST(" & args(1) & " AS " & args(0) & ")"
        End Select
    End Function

    ''' <summary>The arguments of a call, split at its top-level commas and translated.</summary>
    Private Function Arguments(ByVal children As List(Of Node), ByVal parameters As Dictionary(Of String, Object)) As List(Of String)
        Dim args As New List(Of String)
        Dim current As New List(Of Node)
        For Each child As Node In children
            If child.Kind = "p"c AndAlso child.Text = "," Then
                args.Add(Emit(Transform(current, parameters)).Trim())
                current = New List(Of Node)
            Else
                current.Add(child)
            End If
        Next
        args.Add(Emit(Transform(current, parameters)).Trim())
        Return args
    End Function

    Private Function Literal(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return "NULL"
        If TypeOf value Is String Then Return "'" & CStr(value).Replace("'", "''") & "'"
        If TypeOf value Is Byte() Then Return "'\x" & System.Convert.ToHexString(CType(value, Byte())) & "'::bytea"
        Return System.Convert.ToString(value, CultureInfo.InvariantCulture)
    End Function

    Private Function Emit(ByVal nodes As List(Of Node)) As String
        Dim text As New StringBuilder
        For Each node As Node In nodes
            text.Append(node.Lead)
            If node.Kind = "g"c Then
                text.Append("(").Append(Emit(node.Children)).Append(node.CloseLead).Append(")")
            Else
                text.Append(node.Text)
            End If
        Next
        Return text.ToString()
    End Function

    Private Function IsWord(ByVal node As Node, ByVal ParamArray words As String()) As Boolean
        Return node IsNot Nothing AndAlso node.Kind = "w"c AndAlso words.Contains(node.Text, StringComparer.OrdinalIgnoreCase)
    End Function

    Private Function Raw(ByVal text As String, Optional ByVal lead As String = "") As Node
        Return New Node With {.Text = text, .Kind = "r"c, .Lead = lead}
    End Function

End Module
