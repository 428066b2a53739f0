Namespace ASP
    ''' <summary>
    ''' The application class that the page's designer names.
    ''' </summary>
    Public Class global_asax
        Inherits HttpApplication
    End Class
End Namespace
