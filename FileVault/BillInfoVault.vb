' Files bill-related .doc and .pdf documents into per-bill subfolders under the folder named by
' the BillInfoPath setting, and deletes them from there. AddFile copies a file from the shared
' temporary copy area into the vault, and DeleteFile removes it. Both get the target folder from
' SetBillInfoPath. SetBillInfoPath accepts only certain document types, then has GetRootBillPath
' turn the file name's leading prefix and bill number into a subfolder name such as "HB0012\".
' Every failure raised here is an InfoSystemException.
Imports EclipseShared

Public Class BillInfoVault
    Inherits FileVault

    ''' <summary>
    ''' This is read once at construction. SetBillInfoPath joins it directly to the subfolder name
    ''' without adding a separator.
    ''' </summary>
    Private _folderPath As String

    Public Sub New()

        _folderPath = Configuration.ConfigurationManager.AppSettings("BillInfoPath")

    End Sub

    Public Overrides Function AddFile(ByRef FileName As String) As Boolean

        Dim ExtensionType As String
        Dim sourcePath As String
        Dim destinationPath As String
        Dim overwrite As Boolean

        ' Only the last four characters are compared after uppercasing, so "Report.Pdf" passes
        ' while "Report.docx" yields "DOCX" and is rejected.
        ExtensionType = UCase(Right(FileName, 4))

        If ExtensionType <> ".DOC" And ExtensionType <> ".PDF" Then
            Throw New InfoSystemException("BillInfoVault.AddFile: " & FileName & " needs .doc or .pdf extension.")
        End If

        sourcePath = SharedStuff.TempCopyArea & FileName

        If My.Computer.FileSystem.FileExists(sourcePath) = False Then
            Throw New InfoSystemException("BillInfoVault.AddFile: " & sourcePath & " not found.")
        End If

        ' The destination folder is worked out from the file name itself; for "HB12 amended.doc"
        ' it is the BillInfoPath folder followed by "HB0012\".
        destinationPath = SetBillInfoPath(FileName) & FileName

        ' A file of the same name already in the bill folder is replaced.
        overwrite = True

        Try
            My.Computer.FileSystem.CopyFile(sourcePath, destinationPath, overwrite)
        Catch TheException As Exception
            Throw New InfoSystemException("BillInfoVault.AddFile: " & sourcePath & "copying error." & TheException.Message, TheException)
        End Try
        Return True
    End Function

    Public Overrides Function DeleteFile(ByRef FileName As String) As Boolean

        Dim ExtensionType As String
        Dim sourcePath As String

        ExtensionType = UCase(Right(FileName, 4))

        If ExtensionType <> ".DOC" And ExtensionType <> ".PDF" Then
            Throw New InfoSystemException("BillInfoVault.DeleteFile: " & FileName & " needs .doc or .pdf extension.")
        End If

        ' The folder comes from the same name-to-folder mapping that AddFile uses, so the file is
        ' found only where AddFile would have put it.
        sourcePath = SetBillInfoPath(FileName) & FileName

        Try
            My.Computer.FileSystem.DeleteFile(sourcePath)
        Catch TheException As Exception
            Throw New InfoSystemException("BillInfoVault.DeleteFile: " & FileName & "deleting error." & TheException.Message, TheException)
        End Try

        Return True

    End Function

    Public Overloads Function SetBillInfoPath(ByRef filename As String) As String
        Dim DocType As String
        DocType = SharedStuff.GetDocType(filename)

        ' The listed types fall through to the path calculation, and any other type from
        ' SharedStuff.GetDocType is rejected before a path is built.
        Select Case DocType
            Case "StandingCommitteeReportSenate", "StandingCommitteeReportHouse", _
                "ConferenceCommitteeReport", "SpecialCommitteeReport", _
                "SenFloorAmendment", "HseFloorAmendment", _
                "BillHouse", "BillSenate", _
                "ResoHouse", "ResoSenate", _
                "ConcResoHouse", "ConcResoSenate", _
                "ProposedDraft", "GovernorsMessage", "JudiciaryCommunication", "MiscCommunication", "DepartmentalCommunication", _
                "Testimony", "ProposedDraft"

            Case Else
                Throw New InfoSystemException("BillInfoVault.SetBillInfoPath: " & filename & " not valid to be filed with BillInfo.")

        End Select
        Return _folderPath & GetRootBillPath(filename)

    End Function

    Private Function GetRootBillPath(ByRef fileName As String) As String

        Dim ExtractedRootBillName As String
        Dim RootBillNumber As String
        Dim UcaseRootBillName As String
        Dim PrefixType As String
        Dim NumberStarts As Integer
        Dim preCleanBillNumber As String

        UcaseRootBillName = UCase(fileName)

        ExtractedRootBillName = UcaseRootBillName

        ' Testimony files whose names start with INFO are not tied to a bill number and all go to
        ' one INFO folder.
        If UcaseRootBillName Like "*TESTIMONY*" And UcaseRootBillName Like "INFO*" Then
            Return "INFO\"
        End If


        ' SCR and HCR keep a three-letter prefix, and every other name is treated as having a
        ' two-letter prefix.
        PrefixType = Left(ExtractedRootBillName, 3)

        Select Case PrefixType

            Case "SCR", "HCR"
                ' The bill number ends at the first space. Left keeps that space and Trim strips
                ' it, so "SCR5 DRAFT.PDF" gives "SCR5", and "SCR5_X.PDF" gives the same through
                ' the underscore branch.
                NumberStarts = InStr(1, ExtractedRootBillName, " ", vbTextCompare)

                If NumberStarts = 0 Then
                    NumberStarts = InStr(1, ExtractedRootBillName, "_", vbTextCompare) ' For time when output from word macro is <RootBill>_
                    If NumberStarts = 0 Then
                        'special bill assumes gets .DOC off filename
                        preCleanBillNumber = Left(ExtractedRootBillName, Len(ExtractedRootBillName) - 4)
                    Else
                        preCleanBillNumber = Left(ExtractedRootBillName, NumberStarts - 1)
                    End If
                Else
                    preCleanBillNumber = Trim(Left(ExtractedRootBillName, NumberStarts))
                End If

                ' Removing the three prefix characters leaves the number, "5" for "SCR5".
                RootBillNumber = Right(preCleanBillNumber, Len(preCleanBillNumber) - 3)

            Case Else
                PrefixType = Left(ExtractedRootBillName, 2)

                NumberStarts = InStr(1, ExtractedRootBillName, " ", vbTextCompare)

                If NumberStarts = 0 Then
                    NumberStarts = InStr(1, ExtractedRootBillName, "_", vbTextCompare) ' For time when output from word macro is <RootBill>_
                    If NumberStarts = 0 Then
                        'special bill assumes gets .DOC off filename
                        preCleanBillNumber = Left(ExtractedRootBillName, Len(ExtractedRootBillName) - 4)
                    Else
                        preCleanBillNumber = Left(ExtractedRootBillName, NumberStarts - 1)
                    End If
                Else
                    preCleanBillNumber = Trim(Left(ExtractedRootBillName, NumberStarts))
                End If

                ' When the name has neither a space nor an underscore, the four extension
                ' characters were cut instead, so "SB123.PDF" becomes "SB123" and then "123".
                RootBillNumber = Right(preCleanBillNumber, Len(preCleanBillNumber) - 2)

        End Select

        ' Numbers are zero-padded to four digits, so "12" becomes "HB0012\" and "123" becomes
        ' "SB0123\". A four-character number is used unchanged, and a longer one is rejected.
        If Len(RootBillNumber) = 1 Then
            Return PrefixType & "000" & RootBillNumber & "\"
        ElseIf Len(RootBillNumber) = 2 Then
            Return PrefixType & "00" & RootBillNumber & "\"
        ElseIf Len(RootBillNumber) = 3 Then
            Return PrefixType & "0" & RootBillNumber & "\"
        ElseIf Len(RootBillNumber) > 4 Then
            Throw New InfoSystemException("BillInfoVault.GetRootBillPath: bill number is over 4 characters long; " & fileName)
        Else
            Return PrefixType & RootBillNumber & "\"
        End If

    End Function

End Class
