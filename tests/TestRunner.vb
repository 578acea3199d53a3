Imports System.Reflection

''' <summary>
''' Runs every Public Sub without arguments of the classes whose names end in "Tests", one after
''' another on this STA thread, and ends with the line "N passed, N failed".
''' </summary>
Module TestRunner

    <STAThread>
    Function Main(args As String()) As Integer
        Dim passed = 0, failed = 0
        Dim tests = From t In GetType(TestRunner).Assembly.GetTypes()
                    Where t.IsClass AndAlso t.Name.EndsWith("Tests")
                    From m In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
                    Where m.GetParameters().Length = 0 AndAlso m.ReturnType Is GetType(Void)
                    Order By t.Name, m.Name
                    Select t, m
        For Each test In tests
            Dim name = test.t.Name & "." & test.m.Name
            If args.Length > 0 AndAlso Not args.Any(Function(a) name.Contains(a)) Then Continue For
            Try
                test.m.Invoke(Activator.CreateInstance(test.t), Nothing)
                passed += 1
                Console.WriteLine("PASS " & name)
            Catch ex As TargetInvocationException
                failed += 1
                Console.WriteLine("FAIL " & name & ": " & ex.InnerException.ToString())
            End Try
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed > 0, 1, 0)
    End Function
End Module
