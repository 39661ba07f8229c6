' Renders a report page for one measure and sends its buttons to related documents and pages. Each
' handler builds a JcMcDcObj from the "billtype" and "billnumber" query values. Page_Load uses it
' to show the file name as the title, or a not-found message when the lookup fails or throws. The
' PDF and HTML handlers call Exists, ignoring its result, before reading a file name and
' redirecting to a URL built from app settings. The testimony and committee-report buttons skip
' the lookup and append the raw query values plus flags to the MeasureLink path.
Imports System.Web.Configuration

Partial Class Reports_measure_indiv
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim JcMcDcObj As New LegislativeDocs.JcMcDcObj
        Dim tmpReportObj As New Webreports
        Try
            '-------------------------------------------------------------------------------
            'Create a WebDocs test object then test if the document exists
            '-------------------------------------------------------------------------------
            JcMcDcObj.BillType = Request.QueryString("billtype")
            ' CInt throws on a non-numeric billnumber; here that lands in the Catch, so the page
            ' shows the not-found text instead of failing.
            JcMcDcObj.Number = CInt(Request.QueryString("billnumber"))
            ' If the measure is not found or Exists throws, the title lines below are skipped and
            ' the Catch text is shown instead.
            If Not JcMcDcObj.Exists() Then Throw New EclipseShared.InfoSystemException("measure_indiv: measure not found")
            ReportTitle.Text = JcMcDcObj.FullFilename
            ReportTitleFooter.Text = JcMcDcObj.FullFilename
        Catch
            ReportTitle.Text = "This Measure does not exist"
            ReportTitleFooter.Text = "Please go back and requery"
        Finally
            ' Finally runs on both paths, so the timestamp and session title are set whether or
            ' not the measure was found.
            lblDateTime.Text = tmpReportObj.DateTime()
            'set the session and menu title with the values from the webConfig
            SessionTitle.Text = WebConfigurationManager.AppSettings("SessionTitle")
        End Try
        ' Added on every load, including postbacks; the client-side handler closes the browser
        ' window.
        ButtonClose.Attributes.Add("OnClick", "self.close()")

    End Sub

    Protected Sub pdfLink_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles pdfLink.Click
        Dim ReportName As String
        Dim JcMcDcObj As New LegislativeDocs.JcMcDcObj
        '-------------------------------------------------------------------------------
        'Create a WebDocs test object then test if the document exists
        '-------------------------------------------------------------------------------
        JcMcDcObj.BillType = Request.QueryString("billtype")
        ' Unlike Page_Load, nothing catches here, so a non-numeric billnumber leaves the exception
        ' unhandled.
        JcMcDcObj.Number = CInt(Request.QueryString("billnumber"))
        ' The result is not checked; the redirect proceeds either way.
        JcMcDcObj.Exists()
        ReportName = JcMcDcObj.PdfFilename
        ' Plain concatenation with no separators added, so the settings carry their own slashes:
        ' "a/", "b/", "c/" and "x.pdf" give "a/b/c/x.pdf".
        Response.Redirect(WebConfigurationManager.AppSettings("WebsiteLink") & WebConfigurationManager.AppSettings("SessionLink") & WebConfigurationManager.AppSettings("BillsLink") & ReportName)
    End Sub
    Protected Sub htmlLink_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles htmlLink.Click
        Dim ReportName As String
        Dim JcMcDcObj As New LegislativeDocs.JcMcDcObj
        '-------------------------------------------------------------------------------
        'Create a WebDocs test object then test if the document exists
        '-------------------------------------------------------------------------------
        JcMcDcObj.BillType = Request.QueryString("billtype")
        JcMcDcObj.Number = CInt(Request.QueryString("billnumber"))
        JcMcDcObj.Exists()
        ' Same lookup as pdfLink_Click, but takes the HTML file name.
        ReportName = JcMcDcObj.HtmlFilename
        Response.Redirect(WebConfigurationManager.AppSettings("WebsiteLink") & WebConfigurationManager.AppSettings("SessionLink") & WebConfigurationManager.AppSettings("BillsLink") & ReportName)
    End Sub
    Protected Sub ButtonTestimony_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonTestimony.Click
        Dim url As String
        url = WebConfigurationManager.AppSettings("WebsiteLink") & _
            WebConfigurationManager.AppSettings("SessionLink") & _
            WebConfigurationManager.AppSettings("MeasureLink") & _
            Request.QueryString("billtype") & Request.QueryString("billnumber") & "&showtestimony=on"
        Response.Redirect(url)
    End Sub

    Protected Sub ButtonCommitteeReports_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ButtonCommitteeReports.Click
        Dim url As String
        url = WebConfigurationManager.AppSettings("WebsiteLink") & _
            WebConfigurationManager.AppSettings("SessionLink") & _
            WebConfigurationManager.AppSettings("MeasureLink") & _
            Request.QueryString("billtype") & Request.QueryString("billnumber") & "&showcommrpt=on&currpage=1"
        Response.Redirect(url)
    End Sub
End Class
