' Files an Order of the Day document, House or Senate, from the temp copy area. A ready .HTM or
' .PDF goes to WebVault alone, while a .DOC is converted by Word into .htm and .pdf, with the .doc
' stored in EclipseVault and both outputs stored in WebVault. InternalName must be set before
' File, since its setter accepts only names that SharedStuff.GetDocType classifies as Order of the
' Day, upper-cases them, and File reads the extension from the stored name. SendMail always
' throws.
Imports System.Configuration
Imports EclipseShared.SharedStuff


Public Class OdObj
    Implements LegislativeDocument


    Private _internalName As String


    Public Function File() As Boolean Implements LegislativeDocument.File
        ' No case conversion happens here, because the InternalName setter has already upper-cased
        ' the name.
        Dim extension As String = Right(_internalName, 4)
        Dim outputFilename As String
        If extension = ".HTM" Or extension = ".PDF" Then
            Dim myWebVault As New FileVault.WebVault
            Try
                File = myWebVault.AddFile(_internalName)
                ' The temp copy is deleted only when WebVault accepts the file, and this path
                ' comes from the TempCopyArea app setting rather than from SharedStuff.
                If File Then
                    My.Computer.FileSystem.DeleteFile(ConfigurationManager.AppSettings.Item("TempCopyArea") & _internalName)

                End If
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("OdObj.File: Error filing " & _internalName & ". " & ex.Message)

            End Try
        ElseIf extension = ".DOC" Then
            ' Example: "OD 12.DOC" becomes the base "OD_12_", which the vault and delete calls
            ' below extend with ".htm" and ".pdf".
            outputFilename = Left(_internalName, Len(_internalName) - 4)
            outputFilename = Replace(outputFilename, " ", "_") & "_"
            Dim WordApp As New Microsoft.Office.Interop.Word.Application
            Try

                WordApp.Visible = False
                WordApp.Documents.Open(EclipseShared.SharedStuff.TempCopyArea & _internalName)
                WordApp.ActiveDocument.SaveAs(EclipseShared.SharedStuff.TempCopyArea & outputFilename, EclipseShared.SharedStuff._wdFormatFilteredHTML)
                WordApp.ActiveDocument.ExportAsFixedFormat(EclipseShared.SharedStuff.TempCopyArea & outputFilename, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("OdObj.File: Word error with " & _internalName & ": " & ex.Message)
            Finally
                ' Runs after success or failure, so the hidden Word instance is quit either way.
                WordApp.Documents.Close(False)
                WordApp.Quit()
            End Try
            Try
                Dim eclipseVault As New FileVault.EclipseVault
                ' The .doc goes to EclipseVault and the .pdf and .htm go to WebVault. If
                ' EclipseVault refuses the .doc, the three temp copies stay and File returns False.
                File = eclipseVault.AddFile(_internalName)
                If Not File Then Return False
                Dim myWebVault As New FileVault.WebVault
                File = myWebVault.AddFile(outputFilename & ".pdf")
                ' File ends up as the .htm result alone, and the three temp copies are deleted
                ' only after EclipseVault has accepted the .doc.
                File = myWebVault.AddFile(outputFilename & ".htm")
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & _internalName)
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & outputFilename & ".htm")
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & outputFilename & ".pdf")
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("OdObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try


        Else
            Throw New EclipseShared.InfoSystemException("OdObj.File: cannot file " & _internalName & ", needs to have .doc extension.")

        End If

    End Function

    Public Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal Value As String)
            ' Any other document type throws and leaves the previous name in place.
            Select Case EclipseShared.SharedStuff.GetDocType(Value)
                Case "OrderOfTheDayHouse", "OrderOfTheDaySenate"
                    _internalName = UCase(Value)
                Case Else
                    Throw New EclipseShared.InfoSystemException("OdObj.InternalName: this filename is not supported - " & Value)

            End Select

        End Set
    End Property

    Public Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        Throw New EclipseShared.InfoSystemException("OdObj.SendMail: This method is currently not supported.")

    End Function
End Class
