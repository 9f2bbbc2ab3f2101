Imports System.Net
Imports System.Net.Http
Imports Xunit

Public Class SignInTests

    <Fact>
    Public Sub UnsignedRequestIsSentToSignIn()
        ' Redirects are not followed, so the 302 itself is checked. The client carries no sign-in
        ' cookie.
        Dim client As New HttpClient(New HttpClientHandler With {.AllowAutoRedirect = False}) With {.BaseAddress = New Uri(Environment.GetEnvironmentVariable("SITE_URL"))}
        Dim response As HttpResponseMessage = client.GetAsync("/Assessment/PrintPreview.aspx?Page=PASSESSMENT").Result
        Assert.Equal(HttpStatusCode.Found, response.StatusCode)
        ' The ReturnUrl holds the requested path with its slashes encoded as %2f.
        Assert.StartsWith("/SignIn.axd?ReturnUrl=%2fAssessment%2fPrintPreview.aspx", response.Headers.Location.OriginalString)
    End Sub

    <Fact>
    Public Sub SignedInUserGetsAnEmptyPrintAreaForAnUnknownPage()
        Dim branch As New Branch
        ' A Page value that selects nothing still renders the print area, but empty.
        Dim html As String = branch.Html("Page=NONE")
        Assert.Contains("<div id=""PrintAreaDiv""></div>", html)
    End Sub

End Class
