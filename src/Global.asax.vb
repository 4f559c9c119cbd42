Namespace ASP

    ''' <summary>
    ''' The application class; Global.asax makes it the running application.
    ''' </summary>
    Public Class Global_asax
        Inherits System.Web.HttpApplication
    End Class
End Namespace
