Namespace ASP
    ''' <summary>
    ''' The site's application class, registered for /global.asax in bin/global.asax.compiled.
    ''' </summary>
    Public Class global_asax
        Inherits Global.System.Web.HttpApplication
    End Class
End Namespace
