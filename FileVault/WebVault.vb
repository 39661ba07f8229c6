Imports EclipseShared

''' <summary>
''' Puts a document's .htm or .pdf on both web servers, under Web1Path and Web2Path, in the
''' session's folder for its document family.
''' </summary>
Public Class WebVault
    Inherits FileVault

    ''' <summary>
    ''' Returns True or throws an InfoSystemException; it never returns False. The file must already
    ''' be in TempCopyArea, and it is copied, not moved.
    ''' </summary>
    Public Overrides Function AddFile(ByRef FileName As String) As Boolean

        Dim ExtensionType As String
        Dim sourcePath As String
        Dim overwrite As Boolean = True

        ' The check uses the last four characters, uppercased. For example, "SCR_3_.htm" gives
        ' ".HTM" and passes, while "notes.html" gives "HTML" and is rejected.
        ExtensionType = UCase(Right(FileName, 4))
        If ExtensionType <> ".HTM" And ExtensionType <> ".PDF" Then
            Throw New InfoSystemException("WebVault.AddFile: " & FileName & " needs .htm or .pdf extension.")
        End If

        ' FileName is appended as it is, with no separator added, and the same name is used again
        ' under both web roots.
        sourcePath = SharedStuff.TempCopyArea & FileName
        If My.Computer.FileSystem.FileExists(sourcePath) = False Then
            Throw New InfoSystemException("WebVault.AddFile: " & sourcePath & " not found.")
        End If

        ' SetWebPath runs inside this Try, so its "not valid" exception for an unknown document
        ' type comes out wrapped as a copying error, with the original as the inner exception.
        Try
            Dim webPath As String = SetWebPath(FileName) & FileName
            ' Web1 is copied before Web2. If the second copy fails, the Web1 copy stays in place.
            ' Overwrite replaces any file already at either path.
            My.Computer.FileSystem.CopyFile(sourcePath, SharedStuff.Web1Path & webPath, overwrite)
            My.Computer.FileSystem.CopyFile(sourcePath, SharedStuff.Web2Path & webPath, overwrite)
        Catch TheException As Exception
            Throw New InfoSystemException("WebVault.AddFile: " & sourcePath & " copying error." & TheException.Message, TheException)
        End Try
        Return True
    End Function

    ''' <summary>
    ''' There is no extension check here. As in AddFile, Web1 comes first, so a missing file on Web1
    ''' throws and Web2 is never attempted.
    ''' </summary>
    Public Overrides Function DeleteFile(ByRef FileName As String) As Boolean

        Try
            Dim webPath As String = SetWebPath(FileName) & FileName
            My.Computer.FileSystem.DeleteFile(SharedStuff.Web1Path & webPath)
            My.Computer.FileSystem.DeleteFile(SharedStuff.Web2Path & webPath)
        Catch TheException As Exception
            Throw New InfoSystemException("WebVault.DeleteFile: " & FileName & " deleting error." & TheException.Message, TheException)
        End Try
        Return True
    End Function

    ' The session's folder for the document's family, relative to a web server's root.
    Private Function SetWebPath(ByVal FileName As String) As String
        Dim folder As String

        ' The folder follows from the type GetDocType reports. For example,
        ' "SpecialCommitteeReport" maps to "CommReports\", giving SessionPath & "CommReports\" &
        ' FileName under each root. Types not listed throw.
        Select Case SharedStuff.GetDocType(FileName)
            Case "BillHouse", "BillSenate", "ResoHouse", "ResoSenate", "ConcResoHouse", "ConcResoSenate", _
                "GovernorsMessage", "JudiciaryCommunication", "MiscCommunication", "DepartmentalCommunication", _
                "ProposedDraft", "SenFloorAmendment", "HseFloorAmendment"
                folder = "bills\"
            Case "StandingCommitteeReportSenate", "StandingCommitteeReportHouse", _
                "ConferenceCommitteeReport", "SpecialCommitteeReport"
                folder = "CommReports\"
            Case "HearingNoticeHouse", "HearingNoticeSenate", "HearingNoticeConference", "HearingNoticeOther"
                folder = "hearingnotices\"
            Case "ActionSheetSenate", "ActionSheetHouse"
                folder = "ActionSheets\"
            Case "OrderOfTheDayHouse", "OrderOfTheDaySenate"
                folder = "OrderOfTheDay\"
            Case "ReferralSheetHouse", "ReferralSheetSenate"
                folder = "Referrals\"
            Case "AttendanceHouse"
                folder = "Attendance\"
            Case "FloorActionSenate"
                folder = "FloorActions\"
            Case "Testimony"
                folder = "testimony\"
            Case Else
                Throw New InfoSystemException("WebVault.SetWebPath: " & FileName & " not valid to be filed on the web servers.")
        End Select

        ' The result is relative: both callers above put Web1Path or Web2Path in front of it and
        ' the file name after it.
        Return SharedStuff.SessionPath & folder
    End Function

End Class
