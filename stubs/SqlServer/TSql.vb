' Stand-in for SQL Server's T-SQL dialect: rewrites the T-SQL text that the code builds into MariaDB's dialect.
Imports System.Globalization
Imports System.Text.RegularExpressions

Namespace SqlServer
    Public Class TSql
        Private Const Opts As RegexOptions = RegexOptions.IgnoreCase
        ' One operand of a "+" chain: a string literal (masked), a function call with balanced parentheses, or a name.
        Private Const Operand As String = "(?<op>\x01\d+\x02|\w+\s*\((?>[^()]+|\((?<o>)|\)(?<-o>))*(?(o)(?!))\)|[@\w.]+)"

        ''' <summary>
        ''' Turns T-SQL text into MariaDB text. Covers the constructs the code's text uses: (nolock) hints, two-argument
        ''' ISNULL, + between strings, TOP n, #temp tables and their smalldatetime columns, the sysobjects drop test, "SELECT name = value" aliases, DELETE
        ''' without FROM, a number glued to a keyword, qualified ORDER BY columns after UNION and dates pasted as text.
        ''' GETDATE, GETUTCDATE and LEN are stored functions in db/.
        ''' </summary>
        Public Shared Function ToMariaDB(ByVal sql As String) As String
            sql = Regex.Replace(sql, "\bIF\s+EXISTS\s*\(\s*SELECT\s+\*\s+FROM\s+sysobjects\s+WHERE\s+name\s*=\s*'#\w+'\s*\)\s*DROP\s+TABLE\s+#", "DROP TEMPORARY TABLE IF EXISTS #", Opts)

            ' String literals are set aside so that nothing below rewrites their contents.
            Dim literals As New List(Of String)
            sql = Regex.Replace(sql, "'(?:[^']|'')*'", Function(m As Match)
                                                          literals.Add(m.Value)
                                                          Return ChrW(1) & (literals.Count - 1) & ChrW(2)
                                                      End Function)

            sql = Regex.Replace(sql, "(\bWITH\s*)?\(\s*NOLOCK\s*\)", " ", Opts)
            sql = Regex.Replace(sql, "\bISNULL\s*\(", "IFNULL(", Opts)
            sql = Regex.Replace(sql, "\bCREATE\s+TABLE\s+#", "CREATE TEMPORARY TABLE #", Opts)
            sql = Regex.Replace(sql, "\bsmalldatetime\b", "datetime", Opts)
            sql = Regex.Replace(sql, "#(\w+)", "`#$1`")
            sql = Regex.Replace(sql, "\bDELETE\s+(?!FROM\b)", "DELETE FROM ", Opts)
            sql = Regex.Replace(sql, "\b(\d+)(ORDER|GROUP|AND|OR)\b", "$1 $2", Opts)
            sql = Regex.Replace(sql, "\bSELECT\s+(\w+)\s*=\s*(-?\d+|NULL)(?=\s*(?:,|\)|FROM\b))", "SELECT $2 AS $1", Opts)
            sql = Regex.Replace(sql, ",\s*(\w+)\s*=\s*(-?\d+|NULL)\s+(?=FROM\b)", ", $2 AS $1 ", Opts)

            ' a + b chains with a string literal among their operands become CONCAT(a, b).
            sql = Regex.Replace(sql, Operand & "(?:\s*\+\s*" & Operand & ")+", AddressOf Concat)

            Dim top As Match = Regex.Match(sql, "^\s*SELECT\s+TOP\s+(\d+)\s+", Opts)
            If top.Success Then sql = "SELECT " & sql.Substring(top.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & top.Groups(1).Value

            If Regex.IsMatch(sql, "\bUNION\b", Opts) Then
                sql = Regex.Replace(sql, "\bORDER\s+BY\b[^()]*$", Function(m As Match) Regex.Replace(m.Value, "\b\w+\.(\w+)", "$1"), Opts)
            End If

            Return Regex.Replace(sql, "\x01(\d+)\x02", Function(m As Match) DateLiteral(literals(CInt(m.Groups(1).Value))))
        End Function

        ' a + b chains with a string literal among their operands become CONCAT(a, b); numeric sums stay.
        Private Shared Function Concat(ByVal m As Match) As String
            If Not m.Value.Contains(ChrW(1)) Then Return m.Value
            Dim operands As New List(Of String)
            For Each c As Capture In m.Groups("op").Captures
                operands.Add(c.Value)
            Next
            Return "CONCAT(" & String.Join(", ", operands) & ")"
        End Function

        ''' <summary>
        ''' A parameter value for a date: text in the current culture's date format (Date.ToString, ToShortDateString),
        ''' which SQL Server reads as a date, becomes 'yyyy-MM-dd HH:mm:ss' text; other values stay.
        ''' </summary>
        Public Shared Function ToMariaDBValue(ByVal value As Object) As Object
            If Not TypeOf value Is String Then Return value
            Dim literal As String = DateLiteral("'" & CStr(value) & "'")
            Return literal.Substring(1, literal.Length - 2)
        End Function

        ' A date pasted in as text in the current culture's format becomes 'yyyy-MM-dd HH:mm:ss'.
        Private Shared Function DateLiteral(ByVal literal As String) As String
            Dim d As Date
            If Regex.IsMatch(literal, "^'\d{1,2}[/.]\d{1,2}[/.]\d{4}( \d{1,2}:\d{2}(:\d{2})?( [AP]M)?)?'$") AndAlso
                    Date.TryParse(literal.Trim("'"c), CultureInfo.CurrentCulture, DateTimeStyles.None, d) Then
                Return "'" & d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
            End If
            Return literal
        End Function
    End Class
End Namespace
