Imports System.IO
Imports System.Reflection
Imports System.Threading

' Drives a real form in the tests: a working folder of its own, the message loop, and the
' protected On... methods through which a user's mouse reaches the form's handlers.
Module FormDriver
    Function NewWorkFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Directory.CreateDirectory(folder)
        Environment.CurrentDirectory = folder
        Return folder
    End Function

    ' Runs the message loop until the condition holds or the time is up.
    Function PumpUntil(condition As Func(Of Boolean), Optional milliseconds As Integer = 5000) As Boolean
        Dim watch As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Thread.Sleep(10)
        Loop While watch.ElapsedMilliseconds < milliseconds
        Return condition()
    End Function

    Sub Pump(milliseconds As Integer)
        PumpUntil(Function() False, milliseconds)
    End Sub

    Sub Raise(target As Control, method As String, args As EventArgs)
        target.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(target, New Object() {args})
    End Sub

    Function Mouse(button As MouseButtons, y As Integer, Optional delta As Integer = 0) As MouseEventArgs
        Return New MouseEventArgs(button, 1, 20, y, delta)
    End Function
End Module
