' Files a House or Senate referral sheet from the temporary copy area into the vaults. The
' InternalName setter admits only names that GetDocType reports as ReferralSheetSenate or
' ReferralSheetHouse, and it upper-cases them for File's extension tests. File passes .HTM or .PDF
' names straight to the web vault. A .DOC is turned into HTML and PDF copies by a hidden Word
' instance. The original goes to the Eclipse and drafting vaults, and the copies go to the web
' vault. There is no chamber check and no daily CD vault step here.
Imports System.IO

Imports EclipseShared
Imports EclipseShared.SharedStuff

Imports FileVault

Public Class ReferralSheetObj
    Implements LegislativeDocument

    Dim _internalName As String

    Function File() As Boolean Implements LegislativeDocument.File

        ' If InternalName was never set, Right returns an empty string, and the .doc check below
        ' throws.
        Dim extension As String = Right(_internalName, 4)
        Dim outputFilename As String
        Dim returnVal As Boolean

        'Handle htm/pdf
        If extension = ".HTM" Or _
                extension = ".PDF" Then
            Dim myWebVault As New WebVault
            Try
                returnVal = myWebVault.AddFile(_internalName)
                My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            Catch Excep As Exception
                Throw New InfoSystemException("ReferalSheetObj.File: error filing " & _internalName & ". " & Excep.Message)
            End Try
            Return returnVal
        End If

        If extension <> ".DOC" Then _
            Throw New InfoSystemException("ReferralSheetObj.File: cannot file " & _internalName & ", needs to have .doc extension.")

        ' Example: "SB 7 REFERRAL.DOC" becomes "SB_7_REFERRAL_". The HTML and PDF copies are then
        ' expected at that base name plus .htm and .pdf.
        outputFilename = Left(_internalName, Len(_internalName) - 4)
        outputFilename = Replace(outputFilename, " ", "_") & "_"

        ' Create Word

        Dim WordApp As New Microsoft.Office.Interop.Word.Application

        Try
            WordApp.Visible = False

            ' Open document
            WordApp.Documents.Open(TempCopyArea & _internalName, False, False, False, "", "", False, "", "", _
                Microsoft.Office.Interop.Word.WdOpenFormat.wdOpenFormatAuto)

            ' Save complete document in HTML

            WordApp.ActiveDocument.SaveAs(TempCopyArea & outputFilename, Microsoft.Office.Interop.Word.WdSaveFormat.wdFormatFilteredHTML)

            ' Both exports share one base name and differ only by the extension Word appends,
            ' which is the pair of names the filing step reads.
            WordApp.ActiveDocument.ExportAsFixedFormat(TempCopyArea & outputFilename, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)


        Catch Excep As Exception
            Throw New InfoSystemException("ReferralSheetObj.File: Word error with " & _internalName & ": " & Excep.Message)

        Finally
            ' This runs on success and failure alike: the document closes without saving and the
            ' hidden Word instance quits.
            WordApp.Documents.Close(False)
            WordApp.Quit()

        End Try

        ' File in EclipseVault, WebVault etc
        Try

            Dim eclipseVault As New EclipseVault
            returnVal = eclipseVault.AddFile(_internalName)
            ' A refused .doc keeps the temp files and returns False.
            If Not returnVal Then Return False

            Dim draftingVault As New DraftingVault
            ' The drafting vault is reached only after the Eclipse vault accepted the .doc. Its
            ' result is overwritten by the web vault calls that follow.
            returnVal = draftingVault.AddFile(_internalName)

            Dim myWebVault As New WebVault
            returnVal = myWebVault.AddFile(outputFilename & ".pdf")
            ' The method's result is whichever AddFile ran last, here the .htm filing.
            returnVal = myWebVault.AddFile(outputFilename & ".htm")

            ' Deletion happens only when no vault call threw. An exception leaves all three temp
            ' files in place.
            My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".htm")
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".pdf")

        Catch Excep As Exception
            Throw New InfoSystemException("ReferralSheetObj.File: error filing " & _internalName & ". " & Excep.Message)

        End Try


        Return returnVal


    End Function


    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal Value As String)
            Dim type As String = GetDocType(Value)
            If type <> "ReferralSheetSenate" _
                And type <> "ReferralSheetHouse" _
                Then Throw New InfoSystemException("ReferralSheetObj.InternalName: this filename is not supported - " & Value)
            ' The name is upper-cased so that File's checks against ".DOC", ".HTM" and ".PDF" do
            ' not depend on input casing.
            _internalName = UCase(Value)
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        ' Always throws; referral sheets have no mail step.
        Throw New InfoSystemException("ReferralSheetObj.SendMail: this method is currently not supported.")

    End Function

End Class
