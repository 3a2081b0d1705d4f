Namespace Passwordstate

    Public Class Common

        ''' <summary>
        ''' Sends a request whose session has no signed-in user to the sign-in page, which brings
        ''' the user back to returnUrl afterwards.
        ''' </summary>
        Public Shared Sub QuerySessionStatus(returnUrl As String)
            Dim context As HttpContext = HttpContext.Current
            If Convert.ToString(context.Session("UserID")) = "" Then
                context.Response.Redirect("/logon.aspx?ReturnUrl=" + HttpUtility.UrlEncode(returnUrl))
            End If
        End Sub

        ''' <summary>
        ''' The style for the head of a page, for the classes that the page's markup uses.
        ''' </summary>
        Public Shared Function ReturnCSSStyling() As String
            Return "<style type=""text/css"">" +
                "body { font-family: Arial, sans-serif; font-size: 13px; } " +
                ".stLink2 { padding: 4px 12px; border: 1px solid #4a6fa5; color: #4a6fa5; text-decoration: none; } " +
                ".stLink2_Disabled { padding: 4px 12px; border: 1px solid #aaa; color: #aaa; text-decoration: none; } " +
                ".heading { font-size: 18px; font-weight: bold; } " +
                ".field { margin: 6px 0; } .field > label { display: inline-block; width: 220px; vertical-align: top; } " +
                "</style>"
        End Function

        Public Shared Function GetCurrentDateTime() As DateTime
            Return DateTime.Now
        End Function

    End Class

End Namespace
