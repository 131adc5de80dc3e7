Public Class Startup
    Public Shared Sub Main(args As String())
        Dim frm1 As Form1
        frm1 = New Form1(args)
        ' Blocks until this form closes; returning from Main then exits.
        Application.Run(frm1)
    End Sub
End Class
