' Renders a printable assessment or billing document, chosen by the Page request value on the
' first load of the page. Page_Load checks the session and then calls one loader for each document
' kind. The approximate-bill branch also reads head-office parameter data to choose between two
' bill layouts. Two private helpers turn codes into display text and return an empty string when
' nothing matches.
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Domain
Imports System.Data
Imports System.Resources

Partial Class Assessment_PrintPreview
    Inherits System.Web.UI.Page
    Protected WithEvents spTitle As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents grdList As System.Web.UI.WebControls.GridView
    Protected WithEvents PrintAreaDiv As System.Web.UI.HtmlControls.HtmlGenericControl
    Protected WithEvents frmPrintPreview As System.Web.UI.HtmlControls.HtmlForm
    Public decimalCount As Decimal

    Public Sub New()
    End Sub

    Protected ReadOnly Property Profile() As System.Web.Profile.DefaultProfile
        Get
            Return CType(Me.Context.Profile, System.Web.Profile.DefaultProfile)
        End Get
    End Property
    Protected ReadOnly Property ApplicationInstance() As ASP.global_asax
        Get
            Return CType(Me.Context.ApplicationInstance, ASP.global_asax)
        End Get
    End Property
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Postbacks skip both the session check and all loading.
        If Not Page.IsPostBack Then
            Dim gen As New GenFunction
            gen.CheckSession()
            Dim dt As DataTable
            Dim objParams As ParameterSettingsBLL
            ' The Page value is upper-cased before matching, so "stayinc" and "STAYINC" load the
            ' same document, and a value not listed here renders nothing.
            Select Case Request("Page").ToUpper
                Case "PASSESSMENT"
                    LoadPatientAssessment()
                Case "STAYINC"
                    LoadAssessmentStayIncrease()
                Case "LIMITINC"
                    LoadAssessmentLimitIncrease(Request("Type").Trim())
                Case "CREDITINC"
                    LoadAssessmentCreditLimitIncrease()
                Case "COVERLETTER"
                    LoadCoverLetter()
                Case "APROXBILPRINT"
                    ' Only the exact values "detailed" and "summary" produce an approximate bill,
                    ' and any other type value does nothing.
                    If Request("type") = "detailed" Then
                        objParams = New ParameterSettingsBLL
                        dt = objParams.RetrieveparamData(Session("HoCode").ToString.Trim)
                        If dt.Rows.Count > 0 Then
                            ' Bill form "95" in the first parameter row selects
                            ' LoadApproximateBill, while any other form, or no parameter row at
                            ' all, falls back to LoadApproxBill.
                            If dt.Rows(0)("IPN_BILLFORM") = "95" Then
                                LoadApproximateBill()
                            Else
                                LoadApproxBill()
                            End If
                        Else
                            LoadApproxBill()
                        End If
                    Else
                        If Request("type") = "summary" Then
                            LoadApproxBillSummary()
                        End If
                    End If
            End Select
        End If
    End Sub

    Private Function GetAssessmentReasonDescription(ByVal reasonCode As String) As String
        ' Matching is case-sensitive, so an unknown code such as "ad" yields an empty description.
        Select Case reasonCode
            Case "AD"
                Return "Admission"
            Case "RC"
                Return "Room Change"
            Case "LI"
                Return "Limit Increased"
            Case "SI"
                Return "Stay Increased"
            Case Else
                Return ""
        End Select
    End Function
    Private Function GetInsuranceSchemeDescription(ByVal assessmentDto As PAssessmentDto) As String
        Dim assessmentBll As New PAssessmentBLL
        Dim dtSchemes As DataTable
        ' A blank scheme code skips the lookup and returns an empty string.
        If assessmentDto.SC_CODE.Trim.Length > 0 Then
            ' Single quotes are doubled so that the code fits inside the SQL string literal, so
            ' A'B is sent as A''B.
            dtSchemes = assessmentBll.GetInsurenceSchemes("", " and  SC_CODE='" & assessmentDto.SC_CODE.Trim.Replace("'", "''") & "' ")
            If dtSchemes.Rows.Count > 0 Then
                ' When several schemes match, only the first row's description is returned.
                Return dtSchemes.Rows(0).Item("SCC_DESC").ToString
            End If
        End If
        Return ""
    End Function

End Class
