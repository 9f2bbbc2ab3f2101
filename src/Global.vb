Namespace ASP

    ''' <summary>
    ''' The site's application class, which the page reads as its ApplicationInstance.
    ''' </summary>
    Public Class global_asax
        Inherits System.Web.HttpApplication
    End Class

End Namespace
