Imports System.Data
Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports System.Web
Imports System.Web.UI.WebControls
Imports Xunit
Imports Tests.TestData

''' <summary>The measure page, fetched from the site that run.sh starts (web/web.config's settings).</summary>
Public Class SiteTests

    Private Const Page As String = "http://127.0.0.1:8080/Reports/measure_indiv.aspx?billtype=SB&billnumber="

    ''' <summary>
    ''' Resets the database, adds SB 12 with two status lines and two introducers, then fetches the
    ''' page for the given number, so any other number asks for a measure that is absent.
    ''' </summary>
    Private Shared Function Fetch(ByVal number As Integer) As String
        Clean()
        Dim key As Integer = AddMeasure("SB", 12, "RELATING TO TAXATION", "Introduced", "Passed First Reading")
        ' Both inner Exec calls run first as arguments, each returning its new leg_key through
        ' RETURNING; one INSERT then links both to the measure, reusing @p0 in each row.
        Exec("INSERT INTO Table_Introducers (p_key, leg_key) VALUES (@p0, @p1), (@p0, @p2)", key,
             Exec("INSERT INTO table_legislators (distinct_name) VALUES ('KIM') RETURNING leg_key"),
             Exec("INSERT INTO table_legislators (distinct_name) VALUES ('LEE') RETURNING leg_key"))
        Return New WebClient().DownloadString(Page & number)
    End Function

    <Fact>
    Public Sub MeasurePageShowsTitleIntroducersAndStatus()
        Dim html As String = Fetch(12)
        ' AddMeasure dates each status line one day after the one before it, so the page shows
        ' each date cell followed by that line's text cell.
        For Each text As String In {"<span id=""ReportTitle"">SB12</span>", "RELATING TO TAXATION", "KIM, LEE",
                                    "1/20/2026</td><td>Introduced", "1/21/2026</td><td>Passed First Reading"}
            Assert.Contains(text, html)
        Next
    End Sub

    <Fact>
    Public Sub UnknownMeasureSaysSo()
        Assert.Contains("<span id=""ReportTitle"">This Measure does not exist</span>", Fetch(99))
    End Sub

    <Fact>
    Public Sub PdfLinkRedirectsToTheMeasuresPdf()
        Dim fields As String = ""
        ' Collects the page's hidden "__" fields (view state and the like) so the POST carries the
        ' same state as a browser postback; values are escaped because they can hold "+", "/" and
        ' "=".
        For Each m As Match In Regex.Matches(Fetch(12), "name=""(__\w+)"" id=""\w+"" value=""([^""]*)""")
            fields &= m.Groups(1).Value & "=" & Uri.EscapeDataString(m.Groups(2).Value) & "&"
        Next
        Dim request As HttpWebRequest = CType(WebRequest.Create(Page & "12"), HttpWebRequest)
        request.Method = "POST"
        ' Without this the client would follow the redirect, and the 302 status and Location
        ' header could not be checked.
        request.AllowAutoRedirect = False
        request.ContentType = "application/x-www-form-urlencoded"
        Using body As New StreamWriter(request.GetRequestStream())
            ' A click on an image button is posted as its name with ".x" and ".y" coordinates; the
            ' numbers themselves are arbitrary.
            body.Write(fields & "pdfLink.x=3&pdfLink.y=4")
        End Using
        Using response As HttpWebResponse = CType(request.GetResponse(), HttpWebResponse)
            Assert.Equal(HttpStatusCode.Found, response.StatusCode)
            ' WebsiteLink & SessionLink & BillsLink & the pdf's file name
            Assert.Equal("http://127.0.0.1:8080/session2009/bills/SB12_.pdf", response.Headers("Location"))
        End Using
    End Sub

    ''' <summary>
    ''' Runs an export of a sortable grid (header LinkButtons) whose cells hold HyperLinks, as the
    ''' report grids do, and a last column of an ImageButton and a Label, into a hand-made response,
    ''' and returns what was written. Under Mono, making
    ''' an HttpContext turns the process's configuration to System.Web's for good, so this runs in an
    ''' AppDomain of its own.
    ''' </summary>
    Private Shared Function Export(ByVal csv As Boolean) As String
        Dim domain As AppDomain = AppDomain.CreateDomain("export", Nothing, AppDomain.CurrentDomain.SetupInformation)
        Try
            ' Exporter derives from MarshalByRefObject, so this returns a proxy; Run executes
            ' inside the new domain and only the result string crosses back.
            Return CType(domain.CreateInstanceAndUnwrap(GetType(Exporter).Assembly.FullName, GetType(Exporter).FullName), Exporter).Run(csv)
        Finally
            ' In Finally so the domain, with its changed configuration, is discarded even when Run
            ' throws.
            AppDomain.Unload(domain)
        End Try
    End Function

    Private Class Exporter
        Inherits MarshalByRefObject

        Public Function Run(ByVal csv As Boolean) As String
            Dim table As New DataTable
            ' AutoGenerateColumns is off so only the declared columns appear, and AllowSorting
            ' turns each header into a LinkButton.
            Dim gv As New GridView With {.AutoGenerateColumns = False, .AllowSorting = True}
            For Each column As String In {"Chamber", "Type", "Number", "Measure, Title, and Description", "Committee"}
                table.Columns.Add(column)
                gv.Columns.Add(New HyperLinkField With {.DataTextField = column, .HeaderText = column, .SortExpression = column})
            Next
            gv.Columns.Add(New TemplateField With {.ItemTemplate = New ButtonAndLabel})
            table.Rows.Add("S", "B", "12", "Taxes, income", "WAM")
            ' The values are shifted on purpose: the expected CSV line "x, H B: 7, JUD" shows
            ' merging follows cell values, not positions, as "x" stays alone while the trimmed " H
            ' " merges with "B" and "7".
            table.Rows.Add("x", " H ", "B", "7", "JUD")
            gv.DataSource = table
            gv.DataBind()
            Dim output As New StringWriter
            ' The export writes to the current response, here one whose output goes into the
            ' StringWriter that Run returns.
            HttpContext.Current = New HttpContext(New HttpRequest("report.aspx", "http://127.0.0.1/report.aspx", ""), New HttpResponse(output))
            If csv Then GridViewExportUtil.ExportCsv("report.csv", gv) Else GridViewExportUtil.Export("report.xls", gv)
            Return output.ToString()
        End Function
    End Class

    ''' <summary>
    ''' The ImageButton has no text, so the expected exports show only the label's "ok" in this
    ''' column.
    ''' </summary>
    Private Class ButtonAndLabel
        Implements UI.ITemplate

        Public Sub InstantiateIn(ByVal container As UI.Control) Implements UI.ITemplate.InstantiateIn
            container.Controls.Add(New ImageButton)
            container.Controls.Add(New Label With {.Text = "ok"})
        End Sub
    End Class

    <Fact>
    Public Sub ExportCsvExpandsTheMeasureHeaderAndMergesMeasureNumbers()
        Dim nl As String = Environment.NewLine
        ' The one "Measure, Title, and Description" header becomes four headers, the comma in
        ' "Taxes, income" becomes "_" so it cannot split a cell, and every line, header included,
        ' ends with ", ".
        Assert.Equal("Chamber, Type, Number, Measure No., Measure Title, Report Title, Description, Committee, " & nl &
                     "S B: 12, Taxes_ income, WAM, ok, " & nl & "x, H B: 7, JUD, ok, " & nl, Export(True))
    End Sub

    <Fact>
    Public Sub ExportWritesTheSameCellsAsATable()
        Dim html As String = Export(False)
        Assert.Contains("<td>Measure No.</td><td>Measure Title</td><td>Report Title</td><td>Description</td><td>Committee</td>", html)
        ' Unlike the CSV, the table keeps the comma in "Taxes, income", while the header expansion
        ' and number merging are the same.
        Assert.Contains("<td>S B: 12</td><td>Taxes, income</td><td>WAM</td><td>ok</td>", html)
    End Sub

End Class
