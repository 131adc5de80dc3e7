''' <summary>
''' Program entry point: passes the command-line arguments to Form1 and runs the Windows Forms
''' message loop on it until that form closes.
''' </summary>
Public Class Startup
    Public Shared Sub Main(args As String())
        Application.Run(New Form1(args))
    End Sub
End Class
