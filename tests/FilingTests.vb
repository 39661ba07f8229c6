Imports System.IO
Imports EclipseShared
Imports FileVault
Imports LegislativeDocs
Imports Xunit

''' <summary>
''' Each document object files a document written into TempCopyArea into its stores: DocuShare,
''' both web servers, the drafting, bill info and Senate daily CD folders.
''' </summary>
Public Class FilingTests

    ''' <summary>
    ''' The seeded legislative day 7 falls on this date, which is why daily CD files are expected
    ''' under Day07.
    ''' </summary>
    Private ReadOnly CdDate As New Date(2026, 1, 20)
    ' Bills stay in the biennium's first year; other drafting files go to the year the vault is in.
    Private ReadOnly ThisYear As String = If(Now.Year Mod 2 = 0, "2026/", "2025/")

    Public Sub New()
        TestData.Clean()
        Dim handle As Integer = 0
        ' Handles are numbered in list order. Senate Order of the Day therefore gets Collection-4,
        ' which the single-copy test reads directly.
        For Each title As String In {"SB0001-0050", "HB0001-0050", "Senate Action Sheets", "Senate Order of the Day",
                                     "House Referral Sheets", "Gms and JCs"}
            handle += 1
            Exec("INSERT INTO Table_DocushareCollection (Title, HandleNum) VALUES (@p0, @p1)", title, "Collection-" & handle)
        Next
        ' Day number 7 on CdDate lets filings that carry .CdDate find their Day07 folder.
        Exec("INSERT INTO Table_LegislativeDay (legislative_day, leg_date) VALUES (7, @p0)", CdDate)
        ' Copies the shared digest assets from the test output folder into the daily CD root. One
        ' test checks that this is the only directory there afterwards.
        My.Computer.FileSystem.CopyDirectory(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "CommonDigestFiles"), Setting("DailyCdPath") & "CommonDigestFiles")
    End Sub

    ''' <summary>
    ''' The file holds the prefix followed by its own name, e.g. "Text of SAS 5.DOC", so a converted
    ''' copy can be traced back to its source.
    ''' </summary>
    Private Shared Sub Write(ByVal name As String, Optional ByVal text As String = "Text of ")
        File.WriteAllText(SharedStuff.TempCopyArea & name, text & name)
    End Sub

    ''' <summary>The titles of the DocuShare items in the collection of this title.</summary>
    Private Shared Function DocuShare(ByVal collection As String) As String()
        ' The HandleNum of the named collection names that collection's item folder under
        ' DocuShareStore.
        Dim folder As String = Setting("DocuShareStore") &
            CStr(Exec("SELECT HandleNum FROM Table_DocushareCollection WHERE Title = @p0", collection))
        ' A collection that nothing was filed into has no folder, which gives an empty array
        ' rather than an exception.
        If Not Directory.Exists(folder) Then Return {}
        ' Each item has an XML side file whose title element is read. The *.xml filter skips the
        ' document copies stored beside it.
        Return Directory.GetFiles(folder, "*.xml").Select(Function(side) XElement.Load(side).Element("title").Value).ToArray()
    End Function

    Private Shared Sub OnWeb(ByVal folder As String, ByVal ParamArray names() As String)
        ' Filing must reach both web servers, and each one gets the same session2009 subfolder.
        For Each web As String In {SharedStuff.Web1Path, SharedStuff.Web2Path}
            Exist(web & "session2009/" & folder & "/", names)
        Next
    End Sub

    Private Shared Sub Exist(ByVal folder As String, ByVal ParamArray names() As String)
        For Each name As String In names
            Assert.True(File.Exists(folder & name), folder & name & " missing")
        Next
    End Sub

    Private Shared Sub TempIsEmpty()
        ' Every successful filing is expected to remove its temp copies, including the converted
        ' htm and pdf files.
        Assert.Empty(Directory.GetFiles(SharedStuff.TempCopyArea))
    End Sub

    <Fact>
    Public Sub ActionSheetDocGoesToDocuShareAndTheWeb()
        Write("SAS 5.DOC")
        ' The name is given in lower case while the file on disk is upper case. The expected
        ' outputs use the upper-case stem, replace the space with an underscore and add a trailing
        ' underscore.
        Assert.True((New ActionSheetObj With {.InternalName = "sas 5.doc"}).File())
        Assert.Equal({"SAS 5"}, DocuShare("Senate Action Sheets"))
        OnWeb("ActionSheets", "SAS_5_.htm", "SAS_5_.pdf")
        Assert.Contains("Text of SAS 5.DOC", File.ReadAllText(SharedStuff.Web1Path & "session2009/ActionSheets/SAS_5_.htm"))
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub AttendanceGoesToTheWeb()
        Write("HSEDAILYATTEND 5.PDF")
        ' A PDF is expected on the web under its upper-cased name, space included, with no
        ' conversion.
        Assert.True((New AttendanceObj With {.InternalName = "HseDailyAttend 5.pdf"}).File())
        OnWeb("Attendance", "HSEDAILYATTEND 5.PDF")
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub FloorActionGoesToTheWebTableAndFeed()
        Write("FLOORACTION 3.DOC")
        Dim action As New FloorActionObj With {.InternalName = "FLOORACTION 3.DOC", .Title = "Third day",
                                               .Description = "Floor action of the third day", .FlrActionDate = CdDate}
        Assert.True(action.File())
        OnWeb("FloorActions", "FLOORACTION_3_.htm", "FLOORACTION_3_.pdf")
        TempIsEmpty()
        ' The table stores links relative to session2009. The row is found here both by PubDate
        ' and by Title.
        Assert.Equal("FloorActions/FLOORACTION_3_.htm", CStr(Exec("SELECT HTML_link FROM Table_SDailyFA WHERE PubDate = @p0", CdDate)))
        Assert.Equal("FloorActions/FLOORACTION_3_.pdf", CStr(Exec("SELECT PDF_link FROM Table_SDailyFA WHERE Title = 'Third day'")))
        For Each web As String In {SharedStuff.Web1Path, SharedStuff.Web2Path}
            ' Filing also refreshes the floor action feed on both web paths.
            Assert.Contains("Floor action of the third day:<BR /><a href='http://www.legislature.example/session2009/FloorActions/FLOORACTION_3_.htm'>",
                            File.ReadAllText(web & "session2009/rss/SDailyFA.xml"))
        Next

        ' A ready file sets its own link only.
        Write("FLOORACTION 4.PDF")
        Assert.True((New FloorActionObj With {.InternalName = "FLOORACTION 4.PDF", .Title = "Fourth day",
                                               .Description = "Fourth", .FlrActionDate = CdDate}).File())
        OnWeb("FloorActions", "FLOORACTION 4.PDF")
        ' The PDF link keeps the space of the ready file's name, unlike the underscored converted
        ' names above.
        Assert.Equal(DBNull.Value, Exec("SELECT HTML_link FROM Table_SDailyFA WHERE Title = 'Fourth day'"))
        Assert.Equal("FloorActions/FLOORACTION 4.PDF", CStr(Exec("SELECT PDF_link FROM Table_SDailyFA WHERE Title = 'Fourth day'")))
    End Sub

    <Fact>
    Public Sub SenateFloorAmendmentGoesToEveryStoreAndTheDailyCd()
        ' UserChamber is shared state that decides the filing chamber. Each test sets it itself
        ' rather than relying on an earlier test.
        SharedStuff.UserChamber = "S"
        Write("SB12 SFA1.DOC")
        Assert.True((New FloorAmendmentObj With {.InternalName = "SB12 SFA1.DOC", .CdDate = CdDate}).File())
        Assert.Equal({"SB12 SFA1"}, DocuShare("SB0001-0050"))
        OnWeb("bills", "SB12_SFA1_.htm", "SB12_SFA1_.pdf")
        Exist(Setting("DailyCdPath") & "Day07/Measures/", "SB12_SFA1_.htm", "SB12_SFA1_.pdf")
        ' The DOC keeps its original name and lands in the fixed 2025 year folder.
        Exist(Setting("DraftingPath") & "2025/Senate/SBs/", "SB12 SFA1.DOC")
        ' Bill info folders pad the number to four digits: SB12 goes to SB0012, JC5 to JC0005 and
        ' MC7 to MC0007.
        Exist(Setting("BillInfoPath") & "SB0012/", "SB12_SFA1_.pdf", "SB12 SFA1.DOC")
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub OrderOfTheDayGoesToDocuShareAndTheWeb()
        Write("SOD 5.DOC")
        Assert.True((New OdObj With {.InternalName = "SOD 5.DOC"}).File())
        Assert.Equal({"SOD 5"}, DocuShare("Senate Order of the Day"))
        OnWeb("OrderOfTheDay", "SOD_5_.htm", "SOD_5_.pdf")
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub HouseProposedDraftGoesToDocuShareAndTheWebOnly()
        SharedStuff.UserChamber = "H"
        Write("HB3 PROPOSED.DOC")
        Assert.True((New ProposedDraftObj With {.InternalName = "HB3 PROPOSED.DOC", .CdDate = CdDate}).File())
        Assert.Equal({"HB3 PROPOSED"}, DocuShare("HB0001-0050"))
        OnWeb("bills", "HB3_PROPOSED_.htm", "HB3_PROPOSED_.pdf")
        ' Only the copied CommonDigestFiles folder exists afterwards, so a proposed draft creates
        ' no Day07 folder.
        Assert.Equal({"CommonDigestFiles"}, Directory.GetDirectories(Setting("DailyCdPath")).Select(AddressOf Path.GetFileName).ToArray())
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub HouseReferralSheetGoesToDocuShareDraftingAndTheWeb()
        Write("HREF 5.DOC")
        Assert.True((New ReferralSheetObj With {.InternalName = "HREF 5.DOC"}).File())
        Assert.Equal({"HREF 5"}, DocuShare("House Referral Sheets"))
        ' Referral sheets go to the year folder from ThisYear, not the fixed 2025 used for bills.
        Exist(Setting("DraftingPath") & ThisYear & "House/Referrals/", "HREF 5.DOC")
        OnWeb("Referrals", "HREF_5_.htm", "HREF_5_.pdf")
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub SenateSpecialCommitteeReportGoesToEveryStoreAndTheDailyCd()
        SharedStuff.UserChamber = "S"
        Write("SB12 SPCR3.DOC")
        Assert.True((New SplCommRptObj With {.InternalName = "SB12 SPCR3.DOC", .CdDate = CdDate}).File())
        Assert.Equal({"SB12 SPCR3"}, DocuShare("SB0001-0050"))
        ' The report is expected in both chambers' CommRpts folders under its name without the
        ' measure prefix, SPCR3.DOC.
        Exist(Setting("DraftingPath") & ThisYear & "House/CommRpts/", "SPCR3.DOC")
        Exist(Setting("DraftingPath") & ThisYear & "Senate/CommRpts/", "SPCR3.DOC")
        OnWeb("CommReports", "SB12_SPCR3_.htm", "SB12_SPCR3_.pdf")
        Exist(Setting("DailyCdPath") & "Day07/CommitteeReports/", "SB12_SPCR3_.htm", "SB12_SPCR3_.pdf")
        Exist(Setting("BillInfoPath") & "SB0012/", "SB12_SPCR3_.pdf", "SB12 SPCR3.DOC")
        TempIsEmpty()

        ' The measure row is added only after filing, just before the digest is built from what
        ' was filed into Day07.
        AddMeasure("SB", 12, "Clean water")
        Assert.True(New DailyCdSenate(CdDate).CreateDigest())
        ' The digest links the report under a lower-case committeereports path and labels it
        ' SPCR3.
        Assert.Contains("href='./committeereports/SB12_SPCR3_.htm'>SPCR3</a>", File.ReadAllText(Setting("DailyCdPath") & "Day07/DailyDigest.htm"))
        ' Deleting by the full name is expected to remove the Senate copy that was filed under the
        ' short name.
        Assert.True((New DraftingVault).DeleteFile("SB12 SPCR3.DOC"))
        Assert.False(File.Exists(Setting("DraftingPath") & ThisYear & "Senate/CommRpts/SPCR3.DOC"))
    End Sub

    <Fact>
    Public Sub JudiciaryCommunicationGoesToDocuShareBillInfoAndTheWeb()
        Write("JC5.DOC")
        Assert.True((New JcMcDcObj With {.InternalName = "JC5.DOC"}).File())
        Assert.Equal({"JC5"}, DocuShare("Gms and JCs"))
        OnWeb("bills", "JC5_.htm", "JC5_.pdf")
        Exist(Setting("BillInfoPath") & "JC0005/", "JC5_.pdf", "JC5.DOC")
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub ReadyHtmAndPdfSkipWordAndDocuShare()
        SharedStuff.UserChamber = "S"
        Write("SB12_SFA1_.HTM")
        ' An already converted HTM is filed as is to the web and to Day07 Measures.
        Assert.True((New FloorAmendmentObj With {.InternalName = "SB12_SFA1_.HTM", .CdDate = CdDate}).File())
        OnWeb("bills", "SB12_SFA1_.HTM")
        Exist(Setting("DailyCdPath") & "Day07/Measures/", "SB12_SFA1_.HTM")

        Write("MC7_.PDF")
        Assert.True((New JcMcDcObj With {.InternalName = "MC7_.PDF"}).File())
        OnWeb("bills", "MC7_.PDF")
        Exist(Setting("BillInfoPath") & "MC0007/", "MC7_.PDF")
        ' Neither ready file creates any DocuShare collection folder.
        Assert.Empty(Directory.GetDirectories(Setting("DocuShareStore")))
        TempIsEmpty()
    End Sub

    <Fact>
    Public Sub FilingRefusesWrongExtensionMissingSourceAndUnsupportedName()
        Write("SAS 5.TXT")
        ' The TXT and RTF names have extensions that are not accepted. SOD 9.DOC and HREF 9.PDF
        ' were never written, so their source is missing.
        Assert.Throws(Of InfoSystemException)(Function() (New ActionSheetObj With {.InternalName = "SAS 5.TXT"}).File())
        Assert.Throws(Of InfoSystemException)(Function() (New JcMcDcObj With {.InternalName = "DC2.RTF"}).File())
        Assert.Throws(Of InfoSystemException)(Function() (New OdObj With {.InternalName = "SOD 9.DOC"}).File())
        Assert.Throws(Of InfoSystemException)(Function() (New ReferralSheetObj With {.InternalName = "HREF 9.PDF"}).File())
        Dim draft As New ProposedDraftObj, attendance As New AttendanceObj
        ' These setters throw at once for a name their document type does not take.
        Assert.Throws(Of InfoSystemException)(Sub() draft.InternalName = "SB12.DOC")
        Assert.Throws(Of InfoSystemException)(Sub() attendance.InternalName = "SOD 5.PDF")
        Write("JC5.DOC")
        ' JC5.DOC exists in the temp area, yet the drafting vault refuses it.
        Assert.Throws(Of InfoSystemException)(Function() (New DraftingVault).AddFile("JC5.DOC"))

        ' A store that refuses the document leaves the temp copies for another try.
        Exec("DELETE FROM Table_DocushareCollection WHERE Title = 'Senate Order of the Day'")
        Write("SOD 5.DOC")
        Assert.Throws(Of InfoSystemException)(Function() (New OdObj With {.InternalName = "SOD 5.DOC"}).File())
        ' The htm and pdf copies are present, so conversion has already run before the DocuShare
        ' step fails.
        Exist(SharedStuff.TempCopyArea, "SOD 5.DOC", "SOD_5_.htm", "SOD_5_.pdf")
    End Sub

    <Fact>
    Public Sub DocuShareKeepsOneCopyOfATitle()
        For Each text As String In {"First ", "Second "}
            Write("SOD 5.DOC", text)
            ' Call discards the Boolean result; only the stored copy is checked.
            Call (New OdObj With {.InternalName = "SOD 5.DOC"}).File()
        Next
        Assert.Equal({"SOD 5"}, DocuShare("Senate Order of the Day"))
        ' Collection-4 is the fourth handle seeded by the constructor.
        Dim folder As String = Setting("DocuShareStore") & "Collection-4"
        ' Single fails if a second DOC remains. Refiling must therefore replace the first copy,
        ' and the text shows it came from the second write.
        Assert.Equal("Second SOD 5.DOC", File.ReadAllText(Directory.GetFiles(folder, "*.DOC").Single()))
    End Sub

    <Fact>
    Public Sub DraftingFilesOtherNoticesUnderTheUsersChamber()
        For Each chamber As String In {"H", "S"}
            ' The same notice is filed once under House and once under Senate, following
            ' UserChamber at each AddFile call.
            SharedStuff.UserChamber = chamber
            Write("SEN-HSE 5.DOC")
            Assert.True((New DraftingVault).AddFile("SEN-HSE 5.DOC"))
        Next
        Exist(Setting("DraftingPath") & ThisYear & "House/Notices/", "SEN-HSE 5.DOC")
        Exist(Setting("DraftingPath") & ThisYear & "Senate/Notices/", "SEN-HSE 5.DOC")
    End Sub

    <Fact>
    Public Sub DailyCdDigestListsAMeasureAndItsReportOnOneRow()
        AddMeasure("SB", 12, "Clean water")
        Dim cd As New DailyCdSenate(CdDate)
        ' Each file is written to the temp area and handed to the daily CD object before a single
        ' CreateDigest call.
        For Each name As String In {"SB12_.pdf", "SB12_.htm", "SB12_SSCR4_.pdf", "SB12_SSCR4_.htm"}
            Write(name)
            cd.AddFile(name)
        Next
        Assert.True(cd.CreateDigest())
        Dim day As String = Setting("DailyCdPath") & "Day07/"
        Exist(day, "DailyDigest.htm", "pdficon_sm.gif", "README.TXT", "table.css", "stylereports.css")
        ' Single demands exactly one table row line, so the measure and its report must share a
        ' row.
        Dim row As String = File.ReadAllLines(day & "DailyDigest.htm").Single(Function(line) line.StartsWith("<tr><td"))
        ' The report SSCR4 is labelled SCR4, and the measure title appears upper-cased after the
        ' underlined number.
        For Each part As String In {"href='./committeereports/SB12_SSCR4_.htm'>SCR4</a>",
                                    "href='http://www.legislature.example/session2009/lists/getstatus2.asp?billno=SB12'>View Status</a>",
                                    "href='./measures/SB12_.htm'>View Measure</a>", "SB12</u></big><br />CLEAN WATER"}
            Assert.Contains(part, row)
        Next
    End Sub

End Class
