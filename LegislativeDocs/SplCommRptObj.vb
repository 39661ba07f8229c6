' Files a special committee report from the temporary copy area into several vaults. InternalName
' accepts only names that GetDocType classifies as SpecialCommitteeReport and stores them
' upper-cased. File routes .HTM and .PDF names to the web vault, the daily CD vault for Senate
' users, and, for PDFs, the bill info vault. A .DOC is converted by a hidden Word instance to HTML
' and PDF. The original goes to the Eclipse and drafting vaults, and the copies go to the web and
' CD vaults. Both the PDF copy and the original .doc also go to the bill info vault. CdDate
' selects the daily CD vault and should be set before File for Senate users.
Imports System.Configuration
Imports System.IO

Imports EclipseShared
Imports EclipseShared.SharedStuff

Imports FileVault

Public Class SplCommRptObj
    Implements LegislativeDocument

    Dim _internalName As String
    Dim _cdDate As Date

    ''' <summary>
    ''' This date is passed to DailyCdSenate, so it decides which daily CD vault receives files when
    ''' UserChamber is "S". Left unset, it stays at the default Date value.
    ''' </summary>
    Property CdDate() As Date
        Get
            Return _cdDate
        End Get
        Set(ByVal Value As Date)
            _cdDate = Value
        End Set
    End Property

    Function File() As Boolean Implements LegislativeDocument.File

        ' An unset name gives an empty extension here, which falls through to the .doc error
        ' below.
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
                If UserChamber = "S" Then returnVal = myCDVault.AddFile(_internalName)
                ' Only PDFs go to the bill info vault on this path. Its result replaces any
                ' earlier returnVal, so for a PDF the method reports the bill info filing.
                If extension = ".PDF" Then
                    Dim billInfoVault As New BillInfoVault
                    returnVal = billInfoVault.AddFile(_internalName)
                End If
                My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            Catch Excep As Exception
                Throw New InfoSystemException("ReferalSheetObj.File: error filing " & _internalName & ". " & Excep.Message)
            End Try
            Return returnVal
        End If

        If extension <> ".DOC" Then _
            Throw New InfoSystemException("SplCommRptObj.File: cannot file " & _internalName & ", needs to have .doc extension.")

        ' Example: "SCR 3 REPORT.DOC" becomes "SCR_3_REPORT_", from which Word is expected to
        ' produce SCR_3_REPORT_.htm and SCR_3_REPORT_.pdf.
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

            ' The PDF must end up at TempCopyArea & outputFilename, because the filing and delete
            ' steps below read it from there.
            WordApp.ActiveDocument.ExportAsFixedFormat(ConfigurationManager.AppSettings("TempCopyArea") & outputFilename, Microsoft.Office.Interop.Word.WdExportFormat.wdExportFormatPDF)


        Catch Excep As Exception
            Throw New InfoSystemException("SplCommRptObj.File: Word error with " & _internalName & ": " & vbCrLf & vbCrLf & Excep.Message)

        Finally
            ' This always runs: the document is closed without saving and the Word instance is
            ' quit, whether or not the exports succeeded.
            WordApp.Documents.Close(False)
            WordApp.Quit()

        End Try

        ' File in EclipseVault, WebVault etc
        Try

            Dim eclipseVault As New EclipseVault
            ' An Eclipse vault refusal stops filing before any copy reaches another vault.
            returnVal = eclipseVault.AddFile(_internalName)
            ' A refused .doc keeps the temp files and returns False.
            If Not returnVal Then Return False

            Dim draftingVault As New DraftingVault
            ' The drafting vault's result is overwritten by the web vault calls, so it does not
            ' affect what File returns.
            returnVal = draftingVault.AddFile(_internalName)

            Dim myWebVault As New WebVault
            returnVal = myWebVault.AddFile(outputFilename & ".pdf")
            returnVal = myWebVault.AddFile(outputFilename & ".htm")

            ' Senate users also get both copies in the daily CD vault for CdDate. For them, the
            ' .htm filing there becomes the returned result.
            If UserChamber = "S" Then
                Dim myCDVault As New DailyCdSenate(_cdDate)
                returnVal = myCDVault.AddFile(outputFilename & ".pdf")
                returnVal = myCDVault.AddFile(outputFilename & ".htm")
            End If

            ' The bill info results are not assigned to returnVal, so a refusal here does not
            ' change what File returns.
            Dim billInfoVault As New BillInfoVault
            billInfoVault.AddFile(outputFilename & ".pdf")
            billInfoVault.AddFile(_internalName)

            ' Temp files are deleted only when every filing call above finished without throwing.
            My.Computer.FileSystem.DeleteFile(TempCopyArea & _internalName)
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".htm")
            My.Computer.FileSystem.DeleteFile(TempCopyArea & outputFilename & ".pdf")

        Catch Excep As Exception
            Throw New InfoSystemException("SplCommRptObj.File: error filing " & _internalName & ": " & vbCrLf & vbCrLf & Excep.Message)

        End Try


        Return returnVal


    End Function

    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal Value As String)
            Dim type As String = GetDocType(Value)
            If type <> "SpecialCommitteeReport" _
                Then Throw New InfoSystemException("SplCommRptObj.InternalName: this filename is not supported - " & Value)
            ' The name is stored upper-cased so that File's ".DOC", ".HTM" and ".PDF" comparisons
            ' match regardless of input casing.
            _internalName = UCase(Value)
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        ' Always throws; special committee reports have no mail step.
        Throw New InfoSystemException("SplCommRptObj.SendMail: this method is currently not supported.")

    End Function

End Class
