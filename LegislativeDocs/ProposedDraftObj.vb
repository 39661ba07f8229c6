' Files a proposed draft from the temporary copy area into the document vaults. InternalName must
' be set first. Its setter accepts only names that GetDocType classifies as ProposedDraft, and it
' stores them upper-cased, which File's extension checks rely on. File sends .HTM or .PDF names
' straight to the web vault. A .DOC is converted by a hidden Word instance into HTML and PDF
' copies; the original then goes to the Eclipse vault and the copies go to the web vault. Senate
' users also file to the daily CD vault for CdDate, and the temp files are deleted once every
' filing call has returned.
Imports System.IO

Imports EclipseShared
Imports EclipseShared.SharedStuff

Imports FileVault

Public Class ProposedDraftObj
    Implements LegislativeDocument

    Dim _internalName As String
    Dim _cdDate As Date

    Property CdDate() As Date
        Get
            Return _cdDate
        End Get
        Set(ByVal Value As Date)
            _cdDate = Value
        End Set
    End Property

    Function File() As Boolean Implements LegislativeDocument.File

        ' Right of an unset name yields an empty string, so calling File before InternalName is
        ' set ends in the .doc error below.
        Dim extension As String = Right(_internalName, 4)
        Dim outputFilename As String
        Dim returnVal As Boolean

        'Handle htm/pdf
        If extension = ".HTM" Or _
                extension = ".PDF" Then
            Dim myWebVault As New WebVault
            Dim myCDVault As New DailyCdSenate(_cdDate)
            Try
                returnVal = myWebVault.AddFile(_internalName)
                ' The CD vault is used only for the Senate chamber. It is built for CdDate, which
                ' holds the default Date value if it was never set.
                If UserChamber = "S" Then returnVal = myCDVault.AddFile(_internalName)
                My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            Catch Excep As Exception
                Throw New InfoSystemException("ProposedDraftObj.File: error filing " & _internalName & ". " & Excep.Message)
            End Try
            Return returnVal
        End If

        If extension <> ".DOC" Then _
            Throw New InfoSystemException("ProposedDraftObj.File: cannot file " & _internalName & ", needs to have .doc extension.")

        ' Example: "HB 12 DRAFT.DOC" loses its last four characters and becomes "HB_12_DRAFT_".
        ' Word then writes HB_12_DRAFT_.htm and HB_12_DRAFT_.pdf next to the original.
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
            ' Word is expected to append the .htm and .pdf extensions, because the filing and
            ' delete steps below use outputFilename with those endings.
            WordApp.ActiveDocument.ExportAsFixedFormat(TempCopyArea & outputFilename, _
                Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)


        Catch Excep As Exception
            Throw New InfoSystemException("ProposedDraftObj.File: Word error with " & _internalName & ": " & Excep.Message)

        Finally
            ' This runs even when Open or a conversion fails: the document is closed without
            ' saving and the hidden Word process is quit, so no instance is left running.
            WordApp.Documents.Close(False)
            WordApp.Quit()

        End Try


        ' File in EclipseVault, WebVault etc
        Try

            Dim eclipseVault As New EclipseVault
            returnVal = eclipseVault.AddFile(_internalName)
            ' A refused .doc keeps the temp files and returns False.
            If Not returnVal Then Return False

            Dim myWebVault As New WebVault
            ' Each AddFile overwrites returnVal, so the value returned reflects only the last
            ' vault call that ran.
            returnVal = myWebVault.AddFile(outputFilename & ".pdf")
            returnVal = myWebVault.AddFile(outputFilename & ".htm")

            If UserChamber = "S" Then
                Dim myCDVault As New DailyCdSenate(_cdDate)
                returnVal = myCDVault.AddFile(outputFilename & ".pdf")
                returnVal = myCDVault.AddFile(outputFilename & ".htm")
            End If
            ' The three temp files are removed only after every vault call has finished without
            ' throwing.
            My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".htm")
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".pdf")
        Catch Excep As Exception
            Throw New InfoSystemException("ProposedDraftObj.File: error filing " & _internalName & ". " & Excep.Message)

        End Try


        Return returnVal


    End Function

    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal Value As String)
            Dim type As String = GetDocType(Value)
            If type <> "ProposedDraft" Then _
                Throw New InfoSystemException("ProposedDraftObj.InternalName: this filename is not supported - " & Value)
            ' The name is stored upper-cased so that File's comparisons with ".DOC", ".HTM" and
            ' ".PDF" match whatever casing was passed in.
            _internalName = UCase(Value)
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        ' Always throws; proposed drafts have no mail step.
        Throw New InfoSystemException("ProposedDraftObj.SendMail: this method is currently not supported.")

    End Function

End Class
