' Does AutoCAD's part for the library, and no more: opens a new drawing, or the stand-in drawing file
' named on the command line, as the active document, finds the library's LISP functions and runs each
' LISP call typed at the prompt, such as (l+GetAssociatedSheetSetPath "C:/Sets/Plant.dst").
Module Program
    Sub Main(args As String())
        If args.Length > 0 Then Application.DocumentManager.Open(args(0), False) Else Application.DocumentManager.Add("acad.dwt")
        Dim functions = GetType(BrimeBex.Commons2).Assembly.GetTypes().SelectMany(Function(t) t.GetMethods()).
            Where(Function(m) m.IsDefined(GetType(LispFunctionAttribute), False)).
            ToDictionary(Function(m) m.GetCustomAttributes(GetType(LispFunctionAttribute), False).Cast(Of LispFunctionAttribute)().First().GlobalName, StringComparer.OrdinalIgnoreCase)
        Console.Write("Command: ")
        Dim line = Console.ReadLine()
        While line IsNot Nothing
            Dim lispCall = Text.RegularExpressions.Regex.Match(line.Trim(), "^\((\S+)((?:\s+""[^""]*"")*)\s*\)$")
            If Not lispCall.Success Then
                Console.WriteLine("; error: a call is (function ""text"" ...)")
            ElseIf Not functions.ContainsKey(lispCall.Groups(1).Value) Then
                Console.WriteLine("; error: no function definition: " & lispCall.Groups(1).Value)
            Else
                Dim values = Text.RegularExpressions.Regex.Matches(lispCall.Groups(2).Value, """([^""]*)""").
                    Select(Function(a) New TypedValue(LispDataType.Text, a.Groups(1).Value)).ToArray()
                Try
                    Dim result As TypedValue = functions(lispCall.Groups(1).Value).Invoke(Nothing, {If(values.Length = 0, Nothing, New ResultBuffer(values))})
                    Console.WriteLine(If(result.TypeCode = LispDataType.Nil, "nil", """" & CStr(result.Value) & """"))
                Catch ex As Reflection.TargetInvocationException
                    Console.WriteLine("; error: " & ex.InnerException.Message)
                End Try
            End If
            Console.Write("Command: ")
            line = Console.ReadLine()
        End While
    End Sub
End Module
