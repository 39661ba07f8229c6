Imports EclipseShared
Imports Reporting
Imports Xunit

Public Class ReportTests

    Public Sub New()
        TestData.Clean()
    End Sub

    ''' <summary>The column's values in the table, joined by spaces: in row order, or sorted.</summary>
    Private Shared Function Names(ByVal ds As DataSet, ByVal table As String, Optional ByVal inOrder As Boolean = False,
                                  Optional ByVal column As String = "full_filename") As String
        ' Values are converted with ToString, so DBNull becomes an empty string and an empty table
        ' gives an empty result.
        Dim values As IEnumerable(Of String) = ds.Tables(table).Rows.Cast(Of DataRow).Select(Function(r) r(column).ToString)
        ' Ordinal sorting compares character codes, so HB2 comes before SB1. Pass inOrder to check
        ' the query's own row order instead.
        If Not inOrder Then values = values.OrderBy(Function(v) v, StringComparer.Ordinal)
        Return String.Join(" ", values)
    End Function

    Private Shared Sub AddReport(ByVal key As Integer, ByVal number As Integer, ByVal conference As Integer, ByVal chamber As String)
        ' confrpt 1 marks a conference report and 0 a standing one. by_chamber is the filing
        ' chamber, H or S.
        Exec("INSERT INTO Table_CommRpt (p_key, rpt_no, confrpt, by_chamber) VALUES (@p0, @p1, @p2, @p3)", key, number, conference, chamber)
    End Sub

    Private Shared Sub SetColumn(ByVal key As Integer, ByVal column As String, ByVal value As Object)
        Exec("UPDATE Table_Measure SET " & column & " = @p1 WHERE p_key = @p0", key, value)
    End Sub

    Private Shared Function LastSession(ByVal key As Integer) As Integer
        ' Moving the measure one session back makes it fall outside current-session lists.
        ' Returning the key lets calls nest.
        Exec("UPDATE Table_Measure SET session_year = session_year - 1 WHERE p_key = @p0", key)
        Return key
    End Function

    Private Shared Function Notice(ByVal time As Date, ByVal conf As Integer) As Integer
        ' Every notice uses the same room and file, and conf 1 makes it a conference hearing.
        ' Returns the new notice_key.
        Return CInt(Exec("INSERT INTO Table_HearingNotice (timedate, room, filename, conf) VALUES (@p0, '016', 'HEARING_JUD.HTM', @p1) " &
                         "RETURNING notice_key", time, conf))
    End Function

    Private Shared Sub Item(ByVal notice As Integer, ByVal key As Integer, ByVal comm As String, Optional ByVal deleted As Integer = 0)
        ' deleted 1 marks an item that is withdrawn from its notice.
        Exec("INSERT INTO Table_HearingItems (notice_key, p_key, comm, deleted) VALUES (@p0, @p1, @p2, @p3)", notice, key, comm, deleted)
    End Sub

    Private Shared Function Legislator(ByVal name As String) As Integer
        Return CInt(Exec("INSERT INTO table_legislators (distinct_name) VALUES (@p0) RETURNING leg_key", name))
    End Function

    Private Shared Sub AssertNotices(ByVal notices As RptHearingNotice, ByVal heading As String, ByVal measures As String)
        Dim ds As DataSet = notices.Generate()
        ' ReportHeading is read only after Generate has run.
        Assert.Equal(heading, notices.ReportHeading)
        Assert.Equal(measures, Names(ds, "Hearings"))
    End Sub

    <Fact>
    Public Sub StandingListFiltersByChamberAndTypeAndTitlesIt()
        ' Five reports: Senate standing reports on a bill, on an SR and on an SCR, a House
        ' standing report, and a Senate conference report.
        AddReport(AddMeasure("SB", 12, "Taxes"), 4, 0, "S")
        AddReport(AddMeasure("SR", 3, "Thanks"), 5, 0, "S")
        AddReport(AddMeasure("HB", 7, "Roads"), 6, 0, "H")
        AddReport(AddMeasure("SCR", 5, "Parks"), 7, 0, "S")
        AddReport(AddMeasure("SB", 13, "Fees"), 8, 1, "S")
        Dim list As New RptCommRptList With {.RptChamber = Chamber.Senate, .RptOnBills = True, .RptOnResos = True}
        ' Only SB12 and SR3 survive. Their stdcomm_filename shows Senate standing reports labelled
        ' SSCR.
        Assert.Equal("SB12_SSCR4_ SR3_SSCR5_", Names(list.Generate(), "CommitteeReports", column:="stdcomm_filename"))
        ' The title names each chosen measure kind and the filing chamber.
        Assert.Equal("Standing Committee Reports for Bills for Resolutions filed by the Senate", list.RptTitle)
    End Sub

    <Fact>
    Public Sub ConferenceListTakesHouseFiledReports()
        AddReport(AddMeasure("SB", 12, "Taxes"), 2, 1, "H")
        AddReport(AddMeasure("HB", 7, "Roads"), 3, 1, "S")
        AddReport(AddMeasure("HB", 8, "Rails"), 9, 0, "H")
        ' A Senate conference list is expected to take the House-filed conference report, so SB12
        ' appears and HB7 does not.
        Dim list As New RptCommRptList With {.RptType = CommRptListType.Conference, .RptChamber = Chamber.Senate, .RptOnBills = True}
        Assert.Equal("SB12_CCR2_", Names(list.Generate(), "CommitteeReports", column:="stdcomm_filename"))
        Assert.Equal("Conference Committee Reports for Bills ", list.RptTitle)
        ' After Generate, RptChamber reads House, the chamber that filed the reports.
        Assert.Equal(Chamber.House, list.RptChamber)
    End Sub

    <Fact>
    Public Sub SessionListLeavesOutEarlierSessions()
        AddReport(AddMeasure("SB", 12, "Taxes"), 4, 0, "S")
        AddReport(LastSession(AddMeasure("HB", 1, "Old")), 1, 0, "H")
        ' With no timeframe set, the last-session HB1 is left out, and RptTimeframe.All brings it
        ' back. With neither bills nor resolutions chosen, the title ends in a space.
        Dim list As New RptCommRptList With {.RptChamber = Chamber.Both}
        Assert.Equal("SB12", Names(list.Generate(), "CommitteeReports"))
        list.RptTimeframe = RptTimeframe.All
        Assert.Equal("HB1 SB12", Names(list.Generate(), "CommitteeReports"))
        Assert.Equal("Standing Committee Reports ", list.RptTitle)
    End Sub

    <Fact>
    Public Sub ReportNumberGivesItsMeasuresKey()
        Dim key As Integer = AddMeasure("SB", 12, "Taxes")
        AddReport(key, 4, 0, "S")
        AddReport(AddMeasure("HB", 7, "Roads"), 4, 0, "H")
        ' Report number 4 exists in both chambers, and the Senate filter picks SB12's key. No
        ' Senate report 5 exists, so that lookup throws.
        Dim lookup As New RptCommRptList With {.RptChamber = Chamber.Senate, .RptNumber = 4}
        Assert.Equal(key, lookup.RptNumToMeasureId())
        lookup.RptNumber = 5
        Assert.Throws(Of InfoSystemException)(Function() lookup.RptNumToMeasureId())
    End Sub

    <Fact>
    Public Sub NoticesByTimeRangeWithTheirHeadings()
        ' Notices fall two days ahead, today, three days back and on a fixed 2025 date. SB15's
        ' item is deleted and is never listed.
        Dim future As Integer = Notice(Today.AddDays(2), 0)
        Item(future, AddMeasure("SB", 12, "Taxes"), "JUD")
        Item(future, AddMeasure("SB", 15, "Gone"), "JUD", deleted:=1)
        Item(Notice(Today, 0), AddMeasure("HB", 7, "Roads"), "FIN")
        Item(Notice(Today.AddDays(-3), 0), AddMeasure("SB", 13, "Fees"), "JUD")
        Item(Notice(New Date(2025, 3, 14, 10, 0, 0), 0), AddMeasure("SB", 14, "Dues"), "JUD")
        Dim all As String = " for all House and Senate measures in all committees"
        Dim notices As New RptHearingNotice
        ' The default range covers today and later, giving HB7 and SB12. Past gives SB13 and SB14,
        ' and Today gives HB7 alone.
        AssertNotices(notices, "Hearing notices" & all, "HB7 SB12")
        notices.TimeRange = Timeframe.Past
        AssertNotices(notices, "Past hearing notices" & all, "SB13 SB14")
        notices.TimeRange = Timeframe.Today
        AssertNotices(notices, "Today's hearing notices" & all, "HB7")
        notices.TimeRange = Timeframe.CustomDate
        ' CustomDate uses HearingDate's day and puts it in the heading as 3/14/2025.
        notices.HearingDate = New Date(2025, 3, 14)
        AssertNotices(notices, "3/14/2025 hearing notices" & all, "SB14")
    End Sub

    <Fact>
    Public Sub NoticesForOneMeasureOrSomeCommittees()
        Dim future As Integer = Notice(Today.AddDays(1), 0)
        Item(future, AddMeasure("SB", 12, "Taxes"), "JUD")
        Item(future, AddMeasure("HB", 7, "Roads"), "FIN/WAM")
        Item(future, AddMeasure("SB", 13, "Fees"), "EDU")
        ' A measure number narrows the list to SB12 and names it in the heading.
        Dim notices As New RptHearingNotice With {.MeasureNotices = "SB12"}
        AssertNotices(notices, "Hearing notices for measure number SB12 in all committees", "SB12")
        notices.MeasureNotices = Nothing
        ' The committee filter matches JUD and the WAM part of FIN/WAM, but not EDU. The heading
        ' joins the chosen codes with a comma.
        notices.CommNotice = New ArrayList From {"JUD", "WAM"}
        AssertNotices(notices, "Hearing notices for all House and Senate measures in JUD, WAM", "HB7 SB12")
    End Sub

    <Fact>
    Public Sub ConferenceNoticesByReferralAndByLegislator()
        Dim sb12 As Integer = AddMeasure("SB", 12, "Taxes"), hb7 As Integer = AddMeasure("HB", 7, "Roads")
        Dim sb13 As Integer = AddMeasure("SB", 13, "Fees")
        Dim conference As Integer = Notice(Today.AddDays(1), 1)
        Item(conference, sb12, "")
        Item(conference, hb7, "")
        Item(Notice(Today.AddDays(1), 0), sb13, "JUD")
        ' SB12's JUD row is flagged as its latest Senate referral. HB7 has a JUD row with neither
        ' latest flag set and a FIN row flagged as its latest House referral. SB13 sits on a
        ' non-conference notice.
        Exec("INSERT INTO table_referral (p_key, ref, latest_sref, latest_href) VALUES (@p0, 'JUD', 1, 0), (@p1, 'JUD', 0, 0), " &
             "(@p1, 'FIN', 0, 1), (@p2, 'JUD', 1, 0)", sb12, hb7, sb13)
        Exec("INSERT INTO Table_ConfComm (p_key, leg_key, chair_member) VALUES (@p0, @p1, 1), (@p2, @p3, 0)",
             sb12, Legislator("KIM"), hb7, Legislator("LEE"))
        Dim notices As New RptHearingNotice With {.RptType = NoticeRptType.InConfReferredTo, .CommNotice = New ArrayList From {"JUD"}}
        ' JUD keeps only SB12, leaving out HB7, whose JUD row has no latest flag. An empty list
        ' means any committee and gives both conference measures.
        AssertNotices(notices, "Hearing notices for all House and Senate measures referred to JUD", "SB12")
        notices.CommNotice = New ArrayList
        AssertNotices(notices, "Hearing notices for all House and Senate measures referred to any committee", "HB7 SB12")
        ' KIM is SB12's conference committee member with chair_member 1, so the list for KIM holds
        ' SB12 alone.
        notices = New RptHearingNotice With {.RptType = NoticeRptType.InConfForLegislator, .Legislator = "KIM"}
        AssertNotices(notices, "Hearing notices for all House and Senate measures for KIM", "SB12")
        Assert.Equal("1", Names(notices.Generate(), "Hearings", column:="chair_member"))
    End Sub

    <Fact>
    Public Sub TypeListsHoldTheirTypesInOrder()
        ' Each type gets number 2 and a title equal to its type. JC also gets number 1 so that
        ' ordering can be checked.
        For Each type As String In {"HR", "SR", "GM", "HCR", "SCR", "MC", "JC", "SB"}
            AddMeasure(type, 2, type)
        Next
        AddMeasure("JC", 1, "JC")
        Dim web As New Webreports
        Assert.Equal("GM2", Names(web.GMreport(), "GM", True))
        Assert.Equal("SR2", Names(web.SRreport(), "SR", True))
        Assert.Equal("HR2", Names(web.HRreport(), "HR", True))
        Assert.Equal("SCR2", Names(web.SCRreport(), "SCR", True))
        Assert.Equal("HCR2", Names(web.HCRreport(), "HCR", True))
        ' JC1, then JC2, then MC2 shows the combined list ordered by type and then number. SB2
        ' appears in none of these lists.
        Assert.Equal("JC1 JC2 MC2", Names(web.JCMCDCreport(), "JCMCDC", True))
    End Sub

    <Fact>
    Public Sub DeadlineListsHoldMeasuresPastEachDeadline()
        Dim sql As String = "INSERT INTO Table_Deadlines (p_key, first_crossover, second_crossover, final_decking) VALUES (@p0, @p1, @p2, @p3)"
        ' Deadline flags: SB1 has all three set; the last-session HB2 has both crossovers; SR3 has
        ' first crossover and final decking; HCR4 has none. HB5 has no deadline row.
        Exec(sql, AddMeasure("SB", 1, "Taxes", "Introduced"), 1, 1, 1)
        Exec(sql, LastSession(AddMeasure("HB", 2, "Roads", "Introduced")), 1, 1, 0)
        Exec(sql, AddMeasure("SR", 3, "Thanks", "Offered"), 1, 0, 1)
        Exec(sql, AddMeasure("HCR", 4, "Parks"), 0, 0, 0)
        AddMeasure("HB", 5, "Rails", "Introduced")
        Dim web As New Webreports
        ' Only SB1 is expected as passed. SR3, a resolution with final_decking set, is listed as
        ' adopted instead.
        Assert.Equal("SB1", Names(web.MeasuresPassedReport(), "MeasuresPassed"))
        Assert.Equal("SR3", Names(web.ResosAdopted(), "Resos"))
        ' The all list for first crossover gives HB2 and SB1 in query order. The recent list drops
        ' the last-session HB2, and SR3 appears in neither.
        Assert.Equal("HB2 SB1", Names(web.PassedFirstX("all"), "PassedFirstX", True))
        Assert.Equal("SB1", Names(web.PassedFirstX("recent"), "PassedFirstX"))
        Assert.Equal("HB2 SB1", Names(web.PassedSecondX("all"), "PassedSecondX", True))
        Assert.Equal("SB1", Names(web.PassedSecondX("recent"), "PassedSecondX"))
        ' House bills introduced: all covers HB2 and HB5, and current only HB5. The Senate list
        ' gives SB1.
        Assert.Equal("HB2 HB5", Names(web.BillsIntroduced("house", "all"), "Billintro"))
        Assert.Equal("HB5", Names(web.BillsIntroduced("house", "current"), "Billintro"))
        Assert.Equal("SB1", Names(web.BillsIntroduced("senate", "all"), "Billintro"))
    End Sub

    <Fact>
    Public Sub GovernorListsHoldVetoesActsAndReports()
        ' The status line gets code 2959, which is the line IntentToVeto is expected to list.
        Exec("UPDATE table_Status SET code = 2959 WHERE p_key = @p0", AddMeasure("SB", 1, "Taxes", "Intent to veto"))
        SetColumn(AddMeasure("HB", 2, "Roads"), "gm_filename", "GM5.doc")
        SetColumn(AddMeasure("SB", 3, "Fees"), "gov_action", CInt(GovAction.VetoOverride))
        Exec("INSERT INTO table_act (p_key, act_no) VALUES (@p0, 20), (@p1, 10)", AddMeasure("HB", 4, "Rails"), AddMeasure("SB", 5, "Dues"))
        ' GM6 is typed RptToLeg and GM7 AdvCons, and only GM6 is expected in ReportToLeg.
        SetColumn(AddMeasure("GM", 6, "Report"), "gm_type", CInt(GMType.RptToLeg))
        SetColumn(AddMeasure("GM", 7, "Nominee"), "gm_type", CInt(GMType.AdvCons))
        Dim web As New Webreports
        Assert.Equal("SB1", Names(web.IntentToVeto(), "MeasuresPassed"))
        Assert.Equal("HB2", Names(web.VetoList(), "Veto"))
        Assert.Equal("SB3", Names(web.VetoOverride(), "Veto"))
        ' Acts are listed by act number, so SB5 with act 10 comes before HB4 with act 20.
        Assert.Equal("SB5 HB4", Names(web.Acts(), "Acts", True))
        Assert.Equal("GM6", Names(web.ReportToLeg(), "ReportToLeg"))
    End Sub

    <Fact>
    Public Sub DisagreeAndCommitteeReportListsOfTheSite()
        ' HB2 is moved to the last session, so it appears only in the all lists.
        Dim sb1 As Integer = AddMeasure("SB", 1, "Taxes"), hb2 As Integer = LastSession(AddMeasure("HB", 2, "Roads"))
        SetColumn(sb1, "h_disagree", 1)
        SetColumn(hb2, "h_disagree", 1)
        SetColumn(AddMeasure("SB", 3, "Fees"), "s_disagree", 1)
        AddReport(sb1, 1, 1, "H")
        AddReport(hb2, 2, 0, "H")
        Dim web As New Webreports
        Assert.Equal("HB2 SB1", Names(web.DisagreeH("all"), "Hdisagree"))
        Assert.Equal("SB1", Names(web.DisagreeH("current"), "Hdisagree"))
        Assert.Equal("SB3", Names(web.DisagreeS("current"), "Sdisagree"))
        ' SB1's House conference report is the only conference list entry.
        Assert.Equal("SB1", Names(web.ConferenceCommitteeReport(), "CommitteeReports"))
        Assert.Equal("HB2", Names(web.StandingCommitteeRpt(Chamber.House, "all"), "CommitteeReports"))
        ' HB2's standing report belongs to last session, so the current House list is empty and
        ' Names returns an empty string.
        Assert.Equal("", Names(web.StandingCommitteeRpt(Chamber.House, "current"), "CommitteeReports"))
    End Sub

    <Fact>
    Public Sub OneMeasuresInfoIntroducersStatusAndFiles()
        Dim key As Integer = AddMeasure("SB", 12, "Taxes", "Introduced", "Passed First Reading")
        AddMeasure("HB", 12, "Roads", "Introduced")
        Exec("INSERT INTO Table_Introducers (p_key, leg_key) VALUES (@p0, @p1), (@p0, @p2)", key, Legislator("KIM"), Legislator("LEE"))
        Dim web As New Webreports
        Assert.Equal("Taxes", Names(web.GetBillInfo("SB", 12), "Info", column:="measure_title"))
        ' Both introducers are joined into one introString, KIM then LEE.
        Assert.Equal("KIM, LEE", Names(web.getIntroducer("SB", 12), "Introstring", column:="introString"))
        Assert.Equal("Introduced Passed First Reading", Names(web.GetBillStatus("SB", 12), "Status", True, "status_text"))
        ' Unlike StatusObj.GetStatus, a missing measure here gives Nothing rather than an
        ' exception.
        Assert.Null(web.GetBillStatus("SB", 99))
        ' SetFilename fills the HTML and PDF names from the key, so SB12 gives SB12_.htm and
        ' SB12_.pdf.
        web.SetFilename(key)
        Assert.Equal("SB12_.htm", web.HtmlFileName)
        Assert.Equal("SB12_.pdf", web.PdfFileName)
        ' The expected text uses today's date in MMM dd, yyyy form and a 12-hour time with AM or
        ' PM.
        Assert.Matches("^This report was generated on " & Now.ToString("MMM dd, yyyy") & " at \d{1,2}:\d\d:\d\d [AP]M$", web.DateTime())
    End Sub

End Class
