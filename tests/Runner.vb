Imports System.Reflection

' Runs every Public Sub of the modules named *Tests, in the order they are written, and ends with
' the line "N passed, N failed". The argument is the site's base URL.
Module Runner
    ''' <summary>
    ''' Requires args(0) to be present; the exit code is 0 only when no test failed, otherwise 1.
    ''' </summary>
    Function Main(args As String()) As Integer
        Browser.BaseUrl = args(0)
        Dim passed = 0, failed = 0
        ' Only types whose names end in Tests run, ordered alphabetically, so Runner's own members
        ' are never invoked as tests.
        For Each t In GetType(Runner).Assembly.GetTypes().Where(Function(x) x.Name.EndsWith("Tests")).OrderBy(Function(x) x.Name)
            ' DeclaredOnly skips inherited methods, and MetadataToken order follows declaration
            ' order in the source.
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static Or BindingFlags.DeclaredOnly).OrderBy(Function(x) x.MetadataToken)
                Try
                    m.Invoke(Nothing, Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & t.Name & "." & m.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    ' Invoke wraps whatever the test threw, so the inner exception carries the
                    ' real message and stack.
                    Console.WriteLine("FAIL " & t.Name & "." & m.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Public ReadOnly Property Year As Integer
        Get
            Return ToolsFun.WebDateFun.GetWorkCYear(Nothing)
        End Get
    End Property

    Sub Execute(ByVal sql As String)
        ToolsFun.MsDbFun.GetDbExec(sql)
    End Sub

    Sub Check(ByVal condition As Boolean, ByVal what As String)
        ' Throwing is how a check fails: the runner catches it and records FAIL.
        If Not condition Then Throw New Exception("check failed: " & what)
    End Sub

    Sub AreEqual(ByVal expected As Object, ByVal actual As Object, ByVal what As String)
        ' Object.Equals compares type as well as value, so boxed Integer 1 against Long 1 fails.
        If Not Object.Equals(expected, actual) Then Throw New Exception(what & ": expected <" & CStr(expected) & "> but was <" & CStr(actual) & ">")
    End Sub
End Module
