' Part of the ADODB stand-in: the SELECT ... FROM ... WHERE ... ORDER BY searches of both
' providers. "adsDSOobject" searches the directory, an LDIF file named by ADS_DIRECTORY (entries
' apart by blank lines, "attribute: value" lines, an attribute may repeat), whatever root FROM
' names; "ExOLEDB.DataSource" searches the items of the one store folder that FROM's
' "shallow traversal of" scope names. One WHERE evaluator serves both.

Friend Module Query
    Private Const E_FAIL As Integer = &H80004005
    Private ReadOnly Shape As New Regex("^\s*select\s+(?<cols>.+?)\s+from\s+(?<from>scope\s*\(\s*'[^']*'\s*\)|'[^']*')" &
        "(?:\s+where\s+(?<where>.+?))?(?:\s+order\s+by\s+(?<order>\S+))?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
    Private ReadOnly Tokens As New Regex("""[^""]*""|'(?:[^']|'')*'|[()=]|[^\s()='""]+")

    ''' <summary>One row a matching entry, holding the selected attributes; DBNull where an entry lacks one.</summary>
    Friend Function Run(ByVal sql As String, ByVal conn As Connection) As List(Of Dictionary(Of String, Object))
        Dim m As Match = Shape.Match(sql)
        If Not m.Success Then Throw New COMException("The query could not be parsed: " & sql, E_FAIL)
        Dim entries As IEnumerable(Of Dictionary(Of String, List(Of String)))
        If conn.IsStore Then
            Dim scope As String = m.Groups("from").Value
            ' Only the URL between the first pair of double quotes is used, and it is always
            ' searched one level down. Exchange searches subfolders too when the scope says deep
            ' traversal.
            entries = From item In Store.Children(scope.Split(""""c)(1))
                      Select item.ToDictionary(Function(kv) kv.Key, Function(kv) New List(Of String) From {CStr(kv.Value)}, StringComparer.OrdinalIgnoreCase)
        Else
            entries = ReadLdif(Environment.GetEnvironmentVariable("ADS_DIRECTORY"))
        End If
        If m.Groups("where").Success Then
            Dim where As List(Of String) = (From t As Match In Tokens.Matches(m.Groups("where").Value) Select t.Value).ToList()
            entries = entries.Where(Function(entry) New Condition(where, entry).Matches())
        End If
        If m.Groups("order").Success Then
            Dim order As String = m.Groups("order").Value
            entries = entries.OrderBy(Function(entry) If(entry.ContainsKey(order), entry(order)(0), ""), StringComparer.OrdinalIgnoreCase)
        End If
        Dim cols = From col In m.Groups("cols").Value.Split(","c) Select col.Trim().Trim(""""c)
        Return (From entry In entries Select cols.ToDictionary(Function(col) col, Function(col) ValueOf(entry, col), StringComparer.OrdinalIgnoreCase)).ToList()
    End Function

    Private Function ValueOf(ByVal entry As Dictionary(Of String, List(Of String)), ByVal col As String) As Object
        If Not entry.ContainsKey(col) Then Return DBNull.Value
        If entry(col).Count = 1 Then Return entry(col)(0)
        Return entry(col).ToArray()
    End Function

    Friend Function ReadLdif(ByVal sFile As String) As List(Of Dictionary(Of String, List(Of String)))
        Dim entries As New List(Of Dictionary(Of String, List(Of String)))
        Dim entry As Dictionary(Of String, List(Of String)) = Nothing
        For Each line As String In File.ReadAllLines(sFile)
            Dim i As Integer = line.IndexOf(":"c)
            If line.Trim() = "" Then
                entry = Nothing
            ElseIf i > 0 AndAlso Not line.StartsWith("#") Then
                If entry Is Nothing Then
                    entry = New Dictionary(Of String, List(Of String))(StringComparer.OrdinalIgnoreCase)
                    entries.Add(entry)
                End If
                Dim name As String = line.Substring(0, i).Trim()
                If Not entry.ContainsKey(name) Then entry(name) = New List(Of String)
                entry(name).Add(line.Substring(i + 1).Trim())
            End If
        Next
        Return entries
    End Function

    ''' <summary>
    ''' A WHERE clause over one entry: name = value tests joined by AND, OR and parentheses. Names and
    ''' values compare without case, '*' in a value matches any text, and a repeated attribute matches
    ''' on any of its values.
    ''' </summary>
    Private Class Condition
        Private ReadOnly mTokens As List(Of String)
        Private ReadOnly mEntry As Dictionary(Of String, List(Of String))
        Private mPos As Integer

        Public Sub New(ByVal where As List(Of String), ByVal entry As Dictionary(Of String, List(Of String)))
            mTokens = where
            mEntry = entry
        End Sub

        Public Function Matches() As Boolean
            Dim result As Boolean = AnyOf()
            If mPos < mTokens.Count Then Throw New COMException("Unexpected " & mTokens(mPos) & " in WHERE.", E_FAIL)
            Return result
        End Function

        Private Function AnyOf() As Boolean
            Dim result As Boolean = AllOf()
            While Take("OR")
                result = AllOf() Or result
            End While
            Return result
        End Function

        Private Function AllOf() As Boolean
            Dim result As Boolean = Test()
            While Take("AND")
                result = Test() And result
            End While
            Return result
        End Function

        ''' <summary>
        ''' Only = is understood here, so a test using &lt;, &gt;, &lt;=, &gt;=, &lt;&gt; or NOT
        ''' ends in a "Missing =" error, although the ADSI SQL dialect accepts these.
        ''' </summary>
        Private Function Test() As Boolean
            If Take("(") Then
                Dim result As Boolean = AnyOf()
                If Not Take(")") Then Throw New COMException("Missing ) in WHERE.", E_FAIL)
                Return result
            End If
            Dim name As String = Unquote(Nxt())
            If Not Take("=") Then Throw New COMException("Missing = after " & name & " in WHERE.", E_FAIL)
            Dim pattern As New Regex("^" & Regex.Escape(Unquote(Nxt())).Replace("\*", ".*") & "$", RegexOptions.IgnoreCase)
            Return mEntry.ContainsKey(name) AndAlso mEntry(name).Any(Function(v) pattern.IsMatch(v))
        End Function

        Private Function Take(ByVal token As String) As Boolean
            If mPos >= mTokens.Count OrElse Not String.Equals(mTokens(mPos), token, StringComparison.OrdinalIgnoreCase) Then Return False
            mPos += 1
            Return True
        End Function

        Private Function Nxt() As String
            If mPos >= mTokens.Count Then Throw New COMException("Unexpected end of WHERE.", E_FAIL)
            mPos += 1
            Return mTokens(mPos - 1)
        End Function

        Private Shared Function Unquote(ByVal token As String) As String
            If token.StartsWith("'") Then Return token.Substring(1, token.Length - 2).Replace("''", "'")
            Return token.Trim(""""c)
        End Function
    End Class
End Module
