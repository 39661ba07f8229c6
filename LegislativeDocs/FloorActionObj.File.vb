Imports System.Data.SqlClient
Imports EclipseShared.SharedStuff
Imports Microsoft.Office.Interop

Partial Public Class FloorActionObj

    ''' <summary>
    ''' Files the floor action on the web servers, records it in Table_SDailyFA and rebuilds the
    ''' floor action feed. A .DOC is converted by Word to .htm and .pdf first.
    ''' </summary>
    Function File() As Boolean Implements LegislativeDocument.File
        ' The extension comparisons below are case-sensitive against uppercase literals, so a name
        ' ending in lowercase ".htm" or ".doc" reaches the final Else and is rejected.
        Dim extension As String
        ' The links start as DBNull, so whichever format is not filed is stored as a database
        ' NULL. A ready .HTM, for example, leaves PDF_link NULL.
        Dim htmlLink As Object = DBNull.Value
        Dim pdfLink As Object = DBNull.Value
        extension = Right(_internalName, 4)
        If extension = ".HTM" Or extension = ".PDF" Then
            Dim myWebVault As New FileVault.WebVault
            Try
                ' The temp copy is deleted only after the web copy succeeds, so a failed copy
                ' leaves it in TempCopyArea for another attempt.
                File = myWebVault.AddFile(_internalName)
                My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorActionObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
            ' The "FloorActions/" prefix mirrors the FloorActions\ folder that WebVault.SetWebPath
            ' uses for the FloorActionSenate type.
            If extension = ".HTM" Then htmlLink = "FloorActions/" & _internalName Else pdfLink = "FloorActions/" & _internalName
        ElseIf extension = ".DOC" Then
            Dim outputFilename As String
            ' "SENATE FA 3.DOC" gives "SENATE_FA_3_", as for action sheets.
            outputFilename = Replace(Left(_internalName, Len(_internalName) - 4), " ", "_") & "_"
            ' Each call starts its own hidden Word instance. The Finally block closes the document
            ' without saving and quits Word, even after a conversion error.
            Dim wordApp As New Word.Application
            Try
                wordApp.Visible = False
                wordApp.Documents.Open(TempCopyArea & _internalName)
                ' Both outputs come from the same base name, and the filing step below expects
                ' them there as outputFilename plus ".htm" and ".pdf".
                wordApp.ActiveDocument.SaveAs(TempCopyArea & outputFilename, _wdFormatFilteredHTML)
                wordApp.ActiveDocument.ExportAsFixedFormat(TempCopyArea & outputFilename, Word.WdExportFormat.wdExportFormatPDF)
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorActionObj.File: Word error with " & _internalName & ": " & ex.Message)
            Finally
                wordApp.Documents.Close(False)
                wordApp.Quit()
            End Try

            Try
                Dim myWebVault As New FileVault.WebVault
                ' The PDF is filed before the HTML. Temp files are deleted only after both web
                ' copies succeed, so on an error all three stay in TempCopyArea.
                File = myWebVault.AddFile(outputFilename & ".pdf")
                File = myWebVault.AddFile(outputFilename & ".htm")
                My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
                My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".htm")
                My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".pdf")
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorActionObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
            htmlLink = "FloorActions/" & outputFilename & ".htm"
            pdfLink = "FloorActions/" & outputFilename & ".pdf"
        Else
            Throw New EclipseShared.InfoSystemException("FloorActionObj.File: cannot file " & _internalName & ", needs to have .doc extension.")
        End If

        ' The links are relative to the session folder, as the feed joins them.
        Dim cn As New SqlConnection(TestClerksConnString)
        ' Title, description and date come from the object's fields through parameters. The two
        ' link parameters carry either a relative path or DBNull.
        Dim cmd As New SqlCommand("INSERT INTO Table_SDailyFA (Title, description, PubDate, HTML_link, PDF_link) VALUES (@title, @description, @pubDate, @htmlLink, @pdfLink)", cn)
        cmd.Parameters.AddWithValue("@title", _title)
        cmd.Parameters.AddWithValue("@description", _desc)
        cmd.Parameters.AddWithValue("@pubDate", _flrActionDate)
        cmd.Parameters.AddWithValue("@htmlLink", htmlLink)
        cmd.Parameters.AddWithValue("@pdfLink", pdfLink)
        ' The row is inserted only after the files are on both web servers. If the insert fails,
        ' the files stay published but have no row.
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New EclipseShared.InfoSystemException("FloorActionObj.File: error recording " & _internalName & ". " & ex.Message)
        Finally
            cn.Close()
        End Try

        ' The value returned is the feed generator's result, which replaces the True from AddFile.
        ' The feed is rebuilt only after the insert succeeds.
        File = New RssFeedGenerator.FloorActionFeedGenerator().UpdateFeed()
    End Function

End Class
