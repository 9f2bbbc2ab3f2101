Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports System.Web.Hosting
Imports Cylaza.Sysatro.CAS.Domain

Namespace Cylaza.Sysatro.CAS.Core

    Public Class GenFunction

        ''' <summary>
        ''' Sends a request with no signed-in user to the sign-in page (appSettings "SignInUrl"),
        ''' which returns it to the URL it asked for.
        ''' </summary>
        Public Sub CheckSession()
            Dim context As HttpContext = HttpContext.Current
            If context.Session("UserCode") Is Nothing Then
                context.Response.Redirect(ConfigurationManager.AppSettings("SignInUrl") & "?ReturnUrl=" & HttpUtility.UrlEncode(context.Request.RawUrl))
            End If
        End Sub

        ''' <summary>
        ''' Fills the hospital placeholders of a template from the given branch, by default the
        ''' signed-in one.
        ''' </summary>
        Public Sub HospitalInformation(ByRef strHtml As String, Optional ByVal strHoCode As String = "")
            Dim criteria As New Criteria
            If strHoCode = "" Then strHoCode = Convert.ToString(HttpContext.Current.Session("HoCode")).Trim
            criteria.Add("HospitalCode", "=", strHoCode)
            Dim objHospital As HospitalDto = If(New HospitalBLL().Retrieve(criteria).FirstOrDefault, New HospitalDto)
            strHtml = strHtml.Replace("[HospitalName]", HttpUtility.HtmlEncode(objHospital.HospitalName))
            strHtml = strHtml.Replace("[HospitalAddress]", HttpUtility.HtmlEncode(objHospital.HospitalAddress))
            strHtml = strHtml.Replace("[HospitalPhone]", HttpUtility.HtmlEncode(objHospital.HospitalPhone))
        End Sub

        ''' <summary>
        ''' Appends the entry to the site's log file, App_Data\ErrorLog.txt.
        ''' </summary>
        Public Sub AddToLogFile(ByVal strMessage As String, ByVal ex As Exception, Optional ByVal strA As String = "", Optional ByVal strB As String = "")
            File.AppendAllText(HostingEnvironment.MapPath("~/App_Data/ErrorLog.txt"), DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & " " & strMessage & Environment.NewLine & ex.ToString & Environment.NewLine)
        End Sub

        Public Function GetDateString(ByVal value As Object, ByVal strFormat As String) As String
            Return CDate(value).ToString(strFormat, CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
