' Stand-in for the rest of the product: its sign-in and the pages that lead to this one set the
' session values that the discovery job page reads (see README.md).
Public Class Global_asax
    Inherits HttpApplication

    ' Sign-in: the user and the node's role come from web.config.
    Sub Session_Start(sender As Object, e As EventArgs)
        Session("UserID") = ConfigurationManager.AppSettings("UserID")
        Session("PassiveNode") = ConfigurationManager.AppSettings("PassiveNode")
    End Sub

    ' The way in: opening a job gives the session that job's type, and a link from the
    ' administration area says that it was followed.
    Sub Application_PostAcquireRequestState(sender As Object, e As EventArgs)
        If Request.HttpMethod <> "GET" OrElse Request.QueryString("DiscoveryJobID") Is Nothing OrElse Context.Session Is Nothing Then Return
        Dim job As DataTable = Passwordstate.DiscoveryJob.QueryDiscoveryJobs(Request.QueryString("DiscoveryJobID"))
        Session("JobType") = If(job.Rows.Count = 0, Nothing, job.Rows(0)("JobType").ToString())
        Session("NavigatedFromAdministration") = If(Request.QueryString("NavigatedFromAdministration") = "True", "True", Nothing)
    End Sub

End Class
