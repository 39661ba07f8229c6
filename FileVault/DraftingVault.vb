' Copies uppercase-named .doc files from the temporary copy area into the drafting folder tree,
' and deletes them from it, choosing each target path from the document type. The constructor
' fixes two base folders once per instance. One is the first-year biennium folder, used only for
' bills. The other is the folder for the year being worked, used for everything else. AddFile and
' DeleteFile both ask SetAllYearsPath for a destination; for conference and special committee
' reports it returns the type name instead of a path, and both methods then act on two copies, one
' under the House folder and one under the Senate folder.
Imports EclipseShared
Imports System.Configuration

Public Class DraftingVault
    Inherits FileVault

#Region "Fields"

    ''' <summary>
    ''' Drafting base path joined with the first-year biennium folder; bills are filed under it
    ''' whatever the current year.
    ''' </summary>
    Dim _firstYear As String 'first year - inputted in web.config
    Dim _currentYear As String  ' year we're actually applying this update (second year during odd year filings)

#End Region

#Region "New"

    Sub New()
        MyBase.new()

        Dim RightNow As Integer
        Dim CurrYear As Integer

        RightNow = DatePart(DateInterval.Year, Now)
        ' The configured current year is an app setting converted implicitly to Integer, so a
        ' non-numeric value throws InvalidCastException while the vault is being built.
        CurrYear = ConfigurationManager.AppSettings.Item("DraftingCurrYear")

        _firstYear = ConfigurationManager.AppSettings.Item("DraftingPath") & ConfigurationManager.AppSettings.Item("Drafting1stYrBienniumPath")

        ' Even clock years select the second-year folder and odd years the first-year folder,
        ' unless the clock year is still earlier than the configured year, which forces the
        ' first-year folder; a configured year one above the clock year gives a difference of -1
        ' and takes the first branch.
        If RightNow - CurrYear < 0 Then
            ' haven't gotten to first year yet
            _currentYear = ConfigurationManager.AppSettings.Item("DraftingPath") & ConfigurationManager.AppSettings.Item("Drafting1stYrBienniumPath")
        ElseIf RightNow Mod 2 = 0 Then
            ' second year
            _currentYear = ConfigurationManager.AppSettings.Item("DraftingPath") & ConfigurationManager.AppSettings.Item("Drafting2ndYrBienniumPath")
        Else
            'first year
            _currentYear = ConfigurationManager.AppSettings.Item("DraftingPath") & ConfigurationManager.AppSettings.Item("Drafting1stYrBienniumPath")
        End If

    End Sub

#End Region

