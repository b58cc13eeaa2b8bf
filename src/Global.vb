Namespace ASP

    ''' <summary>The application class of the site.</summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
