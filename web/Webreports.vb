' Builds the data behind the web reports: most methods assemble a SQL statement against a
' reporting view and hand the command to SharedStuff.FillDataSet with a table name, while the rest
' delegate to bill or report objects and return what they produce. SetFilename is the only method
' that changes state. It loads a measure's HTML and PDF file names into the two fields that
' HtmlFileName and PdfFileName expose, so it must run before those properties are read. Methods
' taking a timeframe or chamber string map it to a view or type code through Select Case.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.SqlClient
Imports EclipseShared
Imports LegislativeDocs
Imports Reporting


Public Class Webreports
    ''' <summary>
    ''' Filled by SetFilename from the html_filename column, or set directly through HtmlFileName.
    ''' </summary>
    Private _htmlfilename As String
    Private _pdffilename As String

    Public Property HtmlFileName() As String
        Get
            Return _htmlfilename
        End Get
        Set(ByVal value As String)
            _htmlfilename = value
        End Set
    End Property

    Public Property PdfFileName() As String
        Get
            Return _pdffilename
        End Get
        Set(ByVal value As String)
            _pdffilename = value
        End Set
    End Property
    ''' <summary>
    ''' Opens its own connection from SharedStuff.ReportsConnString instead of using FillDataSet. It
    ''' reads only the first matching row and keeps two of the three selected columns.
    ''' </summary>
    Public Function SetFilename(ByVal pkey As Integer) As Boolean

        '****** master connection ********
        Dim RptCN As New SqlConnection(SharedStuff.ReportsConnString)

        Dim sql As String = "SELECT vw_measure.pdf_filename, vw_measure.html_filename, vw_measure.doc_filename " & _
        "FROM vw_measure WHERE p_key = @pkey"

        Dim cmd As New SqlCommand(sql, RptCN)
        cmd.Parameters.AddWithValue("@pkey", pkey)

        Try
            RptCN.Open()

            'Fill data table read-only
            Dim reader As SqlDataReader

            reader = cmd.ExecuteReader()
            ' If no row has that p_key, Read returns False and the column reads below throw. A
            ' NULL column also throws when assigned to the String field. Either exception reaches
            ' the Catch and is thrown on to the caller.
            reader.Read()
            _htmlfilename = reader("html_filename")
            _pdffilename = reader("pdf_filename")

        Catch ex As Exception
            Throw ex


        Finally
            ' Runs whether the read succeeds or throws, so the connection is closed on every path
            ' out of the method.
            RptCN.Close()
        End Try

    End Function
    Public Function DateTime() As String

        Dim theDate, theTime As String
        ' The format gives a three-letter month, two-digit day and four-digit year, in the
        ' server's current culture.
        theDate = DateValue(Now).ToString("MMM dd, yyyy")
        ' TimeOfDay returns a Date holding only the time, which the implicit conversion to String
        ' renders as a time.
        theTime = TimeOfDay()
        DateTime = "This report was generated on " & theDate & " at " & theTime

    End Function
    Public Function GetBillInfo(ByVal BillType As String, ByVal BillNumber As Integer) As DataSet

        Dim billinfo As New JcMcDcObj
        billinfo.BillType = BillType
        billinfo.Number = BillNumber
        ' Unlike GetBillStatus, any exception from GetInfo reaches the caller.
        GetBillInfo = billinfo.GetInfo

    End Function
    Public Function GetBillStatus(ByVal BillType As String, ByVal BillNumber As Integer) As DataSet

        Dim billinfo As New StatusObj
        billinfo.BillType = BillType
        billinfo.Number = BillNumber
        ' Any exception from GetStatus is swallowed and Nothing is returned, so callers must test
        ' the result for Nothing.
        Try
            GetBillStatus = billinfo.GetStatus
        Catch ex As Exception
            GetBillStatus = Nothing
        End Try


    End Function
    Public Function getIntroducer(ByVal BillType As String, ByVal BillNumber As Integer) As DataSet

        Dim billinfo As New JcMcDcObj
        billinfo.BillType = BillType
        billinfo.Number = BillNumber
        ' Exists is called before MeasureID is read, and its return value is not used.
        billinfo.Exists()

        ' Returns one row with a single introString column, produced by the database function for
        ' that measure key.
        Dim sql As String = "SELECT dbo.introstring(@pkey) as introString"

        ' As in every query method here, the command has no connection of its own; FillDataSet
        ' receives only the command.
        Dim cmd As New SqlClient.SqlCommand(sql)
        cmd.Parameters.AddWithValue("@pkey", billinfo.MeasureID)
        getIntroducer = SharedStuff.FillDataSet(cmd, "Introstring")

    End Function
    ''' <summary>
    ''' GMreport through HCRreport share one pattern and differ only in the type literal and the
    ''' DataSet table name.
    ''' </summary>
    Public Function GMreport() As DataSet

        Dim sql As String = "SELECT * FROM vw_Measure where type='GM' ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        GMreport = SharedStuff.FillDataSet(cmd, "GM")

    End Function
    Public Function SRreport() As DataSet

        Dim sql As String = "SELECT * FROM vw_Measure where type='SR' ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        SRreport = SharedStuff.FillDataSet(cmd, "SR")

    End Function
    Public Function HRreport() As DataSet

        Dim sql As String = "SELECT * FROM vw_Measure where type='HR' ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        HRreport = SharedStuff.FillDataSet(cmd, "HR")

    End Function
    Public Function SCRreport() As DataSet

        Dim sql As String = "SELECT * FROM vw_Measure where type='SCR' ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        SCRreport = SharedStuff.FillDataSet(cmd, "SCR")

    End Function
    Public Function HCRreport() As DataSet

        Dim sql As String = "SELECT * FROM vw_Measure where type='HCR' ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        HCRreport = SharedStuff.FillDataSet(cmd, "HCR")

    End Function
    Public Function JCMCDCreport() As DataSet

        ' Sorting by type first keeps the three types in separate blocks, each ordered by number.
        Dim sql As String = "SELECT * FROM vw_measure where type in ('JC', 'MC', 'DC') ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        JCMCDCreport = SharedStuff.FillDataSet(cmd, "JCMCDC")

    End Function
    Public Function MeasuresPassedReport() As DataSet

        Dim sql As String = "SELECT * FROM vw_RptFnlDecking05 ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        MeasuresPassedReport = SharedStuff.FillDataSet(cmd, "MeasuresPassed")

    End Function
    Public Function IntentToVeto() As DataSet

        ' The join can return one row per matching status row, so a measure may appear more than
        ' once. The table name "MeasuresPassed" is the same one MeasuresPassedReport uses.
        Dim sql As String = "select * from vw_measure join table_status on Table_status.p_key = vw_measure.p_key where table_status.code=2959 order by vw_measure.type, vw_measure.number"
        Dim cmd As New SqlClient.SqlCommand(sql)

        IntentToVeto = SharedStuff.FillDataSet(cmd, "MeasuresPassed")

    End Function
    Public Function VetoList() As DataSet

        ' Selects only measures whose gm_filename column has a value.
        Dim sql As String = "select * from vw_measure where gm_filename is not null order by type, number"
        Dim cmd As New SqlClient.SqlCommand(sql)

        VetoList = SharedStuff.FillDataSet(cmd, "Veto")

    End Function
    Public Function VetoOverride() As DataSet

        Dim sql As String = "select * from vw_RptOverride order by type, number"
        Dim cmd As New SqlClient.SqlCommand(sql)

        ' Uses the table name "Veto", the same as VetoList.
        VetoOverride = SharedStuff.FillDataSet(cmd, "Veto")

    End Function
    Public Function Acts() As DataSet

        ' Ordered by act number rather than by type and number, so the list follows act order.
        Dim sql As String = "SELECT * FROM vw_Measure JOIN table_act on table_act.p_key=vw_measure.p_key WHERE table_act.act_no IS NOT NULL ORDER BY table_act.act_no"

        Dim cmd As New SqlClient.SqlCommand(sql)

        Acts = SharedStuff.FillDataSet(cmd, "Acts")

    End Function
    Public Function PassedFirstX(ByVal timeframe As String) As DataSet

        Dim sql, viewname As String

        ' Only "all" and "recent" select a view. Any other value leaves the name empty, and the
        ' statement then has no table to select from.
        Select Case timeframe
            Case "all"
                viewname = "vw_rpt1stCrossover01"
            Case "recent"
                viewname = "vw_rpt1stCrossover01Active"
            Case Else
                viewname = ""
        End Select
        ' The four listed types are left out of both views' results.
        sql = "SELECT * FROM " & viewname & " WHERE type not in ('SR', 'HR', 'SCR', 'HCR') order by type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        PassedFirstX = SharedStuff.FillDataSet(cmd, "PassedFirstX")

    End Function
    Public Function PassedSecondX(ByVal timeframe As String) As DataSet

        Dim sql As String

        Select Case timeframe
            Case "all"
                ' The "recent" case runs the same query against vw_Activemeasure instead, so both
                ' cases filter on second_crossover = 1.
                sql = "SELECT * FROM vw_measure JOIN Table_Deadlines on table_deadlines.p_key=vw_measure.p_key WHERE table_deadlines.second_crossover=1 and vw_measure.type not in ('SR', 'HR', 'SCR', 'HCR') order by vw_measure.type, vw_measure.number"
            Case "recent"
                sql = "SELECT * FROM vw_Activemeasure JOIN Table_Deadlines on table_deadlines.p_key=vw_Activemeasure.p_key WHERE table_deadlines.second_crossover=1 and vw_Activemeasure.type not in ('SR', 'HR', 'SCR', 'HCR') order by vw_Activemeasure.type, vw_Activemeasure.number"

            Case Else
                ' An unmatched timeframe leaves the command text empty.
                sql = ""
        End Select

        Dim cmd As New SqlClient.SqlCommand(sql)

        PassedSecondX = SharedStuff.FillDataSet(cmd, "PassedSecondX")

    End Function
    Public Function ResosAdopted() As DataSet

        Dim sql As String = "SELECT * from vw_RptFnlDecking07 ORDER BY type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        ResosAdopted = SharedStuff.FillDataSet(cmd, "Resos")

    End Function
    Public Function ConferenceCommitteeReport() As DataSet

        Dim theRpt As New RptCommRptList
        ' Conference reports cover bills only, since RptOnResos is False.
        theRpt.RptType = CommRptListType.Conference
        theRpt.RptOnBills = True
        theRpt.RptOnResos = False
        ConferenceCommitteeReport = theRpt.Generate

    End Function
    Public Function StandingCommitteeRpt(ByVal chamber As Chamber, ByVal timeframe As String) As DataSet

        Dim theRpt As New RptCommRptList
        ' Only "all" and "current" set a timeframe. Any other value leaves RptTimeframe as the new
        ' RptCommRptList had it.
        Select Case timeframe
            Case "all"
                theRpt.RptTimeframe = RptTimeframe.All
            Case "current"

                theRpt.RptTimeframe = RptTimeframe.Session
        End Select

        theRpt.RptChamber = chamber
        theRpt.RptOnBills = True
        theRpt.RptOnResos = True
        theRpt.RptOnAdvCons = True
        StandingCommitteeRpt = theRpt.Generate

    End Function
    Public Function BillsIntroduced(ByVal chamber As String, ByVal timeframe As String) As DataSet

        Dim theView, theChamber As String
        ' For example, chamber "senate" with timeframe "current" gives SELECT * FROM
        ' vw_ActiveMeasureFirstStatus WHERE type IN ('SB'). Only the mapped literals reach the SQL
        ' text, never the caller's strings.
        Select Case timeframe
            Case "all"
                theView = "vw_measureFirstStatus"
            Case "current"
                theView = "vw_ActiveMeasureFirstStatus"
            Case Else
                theView = ""
        End Select
        Select Case chamber
            Case "senate"
                theChamber = "SB"
            Case "house"
                theChamber = "HB"
            Case Else
                theChamber = ""
        End Select
        Dim sql As String = "SELECT * FROM " & theView & " WHERE type IN ('" & theChamber & "')"

        Dim cmd As New SqlClient.SqlCommand(sql)

        BillsIntroduced = SharedStuff.FillDataSet(cmd, "Billintro")

    End Function
    Public Function DisagreeH(ByVal timeframe As String) As DataSet

        Dim theView As String
        ' Here the variable holds the whole statement, not just a view name. An unmatched
        ' timeframe leaves it empty.
        Select Case timeframe
            Case "all"
                theView = "select * from vw_webHdisag"
            Case "current"
                theView = "select * from vw_webHdisagActive"
            Case Else
                theView = ""
        End Select

        Dim cmd As New SqlClient.SqlCommand(theView)

        DisagreeH = SharedStuff.FillDataSet(cmd, "Hdisagree")

    End Function
    Public Function DisagreeS(ByVal timeframe As String) As DataSet

        Dim theView As String
        Select Case timeframe
            Case "all"
                theView = "select * from vw_webSdisag"
            Case "current"
                theView = "select * from vw_webSdisagActive"
            Case Else
                theView = ""
        End Select

        Dim cmd As New SqlClient.SqlCommand(theView)

        DisagreeS = SharedStuff.FillDataSet(cmd, "Sdisagree")

    End Function
    Public Function ReportToLeg() As DataSet

        ' Concatenating the GMType enum writes its numeric value into the SQL. Measures that
        ' appear in vw_advcons are excluded.
        Dim sql As String = "select * from vw_measure where gm_type=" & GMType.RptToLeg & " and type in ('gm', 'jc', 'dc', 'mc') and p_key not in (select p_key from vw_advcons) order by type, number"

        Dim cmd As New SqlClient.SqlCommand(sql)

        ReportToLeg = SharedStuff.FillDataSet(cmd, "ReportToLeg")

    End Function
End Class