#Region "Inherited MustOverrides"

    ''' <summary>
    ''' Validates one file and copies it from the temp copy area into its drafting folder, replacing
    ''' any file already there. FileName is ByRef and uppercased on entry, so the caller's variable
    ''' comes back uppercased. Returns True on success; every failure is raised as
    ''' InfoSystemException rather than returned as False.
    ''' </summary>
    Public Overrides Function AddFile(ByRef FileName As String) As Boolean
        Dim nextPos As Integer, position As Integer
        Dim extension As String
        Dim FullFileName As String
        FileName = UCase(FileName)
        Dim overwrite As Boolean
        Dim destinationPath As String
        Dim BillNumber As String
        Dim lastSpace As Integer

        ' Only the last four characters are compared, which works because the name was uppercased
        ' first; a name shorter than four characters is returned whole by Right and so is
        ' rejected.
        extension = Right(FileName, 4)
        If extension <> ".DOC" Then
            Throw New InfoSystemException("DraftingVault.AddFile: " & FileName & " needs .doc extension.")
        End If

        FullFileName = ConfigurationManager.AppSettings.Item("TempCopyArea") & FileName

        If Not My.Computer.FileSystem.FileExists(FullFileName) Then
            Throw New InfoSystemException("DraftingVault.AddFile: " & FullFileName & " not found.")
        End If

        ' a copy that replaces the file already there
        overwrite = True

        ' Returns a full destination path, or the bare type name for conference and special
        ' committee reports, which the branch below tests for.
        destinationPath = SetAllYearsPath(FileName)

        Try
            ' special case for Committee Report - overwrite the ones in bill and resolution directories
            If destinationPath = "ConferenceCommitteeReport" Or destinationPath = "SpecialCommitteeReport" Then
                nextPos = 1
                position = 0
                ' first, find out where the last space is
                Do
                    lastSpace = position
                    position = InStr(nextPos, FileName, " ")
                    nextPos = position + 1
                Loop While position <> 0
                BillNumber = Right(FileName, Len(FileName) - lastSpace)

                ' The same report is written to both the House and the Senate committee report
                ' folders; if the Senate copy fails, the House copy already made stays in place
                ' and the error is still raised.
                destinationPath = _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.CopyFile(FullFileName, destinationPath, overwrite)

                destinationPath = _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.CopyFile(FullFileName, destinationPath, overwrite)
            Else
                My.Computer.FileSystem.CopyFile(FullFileName, destinationPath, overwrite)
            End If

        Catch ex As Exception
            ' Any copy failure is wrapped, keeping the original exception as the inner exception.
            Throw New InfoSystemException("DraftingVault.AddFile: " & FullFileName & " copying error." & ex.Message, ex)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Removes the file that AddFile would have placed, using the same path rules. Unlike AddFile
    ''' it does not uppercase FileName; only the extension is uppercased for the check. A missing
    ''' target makes the file system call throw, which is rethrown as InfoSystemException.
    ''' </summary>
    Public Overrides Function DeleteFile(ByRef FileName As String) As Boolean
        Dim extension As String
        Dim filePath As String
        Dim BillNumber As String

        extension = UCase(Right(FileName, 4))
        If extension <> ".DOC" Then
            Throw New InfoSystemException("DraftingVault.AddFile: " & FileName & " needs .doc extension.")
        End If

        filePath = SetAllYearsPath(FileName)

        Try
            ' special case for Committee Report - overwrite the ones in bill and resolution directories
            If filePath = "ConferenceCommitteeReport" Or filePath = "SpecialCommitteeReport" Then
                ' AddFile stored the report under the part of its name after the last space.
                BillNumber = Mid(FileName, InStrRev(FileName, " ") + 1)
                ' InStrRev yields 0 for a name without spaces, so BillNumber is then the whole
                ' name, the same result AddFile's loop gives in that case.
                filePath = _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.DeleteFile(filePath)

                filePath = _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                ' The House copy is deleted first; if the Senate copy is missing, the House
                ' deletion has already happened when the error is raised.
                My.Computer.FileSystem.DeleteFile(filePath)
            Else
                My.Computer.FileSystem.DeleteFile(filePath)
            End If
        Catch ex As Exception
            Throw New InfoSystemException("DraftingVault.DeleteFile: " & FileName & " deleting error." & ex.Message, ex)
        End Try

        Return True

    End Function

#End Region

#Region "Module level functions"

    'This function retuns a drafting  directory path based on filename and chamber 
    Private Function SetAllYearsPath(ByRef filename As String) As String
        Dim docType As String
        Dim namePart As String

        Dim position As Integer
        Dim nextPos As Integer
        Dim finalpos As Integer

        ' Classifies the name with GetDocType and maps each known type to a base folder, a chamber
        ' folder and a type folder taken from app settings; any other type throws.
        docType = EclipseShared.SharedStuff.GetDocType(filename)

        ' for floor amendments, we need to get the chamber of the bill to get the right path
        If docType = "HseFloorAmendment" Then
            ' A floor amendment is filed by the chamber of the document it amends. Removing the
            ' HFA or SFA marker and classifying the rest gives that document's type, which then
            ' chooses the branch below.
            namePart = Replace(filename, "HFA", "")
            docType = EclipseShared.SharedStuff.GetDocType(namePart)
        ElseIf docType = "SenFloorAmendment" Then
            namePart = Replace(filename, "SFA", "")
            docType = EclipseShared.SharedStuff.GetDocType(namePart)
        End If

        Select Case docType
            Case "StandingCommitteeReportHouse"
                ' have to strip off the bill number, search for the second space, first space is after SCR
                nextPos = 1
                position = 0
                ' Same last-space scan as in AddFile: only the text after the final space is kept
                ' as the file name under the committee report folder.
                Do
                    finalpos = position
                    position = InStr(nextPos, filename, " ")
                    nextPos = position + 1
                Loop While position <> 0
                namePart = Right(filename, Len(filename) - finalpos)
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & namePart

            Case "StandingCommitteeReportSenate"
                ' have to strip off the bill number, search for the second space, first space is after SCR
                nextPos = 1
                position = 0
                ' The Senate branch runs the identical scan; the two branches differ only in the
                ' chamber folder.
                Do
                    finalpos = position
                    position = InStr(nextPos, filename, " ")
                    nextPos = position + 1
                Loop While position <> 0
                namePart = Right(filename, Len(filename) - finalpos)

                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & namePart
            Case "ConferenceCommitteeReport", "SpecialCommitteeReport"
                ' Returns the type name as a marker, not a path; AddFile and DeleteFile detect it
                ' and build the two chamber paths themselves.
                Return docType
                'have to do special stuff for these, 
            Case "BillHouse"
                ' Bills use _firstYear, so in the second year of a biennium they still go to the
                ' first-year folder while resolutions, notices and reports go to the current one.
                Return _firstYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingHBs") & filename
            Case "BillSenate"
                Return _firstYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingSBs") & filename
            Case "ResoHouse"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingHRs") & filename
            Case "ResoSenate"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingSRs") & filename
            Case "ConcResoHouse"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingHCRs") & filename
            Case "ConcResoSenate"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingSCRs") & filename
            Case "HearingNoticeHouse"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingNotices") & filename
            Case "HearingNoticeSenate"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingNotices") & filename
            Case "HearingNoticeConference"
                ' Conference notices are filed in the House notices folder.
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingNotices") & filename
            Case "HearingNoticeOther"
                ' if user chamber is not listed (that is, the chamber of the user of this program is unknown)
                If EclipseShared.SharedStuff.UserChamber = "H" Then
                    Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingNotices") & filename
                Else
                    Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingNotices") & filename
                End If
            Case "ReferralSheetHouse"
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingReferrals") & filename
            Case Else
                ' Unrecognised types are rejected here, including floor amendments whose remaining
                ' name is not a recognised type.
                Throw New InfoSystemException("DrafingVault.SetAllYearsPath: " & filename & " not valid to be in the drafting area.")
        End Select

    End Function

#End Region

End Class
