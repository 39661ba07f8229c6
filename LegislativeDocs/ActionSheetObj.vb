' Files and emails Senate and House action sheets that sit in the shared temp copy area. Both File
' and SendMail build their paths from the upper-cased name that the InternalName setter stores, so
' that name has to be set first. File sends .HTM and .PDF copies straight to the web store. For a
' .DOC it has Word write HTML and PDF versions next to it, then files all three and deletes the
' temp copies. SendMail attaches the temp copy and mails it, and the recipients depend on the
' chamber.
Imports System.IO
Imports EclipseShared.SharedStuff
Imports Microsoft.Office.Interop

Public Class ActionSheetObj
    Implements LegislativeDocument
    Private _internalName As String

    Function File() As Boolean Implements LegislativeDocument.File
        Dim extension As String
        ' The setter upper-cases the name, so upper-case literals are enough here; for example,
        ' "Senate.doc" is stored as "SENATE.DOC" and gives ".DOC".
        extension = Right(_internalName, 4)
        If extension = ".HTM" Or extension = ".PDF" Then
            Dim myWebVault As New FileVault.WebVault
            Try
                ' The delete below runs whatever AddFile returns; only an exception keeps the temp
                ' copy.
                File = myWebVault.AddFile(_internalName)
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & _internalName)
            Catch ex As Exception
                ' Any failure here, including the delete, is re-thrown with the filename and the
                ' original message.
                Throw New EclipseShared.InfoSystemException("ActionSheetObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
        ElseIf extension = ".DOC" Then
            Dim outputFilename As String
            ' For example, "SENATE ACT.DOC" becomes "SENATE ACT" and then "SENATE_ACT_". Step 5
            ' adds ".htm" and ".pdf" to this base name.
            outputFilename = Left(_internalName, Len(_internalName) - 4)
            outputFilename = Replace(outputFilename, " ", "_") & "_"
            'Step 1 - open the file to be converted in Word
            'Step 3 - save it as filtered html
            'Step 4 - save it as pdf
            'Step 5 - file both pdf and html and doc
            Dim wordApp As Word.Application
            ' Each call starts its own hidden Word instance; the Finally block below closes the
            ' document without saving and quits Word even when the conversion throws.
            wordApp = New Microsoft.Office.Interop.Word.Application

            Try
                wordApp.Visible = False
                wordApp.Documents.Open(EclipseShared.SharedStuff.TempCopyArea & _internalName) 'step 1
                ' The PDF is exported from the document that is still open, so SaveAs has to run
                ' first and must not close it.
                wordApp.ActiveDocument.SaveAs(EclipseShared.SharedStuff.TempCopyArea & outputFilename, EclipseShared.SharedStuff._wdFormatFilteredHTML) 'step 3
                wordApp.ActiveDocument.ExportAsFixedFormat(EclipseShared.SharedStuff.TempCopyArea & outputFilename, Word.WdExportFormat.wdExportFormatPDF) 'step 4
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("ActionSheetObj.File: Word error with " & _internalName & ": " & ex.Message)
            Finally
                wordApp.Documents.Close(False)
                wordApp.Quit()
            End Try

            'Step 5 - file the doc, the html, and the pdf file
            Try
                Dim eclipseVault As New FileVault.EclipseVault
                ' A refused .doc keeps the temp copies and returns False; after that each AddFile
                ' overwrites File, so the last store's result is returned.
                File = eclipseVault.AddFile(_internalName)
                If Not File Then Return False
                Dim myWebVault As New FileVault.WebVault
                File = myWebVault.AddFile(outputFilename & ".pdf")
                File = myWebVault.AddFile(outputFilename & ".htm")
                ' The temp files are deleted only after all three stores have succeeded; an
                ' exception in any store leaves them all in place.
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & _internalName)
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & outputFilename & ".htm")
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & outputFilename & ".pdf")
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("ActionSheetObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
        Else
            ' Any extension other than .HTM, .PDF or .DOC is rejected.
            Throw New EclipseShared.InfoSystemException("ActionSheetObj.File: cannot file " & _internalName & ", needs to have .doc extension.")
        End If

    End Function

    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal IN_InternalName As String)
            ' Only the two action-sheet kinds are accepted. Any other name throws and leaves the
            ' previous value unchanged.
            Select Case GetDocType(IN_InternalName)
                Case "ActionSheetSenate", "ActionSheetHouse"
                    _internalName = UCase(IN_InternalName)
                Case Else
                    Throw New EclipseShared.InfoSystemException("ActionSheetObj.InternalName: this filename is not supported - " & IN_InternalName)
            End Select
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        ' In VB a Nothing string compares equal to "", so this check also catches a name that was
        ' never set.
        If _internalName = "" Then
            Throw New EclipseShared.InfoSystemException("ActionSheetObj.SendMail: InternalName not set.")
        End If

        Dim sourceFileTotal As String = EclipseShared.SharedStuff.TempCopyArea & _internalName
        Dim message As New System.Net.Mail.MailMessage
        Dim subj As String = Nothing
        Dim body As String = Nothing
        Try
            Dim smtp As New System.Net.Mail.SmtpClient()
            ' The host and the mail account come from the config file's <system.net><mailSettings>.
            Select Case GetDocType(_internalName)
                Case "ActionSheetSenate"
                    message.To.Add("recipient1@legislature.example")
                    subj = "Senate Action Sheet"
                    body = "Senate Action Sheet attached."
                ' The setter allows only the two action-sheet kinds, so this branch handles House
                ' sheets. Only the Senate case adds an extra recipient; both cases get the two
                ' recipients added below.
                Case Else 'ActionSheetHouse
                    subj = "House Action Sheet"
                    body = "House Action Sheet attached."
            End Select
            message.Subject = subj
            message.Body = body
            message.From = New System.Net.Mail.MailAddress("mailinglist@legislature.example")
            message.To.Add("recipient2@legislature.example")
            message.To.Add("recipient3@legislature.example")
            message.Attachments.Add(New System.Net.Mail.Attachment(sourceFileTotal))
            smtp.Send(message)
        Catch ex As Exception
            ' The original exception's message is not included in the message thrown here.
            Throw New EclipseShared.InfoSystemException("ActionSheetObj.SendMail: error sending " & _internalName)
        Finally
            ' Disposing the message also releases the attachment's handle on the temp file.
            message.Dispose()
        End Try
        ' True is returned only when sending succeeds; every failure throws instead.
        Return True
    End Function

End Class
