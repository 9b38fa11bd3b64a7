Imports System.Reflection

''' <summary>
''' Runs every public Sub of the classes named ...Tests, in the order they are written, and closes
''' with the count of passed and failed tests.
''' </summary>
Module Runner
    ''' <summary>
    ''' The forms and dialogs that the tests open need a single-threaded apartment thread.
    ''' </summary>
    <STAThread>
    Function Main() As Integer
        ' The answerer must be running before the first test, or the first message box would block
        ' the test that opened it.
        Ui.StartAnswering()
        Dim passed As Integer = 0, failed As Integer = 0
        ' Sorting by name fixes the class order, so StartTests runs last.
        Dim classes = GetType(Runner).Assembly.GetTypes().Where(Function(t) t.Name.EndsWith("Tests")).OrderBy(Function(t) t.Name)
        For Each testClass In classes
            ' MetadataToken follows declaration order, and DeclaredOnly keeps out the methods
            ' inherited from Object.
            For Each test In testClass.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).OrderBy(Function(m) m.MetadataToken)
                Try
                    test.Invoke(Activator.CreateInstance(testClass), Nothing)
                    passed += 1
                    Console.WriteLine("PASS " & testClass.Name & "." & test.Name)
                Catch ex As TargetInvocationException
                    failed += 1
                    Console.WriteLine("FAIL " & testClass.Name & "." & test.Name & ": " & ex.InnerException.ToString())
                End Try
            Next
        Next
        Console.WriteLine(passed & " passed, " & failed & " failed")
        Return If(failed = 0, 0, 1)
    End Function

    Sub Check(condition As Boolean, what As String)
        If Not condition Then Throw New Exception("expected " & what)
    End Sub

    Sub Same(expected As Object, actual As Object, what As String)
        ' Equals compares the boxed values including their type, so 0 matches an Integer but not a
        ' Long.
        If Not Equals(expected, actual) Then Throw New Exception(what & ": expected <" & CStr(expected) & "> but was <" & CStr(actual) & ">")
    End Sub
End Module
