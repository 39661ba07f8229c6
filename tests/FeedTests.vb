Imports System.IO
Imports EclipseShared
Imports RssFeedGenerator
Imports Xunit

Public Class FeedTests

    ''' <summary>
    ''' xUnit builds a new instance of the class for each fact, so TestData.Clean runs before every
    ''' test.
    ''' </summary>
    Public Sub New()
        TestData.Clean()
    End Sub

    ''' <summary>The feed's text, which both web paths must hold alike, as well-formed XML.</summary>
    Private Shared Function Feed(ByVal name As String) As String
        ' Reads the feed from the first web path and fails unless the second web path holds the
        ' same text. XDocument.Parse throws on malformed XML, and the parsed document is then
        ' discarded.
        Dim text As String = File.ReadAllText(SharedStuff.Web1Path & "session2009/rss/" & name)
        Assert.Equal(text, File.ReadAllText(SharedStuff.Web2Path & "session2009/rss/" & name))
        XDocument.Parse(text)
        Return text
    End Function

    ''' <summary>Asserts that the text holds the parts in this order.</summary>
    Private Shared Sub InOrder(ByVal text As String, ByVal ParamArray parts() As String)
        ' Each search starts at the previous match's index, not past it, so the parts must appear
        ' in the given order. A part equal to the one before it would match the same spot. If a
        ' part is missing, IndexOf gives -1 and the assert stops the loop before that -1 is used
        ' as a start index.
        Dim at As Integer = 0
        For Each part As String In parts
            at = text.IndexOf(part, at, StringComparison.Ordinal)
            Assert.True(at >= 0, "missing in order: " & part & vbLf & text)
        Next
    End Sub

    <Fact>
    Public Sub FloorActionFeedListsNewestFirstWithLinks()
        Dim sql As String = "INSERT INTO Table_SDailyFA (Title, description, PubDate, HTML_link, PDF_link) VALUES (@p0, @p1, @p2, @p3, @p4) RETURNING sdailyfa_key"
        ' The two rows are a day apart. The expected output lists the 1/6 item before the 1/5 one,
        ' and each guid ends with the key that RETURNING gave.
        Dim older As Object = Exec(sql, "FA 1", "Day 1", New Date(2026, 1, 5, 9, 0, 0), "FloorActions/SFA1.htm", "FloorActions/SFA1.pdf")
        Dim newer As Object = Exec(sql, "FA 2", "Day 2", New Date(2026, 1, 6, 9, 0, 0), "FloorActions/SFA2.htm", "FloorActions/SFA2.pdf")
        Assert.True(New FloorActionFeedGenerator().UpdateFeed())
        ' The expected title shows PubDate as M/d/yy. The description joins the description text
        ' with absolute links built from the stored relative HTML_link and PDF_link.
        InOrder(Feed("SDailyFA.xml"), "<title>1/6/26: Senate Floor Action</title>",
                "Day 2:<BR /><a href='http://www.legislature.example/session2009/FloorActions/SFA2.htm'>HTML Document</a><br />" &
                "<a href='http://www.legislature.example/session2009/FloorActions/SFA2.pdf'>PDF Document</a>",
                "<guid isPermaLink='false'>www.capitol.example_SflrAction" & newer.ToString & "</guid>",
                "<title>1/5/26: Senate Floor Action</title>", "SFA1.pdf", "_SflrAction" & older.ToString & "</guid>")
    End Sub

    <Fact>
    Public Sub BroadcastFeedListsNewestFirst()
        Dim sql As String = "INSERT INTO Table_Broadcast (title, description, pubdate) VALUES (@p0, @p1, @p2) RETURNING broadcast_key"
        Dim older As Object = Exec(sql, "Floor session", "Day 1 on the floor", New Date(2026, 1, 5, 9, 0, 0))
        ' The ampersand in this title must come out as &amp; in the title element, while the
        ' description sits unescaped inside CDATA.
        Dim newer As Object = Exec(sql, "WAM & FIN hearing", "Budget hearing", New Date(2026, 1, 6, 9, 0, 0))
        Assert.True(New BroadcastFeedGenerator().UpdateFeed())
        InOrder(Feed("Broadcast.xml"), "<title>WAM &amp; FIN hearing</title>", "<description><![CDATA[Budget hearing]]></description>",
                "<link>http://www.legislature.example/site1/info/bcast/bcast.asp</link>",
                "<guid isPermaLink='false'>www.capitol.example_Bcast" & newer.ToString & "</guid>",
                "<title>Floor session</title>", "_Bcast" & older.ToString & "</guid>")
    End Sub

    <Fact>
    Public Sub StatusFeedListsOneMeasuresLinesLatestFirst()
        ' SB12 gets three status lines, dated 1/20, 1/21 and 1/22/26 in the expected output. HB12
        ' shares the number but is another type, so its line must not appear.
        Dim key As Integer = AddMeasure("SB", 12, "Taxes", "Introduced", "Passed First Reading", "Referred to JUD & WAM")
        AddMeasure("HB", 12, "Roads", "Introduced in House")
        ' Sets entered_by to 'C' on the first line. The expected output gives that line a plain
        ' Status Update description, while the other two lines carry Senate and House.
        Exec("UPDATE table_Status SET entered_by = 'C' WHERE p_key = @p0 AND sortorder = 1", key)
        ' The lower-case type passed here is expected to yield the upper-case file SB12.xml.
        Assert.True(New StatusFeedGenerator("sb", 12).UpdateFeed())
        Dim text As String = Feed("SB12.xml")
        InOrder(text, "<title>SB12 Status Feed</title>",
                "<link>http://www.legislature.example/session2009/lists/getstatus2.asp?billno=SB12</link>",
                "<title>1/22/26 SB12: Referred to JUD &amp; WAM</title>", "<description>1/22/26 SB12: Senate Status Update</description>",
                "<title>1/21/26 SB12: Passed First Reading</title>", "<description>1/21/26 SB12: House Status Update</description>",
                "<description>1/20/26 SB12: Status Update</description>")
        Assert.DoesNotContain("Introduced in House", text)
    End Sub

    <Fact>
    Public Sub RssDateShiftsTenHoursAndSaysGmt()
        ' 19:50:11 on Mon 31 Oct plus ten hours is 05:50:11 on Tue 1 Nov, written in RFC 822 style
        ' with GMT.
        Assert.Equal("Tue, 01 Nov 2005 05:50:11 GMT", RssShared.RssDateFormat(New Date(2005, 10, 31, 19, 50, 11)))
    End Sub

    <Fact>
    Public Sub MissingFolderFailsEachFeed()
        ' A non-recursive Directory.Delete throws if the folder holds anything, so Web2's rss
        ' folder must be empty at this point.
        Directory.Delete(SharedStuff.Web2Path & "session2009/rss")
        Dim old As String = SharedStuff.Web1Path & "session2009/rss/SDailyFA.xml"
        File.WriteAllText(old, "old")
        ' With one target folder gone, the floor action feed returns False and leaves Web1's
        ' existing file untouched. The broadcast and status generators are expected to throw an
        ' IOException instead.
        Assert.False(New FloorActionFeedGenerator().UpdateFeed())
        Assert.Equal("old", File.ReadAllText(old))
        Assert.ThrowsAny(Of IOException)(Function() New BroadcastFeedGenerator().UpdateFeed())
        ' Web1's folder is removed too, recursively, so the status feed is checked with neither
        ' target folder present.
        Directory.Delete(SharedStuff.Web1Path & "session2009/rss", True)
        Assert.ThrowsAny(Of IOException)(Function() New StatusFeedGenerator("sb", 12).UpdateFeed())
    End Sub

End Class
