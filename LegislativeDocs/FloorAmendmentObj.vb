Imports EclipseShared.SharedStuff
Imports Microsoft.Office.Interop
Imports System.IO

Public Class FloorAmendmentObj
    Implements LegislativeDocument
    Private _internalName As String
    Private _cdDate As Date

    Property CdDate() As Date
        Get
            Return _cdDate
        End Get
        Set(ByVal Value As Date)
            _cdDate = Value
        End Set
    End Property

    Function File() As Boolean Implements LegislativeDocument.File
        Dim extension As String
        extension = Right(_internalName, 4)
        If extension = ".HTM" Or extension = ".PDF" Then
            Dim myWebVault As New FileVault.WebVault
            ' DailyCdSenate is built from CdDate, so set CdDate before File; an unset one passes
            ' the default Date value. It is built for every chamber but used only when UserChamber
            ' is "S".
            Dim myCDVault As New FileVault.DailyCdSenate(_cdDate)
            Try
                File = myWebVault.AddFile(_internalName)

                If EclipseShared.SharedStuff.UserChamber = "S" Then
                    File = myCDVault.AddFile(_internalName)
                End If

                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & _internalName)
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorAmendmentObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
            ' Returns the result of the last AddFile that ran: the daily CD store for Senate
            ' users, otherwise WebVault.
            Return File
        ElseIf extension = ".DOC" Then
            Dim OutputFilename As String
            ' Same naming as action sheets: "S AMD 12.DOC" gives "S_AMD_12_", and Word's output is
            ' filed as that base plus ".htm" and ".pdf".
            OutputFilename = Left(_internalName, Len(_internalName) - 4)
            OutputFilename = Replace(OutputFilename, " ", "_") & "_"
            'Step 1 - open the file to be converted in Word
            'Step 3 - save it as filtered html
            'Step 4 - save it as pdf
            'Step 5 - file both pdf and html and doc
            Dim wordApp As Word.Application
            wordApp = New Microsoft.Office.Interop.Word.Application

            Try
                wordApp.Visible = False
                wordApp.Documents.Open(EclipseShared.SharedStuff.TempCopyArea & _internalName) 'step 1
                wordApp.ActiveDocument.SaveAs(EclipseShared.SharedStuff.TempCopyArea & OutputFilename, EclipseShared.SharedStuff._wdFormatFilteredHTML) 'step 3
                wordApp.ActiveDocument.ExportAsFixedFormat(EclipseShared.SharedStuff.TempCopyArea & OutputFilename, Word.WdExportFormat.wdExportFormatPDF) 'step 4
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorAmendmentObj.File: Word error with " & _internalName & ": " & ex.Message)
            Finally
                ' Runs even when conversion fails, so no hidden Word instance is left running.
                wordApp.Documents.Close(False)
                wordApp.Quit()
            End Try

            'Step 5 - file the doc, the html, and the pdf file
            Try
                Dim eclipseVault As New FileVault.EclipseVault
                ' A refused .DOC keeps the temp copies and returns False; after that each AddFile
                ' overwrites File, so the value returned is the bill info store's result for the .DOC.
                File = eclipseVault.AddFile(_internalName)
                If Not File Then Return False
                Dim myWebVault As New FileVault.WebVault
                File = myWebVault.AddFile(OutputFilename & ".pdf")
                File = myWebVault.AddFile(OutputFilename & ".htm")
                If EclipseShared.SharedStuff.UserChamber = "S" Then
                    Dim myCDVault As New FileVault.DailyCdSenate(_cdDate)
                    File = myCDVault.AddFile(OutputFilename & ".pdf")
                    File = myCDVault.AddFile(OutputFilename & ".htm")
                End If

                ' The drafting store receives the source .DOC only, not the HTML or PDF.
                Dim draftingVault As New FileVault.DraftingVault
                File = draftingVault.AddFile(_internalName)
                Dim billInfoVault As New FileVault.BillInfoVault
                File = billInfoVault.AddFile(OutputFilename & ".pdf") 'the pdf version goes in biVault; this is to support what Eclipse does.
                File = billInfoVault.AddFile(_internalName) 'this goes in biVault. Reports wants this.

                ' Temp files are removed only after every store has accepted its copy; a filing
                ' error leaves all three in the temp area.
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & _internalName)
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & OutputFilename & ".htm")
                My.Computer.FileSystem.DeleteFile(EclipseShared.SharedStuff.TempCopyArea & OutputFilename & ".pdf")
            Catch ex As Exception
                Throw New EclipseShared.InfoSystemException("FloorAmendmentObj.File: error filing " & _internalName & ". " & ex.Message)
            End Try
        Else
            Throw New EclipseShared.InfoSystemException("FloorAmendmentObj.File: cannot file " & _internalName & ", needs to have .doc extension.")
        End If

    End Function

    Property InternalName() As String Implements LegislativeDocument.InternalName
        Get
            Return _internalName
        End Get
        Set(ByVal IN_InternalName As String)
            Select Case GetDocType(IN_InternalName)
                Case "SenFloorAmendment", "HseFloorAmendment"
                    _internalName = UCase(IN_InternalName)
                Case Else
                    Throw New EclipseShared.InfoSystemException("FloorAmendmentObj.InternalName: this filename is not supported - " & IN_InternalName)
            End Select
        End Set
    End Property

    Function SendMail() As Boolean Implements LegislativeDocument.SendMail
        Throw New EclipseShared.InfoSystemException("FloorAmendmentObj.SendMail: E-mail for floor amendments not supported.")
    End Function

End Class
