' The application class that the designer's ApplicationInstance property names; there is no Global.asax.
Namespace ASP
    Public Class global_asax
        Inherits HttpApplication
    End Class
End Namespace
