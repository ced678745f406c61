Imports J2.J2EventArg

''' <summary>
''' Skips one spreadsheet row; e is the message that is logged for it.
''' </summary>
Public Class SyriRioException
    Inherits Exception

    Public Property e As LogMessageEventArgs
End Class
