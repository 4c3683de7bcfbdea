''' <summary>
''' Does the host's part for the library's LISP functions, and no more: reads calls typed one a line,
''' such as (l+GetAssociatedSheetSetPath "MyKey|D:\sets\b.dst"), runs each on the host's active drawing
''' and prints the text returned, or nil.
''' </summary>
Module Program
    Sub Main()
        Dim functions As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each method As MethodInfo In GetType(BrimeBex.Commons2).Assembly.GetTypes().SelectMany(Function(t) t.GetMethods())
            Dim lisp As LispFunctionAttribute = method.GetCustomAttribute(Of LispFunctionAttribute)()
            If lisp IsNot Nothing Then functions(lisp.GlobalName) = method
        Next
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            Dim form As Match = Regex.Match(line, "^\s*\(\s*([^\s()""]+)((?:\s*""[^""]*"")*)\s*\)\s*$")
            If line.Trim() = "" Then
            ElseIf Not form.Success OrElse Not functions.ContainsKey(form.Groups(1).Value) Then
                Console.WriteLine("; error: not a call of a known function: " & line)
            Else
                Dim args As New ResultBuffer()
                For Each text As Match In Regex.Matches(form.Groups(2).Value, """([^""]*)""")
                    args.Add(New TypedValue(LispDataType.Text, text.Groups(1).Value))
                Next
                Dim result As TypedValue = functions(form.Groups(1).Value).Invoke(Nothing, {args})
                Console.WriteLine(If(result.TypeCode = LispDataType.None, "nil", """" & result.Value & """"))
            End If
            line = Console.ReadLine()
        End While
    End Sub
End Module
