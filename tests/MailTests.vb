Imports System.Text.RegularExpressions
Imports EclipseShared
Imports LegislativeDocs
Imports Xunit

''' <summary>
''' The messages the mail server (run.sh) has kept in its maildir, read as plain text.
''' </summary>
Public Module ReceivedMail

    Public Sub Clear()
        ' Deletes every message file so that each test counts only the mail it caused.
        For Each message As String In IO.Directory.GetFiles(TestData.Setting("TestMailDir"))
            IO.File.Delete(message)
        Next
    End Sub

    Public Function Messages() As String()
        ' Each file in the maildir is one message, returned whole as text in GetFiles order.
        Return IO.Directory.GetFiles(TestData.Setting("TestMailDir")).Select(Function(f) IO.File.ReadAllText(f)).ToArray()
    End Function

    ''' <summary>The first header of that name, its folded lines joined.</summary>
    Public Function Header(ByVal message As String, ByVal name As String) As String
        ' Folded header lines, a newline followed by spaces or tabs, are first joined with one
        ' space. Multiline anchors then match the first line starting with the name. A missing
        ' header gives an empty string, which the floor action test uses to show that no Bcc
        ' header is sent.
        Return Regex.Match(Regex.Replace(message, "\r?\n[ \t]+", " "), "^" & name & ": *(.*?)\r?$", RegexOptions.Multiline).Groups(1).Value
    End Function

    ''' <summary>The envelope recipients, sorted.</summary>
    Public Function Recipients(ByVal message As String) As String()
        ' Sorting lets tests compare recipients regardless of envelope order. With no X-RcptTo
        ' header, the result is one empty string.
        Return Header(message, "X-RcptTo").Split(","c).Select(Function(a) a.Trim()).OrderBy(Function(a) a).ToArray()
    End Function

End Module

Public Class MailTests

    Public Sub New()
        TestData.Clean()
        ReceivedMail.Clear()
    End Sub

    Private Sub SendSheet(ByVal name As String, ByVal subject As String, ByVal ParamArray recipients() As String)
        IO.File.WriteAllText(SharedStuff.TempCopyArea & name, subject & " text")
        ' Clearing again here lets one test call this twice and still expect a single message each
        ' time.
        ReceivedMail.Clear()
        Assert.True(New ActionSheetObj With {.InternalName = name}.SendMail())
        Dim message As String = ReceivedMail.Messages().Single()
        Assert.Equal(recipients, ReceivedMail.Recipients(message))
        Assert.Equal(subject, ReceivedMail.Header(message, "Subject"))
        Assert.Contains(subject & " attached.", message)
        ' The attachment's filename may or may not be quoted in the MIME header.
        Assert.Matches("filename=""?" & name, message)
        ' The file text is ASCII, so its Base64 form must appear in the encoded attachment.
        Assert.Contains(Convert.ToBase64String(Text.Encoding.ASCII.GetBytes(subject & " text")), message)
    End Sub

    <Fact>
    Public Sub ActionSheetsReachTheirChambersRecipientsWithTheSheetAttached()
        ' The Senate sheet goes to three recipients, and the House sheet goes to two of the same
        ' addresses.
        SendSheet("SAS 1.PDF", "Senate Action Sheet",
                  "recipient1@legislature.example", "recipient2@legislature.example", "recipient3@legislature.example")
        SendSheet("HAS 2.PDF", "House Action Sheet", "recipient2@legislature.example", "recipient3@legislature.example")
    End Sub

    <Fact>
    Public Sub FloorActionGoesToTheWebmasterAndBccsEveryAddressInItsXmlFile()
        IO.File.WriteAllText(SharedStuff.TempCopyArea & "FLOORACTION 3.PDF", "floor action text")
        IO.File.WriteAllText(SharedStuff.TempCopyArea & "list.xml",
                             "<list><to>b@example.org</to><group><member>a@example.org</member></group></list>")
        ' The mixed-case name is expected to find the upper-case file written above.
        Dim action As New FloorActionObj With {.InternalName = "FloorAction 3.pdf", .Title = "Floor action 3",
            .Description = "Today's floor action", .EmailXmlFilename = "list.xml"}
        Assert.True(action.SendMail())
        Dim message As String = ReceivedMail.Messages().Single()
        ' Addresses from a to element and from a nested group member both join the envelope, but
        ' only the webmaster shows in the To header.
        Assert.Equal({"a@example.org", "b@example.org", "webmaster@legislature.example"}, ReceivedMail.Recipients(message))
        Assert.Equal("webmaster@legislature.example", ReceivedMail.Header(message, "To"))
        Assert.Equal("", ReceivedMail.Header(message, "Bcc"))
        Assert.Equal("Floor action 3", ReceivedMail.Header(message, "Subject"))
        Assert.Matches("filename=""?FLOORACTION 3.PDF", message)
    End Sub

    <Fact>
    Public Sub AnUnsetNameOrABadAddressThrowsAndSendsNothing()
        Assert.Throws(Of InfoSystemException)(Function() New ActionSheetObj().SendMail())
        IO.File.WriteAllText(SharedStuff.TempCopyArea & "FLOORACTION 3.PDF", "floor action text")
        ' One invalid address among valid ones must stop the whole send.
        IO.File.WriteAllText(SharedStuff.TempCopyArea & "list.xml", "<list><to>a@example.org</to><to>not an address</to></list>")
        Dim action As New FloorActionObj With {.InternalName = "FLOORACTION 3.PDF", .Title = "Floor action 3",
            .Description = "", .EmailXmlFilename = "list.xml"}
        Assert.Throws(Of InfoSystemException)(Function() action.SendMail())
        Assert.Empty(ReceivedMail.Messages())
    End Sub

End Class
