' Builds RSS 2.0 XML files from SQL Server tables: daily floor actions, broadcasts and the status
' history of one measure. Each generator implements the single UpdateFeed contract. It opens a
' connection, reads rows in descending order, writes the channel header and then one item per row,
' and closes the writer before copying the finished file to the other web path. RssShared supplies
' the date string used for every pubDate and lastBuildDate, while paths, links and connection
' strings come from SharedStuff.
Imports EclipseShared
Imports System.Data.SqlClient
Imports System.IO
''' <summary>
''' Common contract, so a caller can hold any of the three generators and rebuild its feed without
''' knowing which table it reads.
''' </summary>
Public Interface RssFeedGenerator

    ''' <summary>
    ''' Returns True once the XML file has been written and copied to both web paths.
    ''' </summary>
    Function UpdateFeed() As Boolean
End Interface

#Region "FloorActionFeedGenerator"

Public Class FloorActionFeedGenerator
    Implements RssFeedGenerator

    ''' <summary>
    ''' Set once in the constructor. The floor action and broadcast generators read the clerks
    ''' connection, while the status generator reads the reports connection.
    ''' </summary>
    Private _sqlConnString As String

    Sub New()
        _sqlConnString = SharedStuff.TestClerksConnString
    End Sub

    ''' <summary>
    ''' Streams every row of Table_SDailyFA into one item of a complete feed, so the file is rebuilt
    ''' from scratch on each call rather than appended to.
    ''' </summary>
    Public Function UpdateFeed() As Boolean Implements RssFeedGenerator.UpdateFeed
        Dim html, pdf, sdate, desc, pubDate As String

        Dim rssFile As StreamWriter
        Dim rssFilePath, rssFilePath2 As String

        Dim sqlString As String
        ' get the latest Floor Actions
        sqlString = "SELECT * from Table_SDailyFA order by pubdate desc"

        ' Create & open a SqlConnection
        Dim cn As New SqlConnection(_sqlConnString)
        ' Create command from string
        Dim cmd As New SqlCommand(sqlString, cn)
        Dim rdr As SqlDataReader

        Try
            cn.Open()
            ' get the data 
            rdr = cmd.ExecuteReader()

            rssFilePath = SharedStuff.Web1Path & SharedStuff.SessionPath & SharedStuff.RssPath & "SDailyFA.xml"
            rssFilePath2 = SharedStuff.Web2Path & SharedStuff.SessionPath & SharedStuff.RssPath & "SDailyFA.xml"
            ' The file is written at the Web2 location first and copied to Web1 afterwards. The
            ' False argument truncates any earlier file instead of appending to it.
            rssFile = My.Computer.FileSystem.OpenTextFileWriter(rssFilePath2, False)

            rssFile.WriteLine("<rss version='2.0'>")
            rssFile.WriteLine("<channel>")
            ' The year comes from the clock at build time, not from the rows, so the channel title
            ' changes at the turn of the year even if no new rows exist.
            rssFile.WriteLine("<title>Telmerio Senate " & Year(Now()).ToString & " Daily Floor Actions Feed</title>")
            rssFile.WriteLine("<link>" & SharedStuff.WebsiteLink & SharedStuff.SenFloorActionLink & "</link>")
            rssFile.WriteLine("<description>Telmerio Senate " & Year(Now()).ToString & " Daily Floor Actions</description>")
            rssFile.WriteLine("<pubDate>" & RssShared.RssDateFormat(Now) & "</pubDate>")
            rssFile.WriteLine("<lastBuildDate>" & RssShared.RssDateFormat(Now) & "</lastBuildDate>")
            rssFile.WriteLine()

            ' With zero rows the file still ends up as a well formed channel that has no items.
            While rdr.Read()
                ' get the description value
                pubDate = RssShared.RssDateFormat(CDate(rdr("PubDate")))

                html = rdr("HTML_link").ToString
                pdf = rdr("PDF_link").ToString
                ' Gives month and day without leading zeros and a two-digit year, and this short
                ' date leads the item title.
                sdate = Format(rdr("pubdate"), "M/d/yy")
                desc = rdr("description").ToString & ":<BR />" & _
                    "<a href='" & SharedStuff.WebsiteLink & SharedStuff.SessionLink & html & "'>" & _
                "HTML Document</a><br />" & _
                "<a href='" & SharedStuff.WebsiteLink & SharedStuff.SessionLink & pdf & "'>" & _
                "PDF Document</a></P>"

                ' output it
                rssFile.WriteLine("<item>")
                rssFile.WriteLine("<title>" & sdate & ": Senate Floor Action</title>")
                rssFile.WriteLine("<description><![CDATA[" & desc & "]]></description>")
                rssFile.WriteLine("<pubDate>" & pubDate & "</pubDate>")
                rssFile.WriteLine("<link>" & SharedStuff.WebsiteLink & SharedStuff.SenFloorActionLink & "</link>")
                ' The fixed prefix plus the row key gives each item an identity that stays stable
                ' across rebuilds, so feed readers do not show the same floor action twice.
                rssFile.WriteLine("<guid isPermaLink='false'>" & _
                "www.capitol.example_SflrAction" & rdr("sdailyfa_key").ToString & "</guid>")
                rssFile.WriteLine("</item>")
                rssFile.WriteLine()
            End While

            rssFile.WriteLine("</channel>")
            rssFile.WriteLine("</rss>")
            ' Closing here flushes the text to disk before the copy reads the file.
            rssFile.Close()

            ' The True argument overwrites the previous copy at Web1.
            My.Computer.FileSystem.CopyFile(rssFilePath2, rssFilePath, True)
            Return True

        Catch ex As Exception
            ' Any failure, including connection, missing column or file access errors, is reported
            ' only as False, and the exception itself is discarded.
            Return False
        Finally
            If rssFile IsNot Nothing Then rssFile.Close()
            cn.Close()
            cmd.Dispose()
            cn.dispose()
        End Try

    End Function
End Class
#End Region

#Region "BroadcastFeedGenerator"
Public Class BroadcastFeedGenerator
    Implements RssFeedGenerator

    Private _sqlConnString As String

    Sub New()
        _sqlConnString = SharedStuff.TestClerksConnString
    End Sub

    ''' <summary>
    ''' Same shape as the floor action feed, but the item title and description come straight from
    ''' the Table_Broadcast columns instead of being composed.
    ''' </summary>
    Public Function UpdateFeed() As Boolean Implements RssFeedGenerator.UpdateFeed

        Dim desc, pubDate, title, bkey As String
        Dim rssFile As StreamWriter
        Dim rssFilePath, rssFilePath2 As String

        Dim sqlString As String
        ' get the latest Broadcasts
        sqlString = "SELECT * from Table_Broadcast order by pubdate desc"

        ' Create & open a SqlConnection
        Dim cn As New SqlConnection(_sqlConnString)

        ' Create command from string
        Dim cmd As New SqlCommand(sqlString, cn)
        Dim rdr As SqlDataReader
        Try
            cn.Open()
            ' get the data 
            rdr = cmd.ExecuteReader()
            Dim link As String
            ' One link is shared by the channel and every item, so every broadcast points to the
            ' same page.
            link = SharedStuff.WebsiteLink & SharedStuff.BroadcastLink

            rssFilePath = SharedStuff.Web1Path & SharedStuff.SessionPath & SharedStuff.RssPath & "Broadcast.xml"
            rssFilePath2 = SharedStuff.Web2Path & SharedStuff.SessionPath & SharedStuff.RssPath & "Broadcast.xml"
            rssFile = My.Computer.FileSystem.OpenTextFileWriter(rssFilePath2, False)

            rssFile.WriteLine("<rss version='2.0'>")
            rssFile.WriteLine("<channel>")
            rssFile.WriteLine("<title>Telmerio Legislature Broadcast Feed</title>")
            rssFile.WriteLine("<link>" & link & "</link>")
            rssFile.WriteLine("<description>Telmerio Legislature Boradcasts</description>")
            rssFile.WriteLine("<pubDate>" & RssShared.RssDateFormat(Now) & "</pubDate>")
            rssFile.WriteLine("<lastBuildDate>" & RssShared.RssDateFormat(Now) & "</lastBuildDate>")
            rssFile.WriteLine()

            While rdr.Read()
                ' get the description value
                desc = rdr("Description").ToString
                ' A null pubdate makes CDate throw, and here the exception reaches the caller.
                pubDate = RssShared.RssDateFormat(CDate(rdr("pubdate")))
                title = rdr("title").ToString
                bkey = rdr("broadcast_key").ToString

                ' output it
                rssFile.WriteLine("<item>")
                ' The title is escaped, so an ampersand or angle bracket keeps the feed well formed.
                rssFile.WriteLine("<title>" & System.Security.SecurityElement.Escape(title) & "</title>")
                ' Unlike the title, the description goes inside CDATA unescaped, so any markup
                ' stored in the column reaches the reader as HTML.
                rssFile.WriteLine("<description><![CDATA[" & desc & "]]></description>")
                rssFile.WriteLine("<pubDate>" & pubDate & "</pubDate>")

                rssFile.WriteLine("<link>" & link & "</link>")
                ' The Bcast prefix keeps these identifiers separate from the floor action ones
                ' built from their own keys.
                rssFile.WriteLine("<guid isPermaLink='false'>" & _
                "www.capitol.example_Bcast" & bkey & "</guid>")
                rssFile.WriteLine("</item>")
                rssFile.WriteLine()
            End While

            rssFile.WriteLine("</channel>")
            rssFile.WriteLine("</rss>")
            rssFile.Close()

            My.Computer.FileSystem.CopyFile(rssFilePath2, rssFilePath, True)
            Return True

        Catch ex As Exception
            ' Failures propagate instead of returning False, so True is the only value this method
            ' ever returns.
            Throw ex
        Finally
            If rssFile IsNot Nothing Then rssFile.Close()
            cn.Close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
End Class
#End Region

Public Class StatusFeedGenerator
    Implements RssFeedGenerator

    Private _measureType As String
    Private _measureNumber As Integer
    Private _sqlConnString As String


    ''' <summary>
    ''' The type is uppercased so the query value and the file name agree. For example, ("hb", 12)
    ''' gives measure "HB12" and the file HB12.xml.
    ''' </summary>
    Sub New(ByVal MeasureType As String, ByVal MeasureNumber As Integer)
        _sqlConnString = SharedStuff.TestReportsConnString
        _measureType = UCase(MeasureType)
        _measureNumber = MeasureNumber
    End Sub

    Public Function UpdateFeed() As Boolean Implements RssFeedGenerator.UpdateFeed

        ' retrieve the bill's status information from status table

        Dim sqlString As String
        ' Values go in through parameters rather than string concatenation, and sortorder, not the
        ' date, decides the item order.
        sqlString = "SELECT * from table_status where type = @_measureType and number= @_measureNumber order by sortorder desc"
        Dim cn As New SqlConnection(_sqlConnString)
        Dim cmd As New SqlCommand(sqlString, cn)
        cmd.Parameters.AddWithValue("@_measureType", _measureType)
        cmd.Parameters.AddWithValue("@_measureNumber", _measureNumber.ToString)
        Dim rdr As SqlDataReader
        Dim rssFile As StreamWriter

        Try
            cn.Open()
            ' get the data 
            rdr = cmd.ExecuteReader()

            Dim status_key As Integer
            Dim pubdate, sdate, measure As String
            Dim link, filePath, filePath2 As String
            Dim chamber As String
            ' Integer-to-String concatenation, with no separator between the type and the number.
            measure = _measureType & _measureNumber
            link = SharedStuff.WebsiteLink & SharedStuff.SessionLink & SharedStuff.StatusLink & measure

            filePath2 = SharedStuff.Web2Path & SharedStuff.SessionPath & SharedStuff.RssPath & measure & ".xml"
            filePath = SharedStuff.Web1Path & SharedStuff.SessionPath & SharedStuff.RssPath & measure & ".xml"

            rssFile = My.Computer.FileSystem.OpenTextFileWriter(filePath, False)

            rssFile.WriteLine("<rss version='2.0'>")
            rssFile.WriteLine("<channel>")
            rssFile.WriteLine("<title>" & measure & " Status Feed</title>")
            rssFile.WriteLine("<link>" & link & "</link>")
            rssFile.WriteLine("<description>Telmerio State Legislature bill status information, updated frequently.</description>")
            rssFile.WriteLine("<pubDate>" & RssShared.RssDateFormat(Now) & "</pubDate>")
            rssFile.WriteLine("<lastBuildDate>" & RssShared.RssDateFormat(Now) & "</lastBuildDate>")
            rssFile.WriteLine()

            While rdr.Read()
                ' get the description value
                status_key = CInt(rdr("status_key"))
                ' status_date feeds both the RSS pubDate and the short M/d/yy prefix of the title
                ' and description.
                pubdate = RssShared.RssDateFormat(CDate(rdr("status_date")))
                sdate = Format(rdr("status_date"), "M/d/yy")
                chamber = rdr("entered_by").ToString
                ' Only the codes H and S name a chamber. Any other value, including an empty one,
                ' leaves the description as plain "Status Update".
                If chamber = "H" Then
                    chamber = "House "
                ElseIf chamber = "S" Then
                    chamber = "Senate "
                Else
                    chamber = ""
                End If
                ' output it
                rssFile.WriteLine("<item>")
                ' The status text is escaped because this title is not wrapped in CDATA.
                rssFile.WriteLine("<title>" & sdate & " " & measure & ": " & System.Security.SecurityElement.Escape(rdr("status_text").ToString) & "</title>")
                rssFile.WriteLine("<description>" & sdate & " " & measure & ": " & chamber & "Status Update</description>")
                rssFile.WriteLine("<pubDate>" & pubdate & "</pubDate>")
                rssFile.WriteLine("<link>" & link & "</link>")
                ' The guid carries only status_key with no measure in it, so it is unique across
                ' measures only if status_key is.
                rssFile.WriteLine("<guid isPermaLink='false'>" & _
                "www.capitol.example_" & status_key & "</guid>")
                rssFile.WriteLine("</item>")
                rssFile.WriteLine()
            End While

            rssFile.WriteLine("</channel>")
            rssFile.WriteLine("</rss>")
            rssFile.Close()

            My.Computer.FileSystem.CopyFile(filePath, filePath2, True)
            Return True

        Catch ex As Exception
            Throw ex

        Finally
            If rssFile IsNot Nothing Then rssFile.Close()
            cn.close()
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

End Class


Public Class RssShared

    ''' <summary>
    ''' Shifts the input forward 10 hours and then appends the GMT label. For example, an input of
    ''' 19:50:11 becomes "... 05:50:11 GMT" on the following day, and the day and month names also
    ''' move forward when the shift crosses midnight.
    ''' </summary>
    Public Shared Function RssDateFormat(ByVal aDate As Date) As String
        ' returns the given date as an string formatted for inclusion in an rss file
        ' ie. returns "Tue, 01 Nov 2005 05:50:11 GMT" 

        Dim dt As DateTime
        dt = DateAdd(DateInterval.Hour, 10, aDate)
        Return Format(dt, "ddd, dd MMM yyyy HH:mm:ss") & " GMT"
    End Function

End Class
