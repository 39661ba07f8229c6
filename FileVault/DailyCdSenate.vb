' Copies senate bill, measure and committee-report files (.pdf or .htm) from a temporary copy area
' into a folder tree for one legislative day, and builds an HTML digest page for that day. The
' date given to the constructor is the only state. GetCdPath turns that date into a legislative
' day number with a database lookup, then picks the Measures or CommitteeReports subfolder from
' the document type of the file name. AddFile, DeleteFile and CreateDigest all go through
' GetCdPath, so each fails when the date has no legislative day. CreateDigest reads back the PDFs
' already in the day's two subfolders, so files must be added before it runs, and each run
' rewrites DailyDigest.htm.
Imports EclipseShared
Imports System.Data.SqlClient

Public Class DailyCdSenate : Inherits FileVault
    ' Attributes common to house and senate should have been declared in FileVault.
    ' This class declares attributes unique to senate CD and specifies senate CD specific methods.

    Private _theDate As Date    ' date measures/committeereports are docketed with senate.
    ' for house, it's hearing date.

    Public Property CdDate() As Date
        Get
            Return _theDate
        End Get
        Set(ByVal Value As Date)
            ' Changing the date after construction sends every later AddFile, DeleteFile and
            ' CreateDigest call to the folder of the new date's legislative day.
            _theDate = Value
        End Set
    End Property

    ''' <summary>
    ''' The date is stored as given; whether it maps to a legislative day is only checked when
    ''' GetCdPath queries the database.
    ''' </summary>
    Public Sub New(ByRef dateFiled As Date)
        ' _theDate is a IntelliPad date
        _theDate = dateFiled
    End Sub

    ' get a measure or committee report file path from IntelliPad server
    Public Overrides Function AddFile(ByRef FileName As String) As Boolean

        Dim file_ext As String
        ' Only the last four characters are compared, uppercased, so 'a.Pdf' passes while 'a.html'
        ' fails because its tail is 'HTML'.
        file_ext = UCase(Right(FileName, 4))
        If file_ext <> ".PDF" And file_ext <> ".HTM" Then
            Throw New InfoSystemException("DailyCdSenate.AddFile: " & FileName & " needs .pdf or .htm extension.")
        End If

        ' file path on intellipad server
        Dim ipad_filepath As String
        ' The setting is joined to the file name with no separator added, so it must end with a
        ' path separator for the path to fall inside the copy area.
        ipad_filepath = Configuration.ConfigurationManager.AppSettings("TempCopyArea") & FileName
        If Not My.Computer.FileSystem.FileExists(ipad_filepath) Then
            Throw New InfoSystemException("DailyCdSenate.AddFile: " & ipad_filepath & " not found.")
        End If

        ' file path on cd
        Dim cd_filepath As String
        ' Resolves the legislative day and the target subfolder, throwing for an unknown date or
        ' document type before any copy is tried.
        cd_filepath = GetCdPath(FileName)


        ' copy file (from intellipad server tempfiles path to senate cd file path)
        Dim bOverwrite As Boolean = True
        Try
            ' Overwrite is on, so adding a file again replaces the copy already in that day's
            ' folder; any IO failure is rewrapped with the original exception kept as the inner
            ' one.
            My.Computer.FileSystem.CopyFile(ipad_filepath, cd_filepath, bOverwrite)

        Catch ex As Exception
            Throw New InfoSystemException("DailyCdSenate.AddFile: " & ipad_filepath & " copying error." & ex.Message, ex)
        End Try

        Return True
    End Function

    Public Overrides Function DeleteFile(ByRef FileName As String) As Boolean

        Dim file_ext As String
        ' Same extension rule as AddFile, so a name that could not have been added is refused
        ' before any database lookup.
        file_ext = UCase(Right(FileName, 4))
        If file_ext <> ".PDF" And file_ext <> ".HTM" Then
            Throw New InfoSystemException("DailyCdSenate.DeleteFile: " & FileName & " needs .pdf or .htm extension.")
        End If

        ' file path on cd
        Dim cd_filepath As String
        ' The day folder comes from the current date, so a delete must use the date the file was
        ' added under, or it targets another day's folder.
        cd_filepath = GetCdPath(FileName)

        Try
            ' A missing file raises here and surfaces as an InfoSystemException rather than a
            ' False result; every path through this method either throws or returns True.
            My.Computer.FileSystem.DeleteFile(cd_filepath)
        Catch ex As Exception
            Throw New InfoSystemException("DailyCdSenate.DeleteFile: " & FileName & "deleting error." & ex.Message, ex)
        End Try

        Return True
    End Function

    ' Gets CD path for file of _theDate
    Private Function GetCdPath(ByRef FileName As String) As String
        Dim doc_type As String
        Dim legdayString As String

        ' find the legislative day of _theDate
        Dim SQL As String = "SELECT legislative_day from Table_LegislativeDay WHERE datepart(dy, leg_date) = datepart(dy, @_theDate)"
        Dim sqlcnn As New SqlConnection(SharedStuff.TestReportsConnString)
        Dim sqlcmd As New SqlCommand(SQL, sqlcnn)
        ' Only the day-of-year numbers are compared, so 15 February (day 46) matches any leg_date
        ' that is also day 46 of its year.
        sqlcmd.Parameters.AddWithValue("@_theDate", _theDate)
        Try
            'Open a connection
            sqlcnn.Open()
            Dim sdr As SqlDataReader
            sdr = sqlcmd.ExecuteReader()
            ' Only the first row is used; with no row the exception passes out through the catch,
            ' and the finally still closes the connection.
            If Not sdr.Read() Then
                Throw New InfoSystemException("DailyCdSenate.GetCdPath: " & _theDate & " doesn't match a legislative day.")
            End If
            legdayString = sdr("legislative_day").ToString()
            ' Pads single-digit days for the folder name: day 7 gives 'Day07', while day 12 stays
            ' 'Day12'.
            If Len(legdayString) = 1 Then
                legdayString = "0" & legdayString
            End If
            sdr.Close()
        Catch ex As Exception
            Throw ex
        Finally
            sqlcnn.Close()
            sqlcmd.Dispose()
            sqlcnn.Dispose()
        End Try

        ' An empty name asks for the day folder itself, with a trailing backslash; CreateDigest
        ' relies on this to build its target paths.
        If FileName = "" Then
            GetCdPath = Configuration.ConfigurationManager.AppSettings("DailyCdPath") & "Day" & legdayString & "\"
            Exit Function
        End If

        ' The document type decides the subfolder; CreateDigest accepts the same type lists, and a
        ' file of any other type in these folders makes it throw.
        doc_type = SharedStuff.GetDocType(FileName)

        Select Case doc_type
            Case "StandingCommitteeReportSenate", "ConferenceCommitteeReport", "SpecialCommitteeReport"
                ' Example: a StandingCommitteeReportSenate file on legislative day 7 goes to the
                ' DailyCdPath setting followed by Day07\CommitteeReports\ and the file name.
                GetCdPath = Configuration.ConfigurationManager.AppSettings("DailyCdPath") & "Day" & legdayString & "\CommitteeReports\" & FileName

            Case "ProposedDraft", "BillHouse", "BillSenate", "ResoSenate", "ConcResoHouse", "ConcResoSenate", "GovernorsMessage", "JudiciaryCommunication", "DepartmentalCommunication", "MiscCommunication", "SenFloorAmendment"
                GetCdPath = Configuration.ConfigurationManager.AppSettings("DailyCdPath") & "Day" & legdayString & "\Measures\" & FileName

            Case Else
                ' Any other type is rejected, so AddFile and DeleteFile only ever touch files in
                ' these two subfolders.
                Throw New InfoSystemException("DailyCdSenate.GetCdPath: " & doc_type & " is not a committee report or measure.")
        End Select

    End Function

