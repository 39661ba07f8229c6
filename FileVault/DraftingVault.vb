Imports EclipseShared
Imports System.Configuration

''' <summary>
''' Copies documents into the year-based drafting folders on the file share, overwriting any
''' file already there.
''' </summary>
Public Class DraftingVault
    Inherits FileVault

#Region "Fields"

    Dim _firstYear As String 'first year - inputted in web.config
    Dim _currentYear As String  ' year we're actually applying this update (second year during odd year filings)

#End Region

#Region "New"

    ''' <summary>
    ''' Bills always go under the first-year path. Other types go under _currentYear: the
    ''' first-year path when DraftingCurrYear is later than the current calendar year, the
    ''' second-year path in even years, and the first-year path in odd years. A non-numeric
    ''' DraftingCurrYear makes the assignment below throw.
    ''' </summary>
    Sub New()
        MyBase.new()

        Dim RightNow As Integer
        Dim CurrYear As Integer

        RightNow = DatePart(DateInterval.Year, Now)
        CurrYear = ConfigurationManager.AppSettings.Item("DraftingCurrYear")

        _firstYear = ConfigurationManager.AppSettings.Item("DraftingPath") & ConfigurationManager.AppSettings.Item("Drafting1stYrBienniumPath")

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
    ''' FileName is upper-cased in place. Because it is ByRef, the caller's variable changes as
    ''' well.
    ''' </summary>
    Public Overrides Function AddFile(ByRef FileName As String) As Boolean
        Dim retval As Boolean
        Dim N As Integer, NN As Integer
        Dim StrTemp As String
        Dim FullFileName As String
        FileName = UCase(FileName)
        Dim combineAppchan As Boolean
        Dim Chamber As String
        Dim bngther As String
        Dim BillNumber As String
        Dim TempBillNumber As Integer

        StrTemp = Right(FileName, 4)
        If StrTemp <> ".DOC" Then
            Throw New InfoSystemException("DraftingVault.AddFile: " & FileName & " needs .doc extension.")
        End If

        FullFileName = ConfigurationManager.AppSettings.Item("TempCopyArea") & FileName

        If Not My.Computer.FileSystem.FileExists(FullFileName) Then
            Throw New InfoSystemException("DraftingVault.AddFile: " & FullFileName & " not found.")
        End If

        ' set combine to true to do a copy that allows overwrite
        combineAppchan = True

        ' The result is either a full destination path or, for conference and special
        ' committee reports, just the type name, which the check below looks for.
        bngther = SetAllYearsPath(FileName)

        Try
            ' special case for Committee Report - overwrite the ones in bill and resolution directories
            If bngther = "ConferenceCommitteeReport" Or bngther = "SpecialCommitteeReport" Then
                N = 1
                NN = 0
                ' first, find out where the last space is
                Do
                    TempBillNumber = NN
                    NN = InStr(N, FileName, " ")
                    N = NN + 1
                Loop While NN <> 0
                BillNumber = Right(FileName, Len(FileName) - TempBillNumber)

                ' These reports are copied into both the House and the Senate committee report
                ' folders.
                bngther = _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.CopyFile(FullFileName, bngther, combineAppchan)

                bngther = _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.CopyFile(FullFileName, bngther, combineAppchan)
            Else
                My.Computer.FileSystem.CopyFile(FullFileName, bngther, combineAppchan)
            End If

        Catch ex As Exception
            Throw New InfoSystemException("DraftingVault.AddFile: " & FullFileName & " copying error." & ex.Message, ex)
        End Try

        Return True

    End Function

    ''' <summary>
    ''' The name is not upper-cased here; only its extension is compared upper-cased. Deleting a
    ''' missing file throws, and the error is wrapped below.
    ''' </summary>
    Public Overrides Function DeleteFile(ByRef FileName As String) As Boolean
        Dim StrTemp As String
        Dim bngther As String
        Dim N As Integer, NN As Integer
        Dim FullFileName As String
        Dim Chamber As String
        Dim BillNumber As String
        Dim TempBillNumber As String

        StrTemp = UCase(Right(FileName, 4))
        If StrTemp <> ".DOC" Then
            Throw New InfoSystemException("DraftingVault.AddFile: " & FileName & " needs .doc extension.")
        End If

        bngther = SetAllYearsPath(FileName)

        Try
            ' special case for Committee Report - overwrite the ones in bill and resolution directories
            If bngther = "ConferenceCommitteeReport" Or bngther = "SpecialCommitteeReport" Then
                ' AddFile stored the report under the part of its name after the last space.
                BillNumber = Mid(FileName, InStrRev(FileName, " ") + 1)
                bngther = _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.DeleteFile(bngther)

                bngther = _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & BillNumber
                My.Computer.FileSystem.DeleteFile(bngther)
            Else
                My.Computer.FileSystem.DeleteFile(bngther)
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
        Dim bngthertype As String
        Dim bngtherdes As String

        Dim position As Integer
        Dim nextPos As Integer
        Dim finalpos As Integer

        Dim BillNumber As String

        bngthertype = EclipseShared.SharedStuff.GetDocType(filename)

        ' for floor amendments, we need to get the chamber of the bill to get the right path
        If bngthertype = "HseFloorAmendment" Then
            bngtherdes = Replace(filename, "HFA", "")
            bngthertype = EclipseShared.SharedStuff.GetDocType(bngtherdes)
        ElseIf bngthertype = "SenFloorAmendment" Then
            bngtherdes = Replace(filename, "SFA", "")
            bngthertype = EclipseShared.SharedStuff.GetDocType(bngtherdes)
        End If

        Select Case bngthertype
            Case "StandingCommitteeReportHouse"
                ' have to strip off the bill number, search for the second space, first space is after SCR
                nextPos = 1
                position = 0
                Do
                    finalpos = position
                    position = InStr(nextPos, filename, " ")
                    nextPos = position + 1
                Loop While position <> 0
                bngtherdes = Right(filename, Len(filename) - finalpos)
                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingHsePath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & bngtherdes

            Case "StandingCommitteeReportSenate"
                ' have to strip off the bill number, search for the second space, first space is after SCR
                nextPos = 1
                position = 0
                Do
                    finalpos = position
                    position = InStr(nextPos, filename, " ")
                    nextPos = position + 1
                Loop While position <> 0
                bngtherdes = Right(filename, Len(filename) - finalpos)

                Return _currentYear & ConfigurationManager.AppSettings.Item("DraftingSenPath") & ConfigurationManager.AppSettings.Item("DraftingCommRptPath") & bngtherdes
            ' Callers have to check for this name and work out the paths themselves.
            Case "ConferenceCommitteeReport", "SpecialCommitteeReport"
                Return bngthertype
                'have to do special stuff for these, 
            Case "BillHouse"
                ' Bills stay in the first-year folder for the whole biennium.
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
                ' Conference notices are filed in the House folder.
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
                Throw New InfoSystemException("DrafingVault.SetAllYearsPath: " & filename & " not valid to be in the drafting area.")
        End Select

    End Function

#End Region

End Class
