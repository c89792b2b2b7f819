Imports System.Reflection

''' <summary>
''' Runs every public Sub of the test modules, or those whose name holds the first argument, and ends with the line "N passed, N failed".
''' </summary>
Friend Module Program
    <STAThread()> _
    Public Function Main(ByVal tblArg() As String) As Integer
        Dim intPassed As Integer = 0
        Dim intFailed As Integer = 0
        For Each objType As Type In {GetType(JobTests), GetType(RuleTests)}
            For Each objMethod As MethodInfo In objType.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly)
                If tblArg.Length <> 0 AndAlso objMethod.Name.Contains(tblArg(0)) = False Then Continue For
                Try
                    Driver.Reset()
                    objMethod.Invoke(Nothing, Nothing)
                    intPassed += 1
                    Console.WriteLine("PASS " & objMethod.Name)
                Catch ex As TargetInvocationException
                    intFailed += 1
                    Console.WriteLine("FAIL " & objMethod.Name & ": " & ex.InnerException.ToString)
                End Try
                Driver.CloseAll()
            Next
        Next
        Console.WriteLine(intPassed & " passed, " & intFailed & " failed")
        Return If(intFailed = 0, 0, 1)
    End Function
End Module