#Region "Create Files"

    ''' <summary>
    ''' Returns True or throws; the digest lists every PDF currently in the day's Measures and
    ''' CommitteeReports folders, one table entry per bill type and number.
    ''' </summary>
    Public Function CreateDigest() As Boolean
        ' copy search and help features to CD
        Dim ssource As String = Configuration.ConfigurationManager.AppSettings("DailyCdPath") & "CommonDigestFiles\"
        ' Built with GetCdPath(""), so the date still needs a legislative day, and the method
        ' throws before anything is copied if there is none.
        Dim target As String

        ' initially to the entire day
        target = GetCdPath("")

        ' copy search and help features to CD
        Dim bOverwrite As Boolean = True

        Try
            ' The assets are copied beside DailyDigest.htm so the page's relative links to the
            ' stylesheets and the PDF icon resolve.
            My.Computer.FileSystem.CopyFile(ssource & "pdficon_sm.gif", target & "pdficon_sm.gif", bOverwrite)
            My.Computer.FileSystem.CopyFile(ssource & "README.TXT", target & "README.TXT", bOverwrite)
            My.Computer.FileSystem.CopyFile(ssource & "table.css", target & "table.css", bOverwrite)
            My.Computer.FileSystem.CopyFile(ssource & "stylereports.css", target & "stylereports.css", bOverwrite)
        Catch ex As Exception
            Throw New InfoSystemException("DailyCdSenate.CreateDigest: common file copying error. " & ex.Message)
        End Try

        Dim w, s As String
        Dim arCommitteeReports As ArrayList
        Dim bExists As Boolean
        Dim HTMLFileDigest As System.IO.StreamWriter

        Try
            'digest file
            Dim FileDigest As String


            FileDigest = target & "DailyDigest.htm"
            ' Append is False, so each run replaces the previous digest instead of adding to it.
            HTMLFileDigest = My.Computer.FileSystem.OpenTextFileWriter(FileDigest, False)
            HTMLFileDigest.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"" ""http://www.w3.org/TR/html4/loose.dtd"">")
            HTMLFileDigest.WriteLine("<html>")
            HTMLFileDigest.WriteLine("<head>")
            HTMLFileDigest.WriteLine("<title>Northwind Assembly</title>")
            HTMLFileDigest.WriteLine("<LINK REL=stylesheet HREF=""stylereports.css"" TYPE=""text/css"">")
            HTMLFileDigest.WriteLine("<LINK REL=stylesheet HREF=""table.css"" TYPE=""text/css"">")
            HTMLFileDigest.WriteLine("</head>")
            HTMLFileDigest.WriteLine("<body>")
            HTMLFileDigest.WriteLine("<div id=""reportwrapper"">")
            HTMLFileDigest.WriteLine("<div id=""reportheader""><h2>Northwind Assembly</h2></div>")
            HTMLFileDigest.WriteLine("<div class=""toptitle"">" & Configuration.ConfigurationManager.AppSettings("ReportTopTitle") & "</div>")
            HTMLFileDigest.WriteLine("<div class=""center"">Digest for " & _theDate.ToShortDateString() & "</div>")
            HTMLFileDigest.WriteLine("<P><table>")
            HTMLFileDigest.WriteLine("<tr><th>Committee Report</th><th>View</th><th>Measure, Title, and Description</th></tr>")
            HTMLFileDigest.WriteLine()

            ' create a list of report/measure files 
            w = target & "Measures\"
            ' Creating missing folders lets GetFiles run on a day with no measures or reports yet;
            ' such a day still yields a page with one blank row.
            If Not My.Computer.FileSystem.DirectoryExists(w) Then
                My.Computer.FileSystem.CreateDirectory(w)
            End If
            arCommitteeReports = New ArrayList
            ' Only PDFs are listed; an .htm file is found later by swapping the extension of its
            ' PDF name, so an .htm with no PDF never appears.
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(w, FileIO.SearchOption.SearchTopLevelOnly, "*.pdf")
                ' get filenames from full pathnames
                arCommitteeReports.Add(UCase(My.Computer.FileSystem.GetName(foundFile)))
            Next

            s = target & "CommitteeReports\"
            If Not My.Computer.FileSystem.DirectoryExists(s) Then
                My.Computer.FileSystem.CreateDirectory(s)
            End If
            For Each foundFile As String In My.Computer.FileSystem.GetFiles(s, FileIO.SearchOption.SearchTopLevelOnly, "*.pdf")
                ' get filenames from full pathnames
                arCommitteeReports.Add(UCase(My.Computer.FileSystem.GetName(foundFile)))
            Next


            ' Names from both folders go into one uppercase list, sorted so that files for the
            ' same bill sit next to each other, which the row grouping below relies on.
            arCommitteeReports.Sort()

            ' The connection is opened and closed around each query rather than held open for the
            ' whole loop.
            Dim SQL As String = "SELECT * from vw_measure where type=@_billtype and number=@_number"

            Dim sqlcnn As New SqlConnection(SharedStuff.TestClerksConnString)
            Dim prev_bill_type As String = ""
            Dim prev_bill_number As String = ""
            Dim committee_report As String = ""
            Dim doc_type As String
            Dim res As String
            Dim res_title As String
            Dim description As String
            ' The three cell strings build up the current bill's row; their '<td></td>' defaults
            ' also serve as the 'not yet filled' markers tested below.
            Dim COMMITTEE_REPORT_LABEL As String = "<td class=""boldborder"" rowspan=""2""></td>"
            Dim VIEW_STATUS_LABEL As String = "<td></td>"
            Dim MEASURE_LABEL As String = "<td></td>"
            Dim row As String = ""
            Dim linkstring As String
            Dim pdflink As String

            ' Each file is parsed into a bill type and number. When that pair differs from the
            ' previous file's, the previous row is written first, and the final row is written
            ' after the loop.
            For Each MyFile As String In arCommitteeReports

                ' status label
                Dim status_label As String = SharedStuff.WebsiteLink & SharedStuff.SessionLink & SharedStuff.StatusLink

                Dim bill_type As String
                Dim bill_number As String    ' number
                Dim billnumber As String
                Dim i As Integer

                ' type and number
                bill_type = Left(MyFile, 3)
                ' Three-letter prefixes (SCR, HCR) are split off first, and any other name uses a
                ' two-letter prefix. The number ends at the first space, else at the first
                ' underscore, else before the four-character extension.
                Select Case bill_type
                    Case "SCR", "HCR"
                        i = InStr(1, MyFile, " ", vbTextCompare)
                        If i = 0 Then
                            i = InStr(1, MyFile, "_", vbTextCompare)
                            If i = 0 Then
                                billnumber = Left(MyFile, Len(MyFile) - 4)
                            Else
                                billnumber = Left(MyFile, i - 1)
                            End If
                        Else
                            billnumber = Trim(Left(MyFile, i))
                        End If
                        ' Example: 'HCR5 HD1.PDF' has a space at position 5, Trim(Left(MyFile, 5))
                        ' gives 'HCR5', and the number is '5'.
                        bill_number = Right(billnumber, Len(billnumber) - 3)
                    Case Else
                        bill_type = UCase(Left(MyFile, 2))
                        i = InStr(1, MyFile, " ", vbTextCompare)
                        If i = 0 Then
                            i = InStr(1, MyFile, "_", vbTextCompare)
                            If i = 0 Then
                                billnumber = Left(MyFile, Len(MyFile) - 4)
                            Else
                                billnumber = Left(MyFile, i - 1)
                            End If
                        Else
                            billnumber = Trim(Left(MyFile, i))
                        End If
                        ' Example: 'SB12_SPCR3_.PDF' has no space and its underscore is at
                        ' position 5, so billnumber is 'SB12', the type 'SB' and the number '12'.
                        bill_number = Right(billnumber, Len(billnumber) - 2)
                End Select

                ' The first file has no previous row to write, so nothing is written for it.
                If prev_bill_type = "" And prev_bill_number = "" Then
                ElseIf bill_type <> prev_bill_type Or bill_number <> prev_bill_number Then
                    ' Writes the finished row and resets the cells to their empty markers for the
                    ' next bill.
                    row = "<tr>" & COMMITTEE_REPORT_LABEL & VIEW_STATUS_LABEL & MEASURE_LABEL & "</tr>" : HTMLFileDigest.WriteLine(row)
                    COMMITTEE_REPORT_LABEL = "<td class=""boldborder"" rowspan=""2""></td>"
                    VIEW_STATUS_LABEL = "<td></td>"
                    MEASURE_LABEL = "<td></td>"
                End If

                doc_type = SharedStuff.GetDocType(MyFile)

                Select Case doc_type

                    ' committee reports
                    Case "StandingCommitteeReportSenate", "ConferenceCommitteeReport", "SpecialCommitteeReport"
                        If doc_type = "StandingCommitteeReportSenate" Then
                            ' InStr is 1-based, so keeping Len minus the match position drops the
                            ' first letter of the code: 'SB12_SSCR45_.PDF' (Len 16, SSCR at 6)
                            ' keeps the last 10 characters, 'SCR45_.PDF'.
                            committee_report = Right(MyFile, Len(MyFile) - InStr(MyFile, "SSCR"))
                        ElseIf doc_type = "SpecialCommitteeReport" Then
                            ' The whole code: "SB12_SPCR3_.PDF" gives "SPCR3".
                            committee_report = Right(MyFile, Len(MyFile) - InStr(MyFile, "SPCR") + 1)
                        Else
                            ' The same arithmetic drops the first C, so a name containing
                            ' '_CCR2_.PDF' yields 'CR2_.PDF' here.
                            committee_report = Right(MyFile, Len(MyFile) - InStr(MyFile, "CCR"))
                        End If
                        ' Cuts at the first underscore, giving e.g. 'SCR45'; with no underscore
                        ' after the code, Left receives -1, which throws and stops the whole
                        ' digest.
                        committee_report = Left(committee_report, InStr(committee_report, "_") - 1)
                        s = Left(MyFile, Len(MyFile) - 3) & "htm"
                        ' check if file with the same name but htm extension exists
                        w = target & "CommitteeReports\" & s
                        bExists = My.Computer.FileSystem.FileExists(w)
                        If bExists Then
                            ' add link to html file of committee report 
                            linkstring = "<a target='_blank' href='./committeereports/" & s & "'>" & committee_report & "</a>"
                        Else
                            linkstring = committee_report
                        End If

                        pdflink = "<a href='./committeereports/" & MyFile & "'><img src='pdficon_sm.gif' border='0'></a>"
                        ' Each committee report for the bill overwrites this cell, so when several
                        ' reports share a bill only the last one in sort order is shown.
                        COMMITTEE_REPORT_LABEL = "<td class=""boldborder"" rowspan=""2"" valign=""center"" width=""80"">" & linkstring & "<br />" & pdflink & "</td>"

                        ' fill measure column if not filled yet
                        If MEASURE_LABEL = "<td></td>" Then
                            ' get measure title and description from db
                            Dim sqlcmd As New SqlCommand(SQL, sqlcnn)
                            ' The lookup uses the bill type and number parsed from the file name;
                            ' a missing row throws and stops the digest.
                            sqlcmd.Parameters.AddWithValue("@_billtype", bill_type)
                            sqlcmd.Parameters.AddWithValue("@_number", bill_number)
                            Try
                                'Open a connection
                                sqlcnn.Open()
                                Dim sdr As SqlDataReader
                                sdr = sqlcmd.ExecuteReader()
                                If Not sdr.Read() Then
                                    Throw New InfoSystemException("DailyCdSenate.CreateDigest: database info not found for " & MyFile)
                                End If
                                res_title = UCase(sdr("measure_title").ToString())
                                description = sdr("description").ToString()
                                res = sdr("full_filename").ToString()

                            Catch ex As Exception
                                Throw ex
                            Finally
                                sqlcnn.Close()
                                sqlcmd.Dispose()
                            End Try
                            MEASURE_LABEL = "<td class=""bold""><u><big>" & res & "</u></big><br />" & res_title & "</td></tr><tr><td class=""small"">" & description & "</td>"
                        End If


                        ' fill view status column if not filled yet
                        If VIEW_STATUS_LABEL = "<td></td>" Then
                            ' Added only when no measure file for this bill has set the cell
                            ' already; the bill type and number are appended to the configured
                            ' status URL, e.g. 'SB' and '12'.
                            status_label = "<a target='_blank' href='" & status_label & bill_type & bill_number & "'>View Status</a>"
                            VIEW_STATUS_LABEL = "<td class=""boldborder"" width=""90"" rowspan=""2"">" & status_label & "</td>"
                        End If

                        ' bills, cca's, governors messages and concurrent resolutions
                    Case "SenFloorAmendment", "BillSenate", "BillHouse", "ResoSenate", "ConcResoSenate", "ConcResoHouse", "GovernorsMessage", "JudiciaryCommunication", "MiscCommunication", "DepartmentalCommunication", "ProposedDraft"
                        ' get measure title and description from db
                        Dim sqlcmd As New SqlCommand(SQL, sqlcnn)
                        sqlcmd.Parameters.AddWithValue("@_billtype", bill_type)
                        sqlcmd.Parameters.AddWithValue("@_number", bill_number)
                        Try
                            'Open a connection
                            sqlcnn.Open()
                            Dim sdr As SqlDataReader
                            sdr = sqlcmd.ExecuteReader()
                            If Not sdr.Read() Then
                                Throw New InfoSystemException("DailyCdSenate.CreateDigest: database info not found for " & MyFile)
                            End If
                            res_title = UCase(sdr("measure_title").ToString())
                            description = sdr("description").ToString()

                            status_label = "<a target='_blank' href='" & status_label & bill_type & bill_number & "'>View Status</a>"

                            pdflink = "<a href='./measures/" & MyFile & "'><img src='pdficon_sm.gif' border='0'></a>"

                            res = sdr("full_filename").ToString()

                        Catch ex As Exception
                            Throw ex
                        Finally
                            sqlcnn.Close()
                            sqlcmd.Dispose()
                        End Try

                        ' Same extension swap as for reports: the .htm link is offered only if
                        ' that file sits beside the PDF in Measures.
                        s = Left(MyFile, Len(MyFile) - 3) & "htm"

                        w = target & "Measures\" & s
                        bExists = My.Computer.FileSystem.FileExists(w)
                        If bExists Then
                            If doc_type = "ProposedDraft" Then
                                linkstring = "<a target='_blank' href='./measures/" & s & "'>View Proposed Measure</a><br />"
                            Else
                                linkstring = "<a target='_blank' href='./measures/" & s & "'>View Measure</a><br />"
                            End If

                        Else
                            linkstring = ""
                        End If

                        ' Unlike the report branch, a measure file always overwrites the status
                        ' cell, so the last measure file for a bill supplies the status, view and
                        ' PDF links.
                        VIEW_STATUS_LABEL = "<td class=""boldborder"" width=""90"" rowspan=""2"">" & status_label & "<br />" & linkstring & pdflink & "</td>"

                        ' fill measure column if not filled yet
                        If MEASURE_LABEL = "<td></td>" Then
                            ' An earlier file for the same bill that already filled the measure
                            ' cell keeps it.
                            MEASURE_LABEL = "<td class=""bold""><u><big>" & res & "</u></big><br />" & res_title & "</td></tr><tr><td class=""small"">" & description & "</td>"
                        End If

                    Case Else
                        ' A PDF whose type is neither a report nor a measure stops the digest and
                        ' leaves the page partly written.
                        Throw New InfoSystemException("DailyCdSenate.CreateDigest: unsupported file type " & MyFile)
                End Select

                prev_bill_type = bill_type
                prev_bill_number = bill_number
                committee_report = ""

            Next 'MyFile

            ' Writes the last bill's row; with no files at all this writes one row of empty cells.
            row = "<tr>" & COMMITTEE_REPORT_LABEL & VIEW_STATUS_LABEL & MEASURE_LABEL & "</tr>" : HTMLFileDigest.WriteLine(row)
            HTMLFileDigest.WriteLine("</table></P>")
            HTMLFileDigest.WriteLine("</body></html>")
            HTMLFileDigest.Close()

        Catch ex As Exception
            ' The writer is closed before rethrowing so the digest file is not left open; only the
            ' original message is carried into the new exception.
            If HTMLFileDigest IsNot Nothing Then HTMLFileDigest.Close()
            Throw New InfoSystemException("DailyCdSenate.CreateDigest: digest file creation error. " & ex.Message)
        End Try

        Return True

    End Function

#End Region

End Class
