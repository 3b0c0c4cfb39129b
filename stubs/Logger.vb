' Stand-in for Logger, the maker's logging library, which can't be had here: Log.e writes the time
' and the exception to standard error.
Namespace Global.Logger
    Public Class Log
        Public Shared Sub e(ex As Exception)
            Console.Error.WriteLine(DateTime.Now.ToString("O") & " " & ex.ToString())
        End Sub
    End Class
End Namespace
