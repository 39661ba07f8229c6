' Stores .doc files from the temporary copy area in a DocuShare server, and removes them from it,
' through the DocuShare gateway and item enumeration COM libraries. The constructor logs on once,
' and AddFile and DeleteFile then work through that session. Each file's target collection handle
' is looked up in a SQL table by a collection title. That title comes from the document type and,
' for numbered documents, a block of fifty numbers. AddFile first deletes the items in that
' collection whose title equals the new file's title, then uploads the file with the Title,
' ReportTitle and Description properties, which callers set beforehand and which are cleared after
' a successful upload.
Imports EclipseShared
Imports System.Configuration
Imports System.Data.SqlClient
Imports DSGATEWAYLib
Imports DSITEMENUMLib
Imports DSServerMap

Public Class EclipseVault
    Inherits FileVault

#Region "Imports. Set up"

    'constants

    'constants for DUSearchByKeyword
    Const DSSRCH_BY_KEYWORD As Long = &H80000

    'const for dstTitle by keyword
    'searchtypes
    Const DSSRCH_TYPE_FILE As Integer = &H1000000

    'searchscope
    Const DSSRCH_SCOPE_COLL As Integer = &H8000000

    'searchorder
    Const DSSRCH_BY_TITLE As Integer = 65536

    'searchflags
    Const DSSRCH_BY_FILENAME As Integer = 131072

    'searchoptions
    Const DSSRCH_AS_TITLE As Integer = &H10

    'constants for DSGetCollItems 
    Private Const DSCONTF_PARENT As Integer = &H1 ' items that matched the search
    Private Const DSCONTF_FOLDERS As Integer = &H2 ' subcollections
    Private Const DSCONTF_DOCUMENTS As Integer = &H4 ' documents
    Private Const DSCONTF_NONDOCUMENTS As Integer = &H8 ' non-documents (e.g. applications)
    Private Const DSCONTF_IDENTITY As Integer = &H20
    Private Const DSCONTF_CHILDREN As Integer = &HE ' folders, documents, and non-documents
    Private Const DSCONTF_ALL As Integer = &H2F ' everything
    Private Const DSCONTF_DESCENDANTS As Integer = &H40
    ''' <summary>
    ''' Passed to ItemEnum.load in DeleteFile to read back the items the gateway search wrote to its
    ''' item list file.
    ''' </summary>
    Private Const DSCONTF_FOUNDITEMS As Long = &H4E ' items that teh search returned

    Const SVRMAP_RESULT_SUCCESS As Integer = 0
    Const SVRMAP_RESULT_CANCEL As Integer = 2

    Const SVRMAP_SELDLGFLAG_SINGLESEL As Integer = &H1

    ''' <summary>
    ''' Return code that DSUpload, Search and DSDelete are checked against; any other value is
    ''' treated as failure.
    ''' </summary>
    Const DSAXES_SUCCESS As Integer = 0
    Const DSAXES_E_CANCEL As Integer = -1
    Const DSAXES_NOITEMS As Integer = 259

    'docushare server
    Const DSXITEMTYPE_COLLECTION As Integer = 2
    Const DSXITEMTYPE_DOCUMENT As Integer = 3

    ''' <summary>
    ''' Logged-on server session, created in the constructor and shared by upload, search and
    ''' delete.
    ''' </summary>
    Private _dsServer As Server

    Private _title As String
    Private _reportTitle As String
    Private _desc As String

#End Region

#Region "Properties"

    ''' <summary>
    ''' Title is shared state: DeleteFile searches for it and then clears it, and AddFile uploads
    ''' under it. When it is blank, both methods derive it from the file name, uppercased and
    ''' without its extension.
    ''' </summary>
    Property Title() As String
        Get
            Return _title
        End Get
        Set(ByVal Value As String)
            _title = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored on upload as the rpt_title custom property.
    ''' </summary>
    Property ReportTitle() As String
        Get
            Return _reportTitle
        End Get
        Set(ByVal Value As String)
            _reportTitle = Value
        End Set
    End Property

    Property Description() As String
        Get
            Return _desc
        End Get
        Set(ByVal Value As String)
            _desc = Value
        End Set
    End Property

#End Region

#Region "Inherited MustOverrides"

    ''' <summary>
    ''' Logs on as soon as the vault is created; a nonzero Logon result throws, so the constructor
    ''' never completes without a session.
    ''' </summary>
    Sub New()
        MyBase.new()

        ' binding to an doc share
        _dsServer = New Server()

        'login properties
        _dsServer.UserName = "admin"
        _dsServer.Password = "<password>"
        ' http address for docushare servver
        _dsServer.DocuShareAddress() = "http://docushare-server.example/docushare/"

        'logon
        Dim retval As Long
        retval = _dsServer.Logon()
        If retval <> 0 Then
            Throw New InfoSystemException("EclipseVault.New: Docushare logon unsuccessful.")
        End If

    End Sub

    ''' <summary>
    ''' Replaces a file in DocuShare by removing same-titled items and then uploading the local
    ''' copy. Returns True on success; failures throw InfoSystemException.
    ''' </summary>
    Public Overrides Function AddFile(ByRef FileName As String) As Boolean
        Dim FullFileName As String
        Dim RetVal As Long

        If UCase(Right(FileName, 4)) <> ".DOC" Then
            Throw New InfoSystemException("EclipseVault.AddFile: " & FileName & " needs .doc extension.")
        End If

        FullFileName = ConfigurationManager.AppSettings("TempCopyArea") & FileName

        If Not My.Computer.FileSystem.FileExists(FullFileName) Then
            Throw New InfoSystemException("EclipseVault.AddFile: " & FullFileName & " not found.")
        End If

        Dim CollNum As String
        Dim newItem As DSITEMENUMLib.ItemObj
        Dim tempTitle As String
        Dim deleted As Boolean

        CollNum = GetDocushareCollectionNum(FileName)

        'saving title of file before deleting in case it's a duplicate
        If Title = "" Then
            ' Captured before DeleteFile because DeleteFile clears Title on exit; for "HB 5.DOC"
            ' the derived title is "HB 5".
            tempTitle = UCase(Left(FileName, Len(FileName) - 4))
        Else
            tempTitle = Title
        End If
        ' Removing matching items first means a same-titled item found by the search is replaced
        ' rather than duplicated.
        deleted = DeleteFile(FileName)

        If Not deleted Then
            Return False
        Else
            Title = tempTitle
            ' Name carries the full local path that DSUpload sends. Title and Description label
            ' the new item in the collection looked up above.
            newItem = _dsServer.CreateObject("File")
            newItem.Parent = CollNum
            newItem.Name = FullFileName
            newItem.Title = Title
            newItem.Description = Description
            newItem.set_CustomProp("rpt_title", 1, ReportTitle)

            RetVal = newItem.DSUpload
            ' On failure the earlier items are already deleted, and the three properties keep
            ' their values because the clearing below is skipped.
            If RetVal <> DSAXES_SUCCESS Then
                Throw New InfoSystemException("EclipseVault.AddFile: error adding " & FileName)
            End If

            'clear out properties fields
            Title = ""
            ReportTitle = ""
            Description = ""

            Return True
        End If

    End Function

    ''' <summary>
    ''' Deletes each found item in the file's collection whose title exactly equals Title. Returns
    ''' True when the search and all deletions succeed, including when nothing matches; failures
    ''' throw.
    ''' </summary>
    Public Overrides Function DeleteFile(ByRef FileName As String) As Boolean
        Dim foundItems As ItemEnum
        Dim item As ItemObj
        Dim foundItem As ItemObj

        Dim retval As Long

        ' Check to make sure file named properly
        If UCase(Right(FileName, 4)) <> ".DOC" Then
            Throw New InfoSystemException("EclipseVault.DeleteFile: " & FileName & " needs .doc extension.")
        End If

        'populating Title so it can be found by search
        If Title = "" Then
            Title = UCase(Left(FileName, Len(FileName) - 4))
        End If

        Dim CollNum As String
        Dim gw As GatewayHandler
        CollNum = GetDocushareCollectionNum(FileName)

        gw = _dsServer.Open
        ' Search settings are placed on the gateway before Search: the collection handle sets the
        ' scope, and Title is the display name searched for.
        gw.DSMaxItems = 100
        gw.DSDisplayName = Title
        gw.DSCollHandle = CollNum

        ' The two flags are distinct bits, so adding them equals combining them with Or, giving
        ' collection scope with title matching.
        retval = gw.Search(DSSRCH_SCOPE_COLL + DSSRCH_AS_TITLE, Title)
        If retval <> DSAXES_SUCCESS Then
            Throw New InfoSystemException("EclipseVault.DocushareDelete: search failed for " & Title)
        End If

        foundItems = New DSITEMENUMLib.ItemEnum

        ' Results are read back from the gateway's item list file; reset positions the enumeration
        ' before the first item.
        retval = foundItems.load(DSCONTF_FOUNDITEMS, gw.DSItemListFile)
        foundItems.reset()

        While foundItems.NextPos <> 0
            foundItem = foundItems.nextItem

            ' Only exact title matches are deleted; other items returned by the search are left
            ' alone.
            If foundItem.Title = Title Then
                ' A fresh item object is built from the found item's handle and given the
                ' collection as parent before DSDelete.
                item = _dsServer.CreateObject(foundItem.Handle)
                item.Parent = gw.DSCollHandle
                retval = item.DSDelete()
                If retval <> DSAXES_SUCCESS Then
                    Throw New InfoSystemException("EclipseVault.DocushareDelete: deletion of duplicate unsuccessful for" & Title)
                End If
            End If
        End While

        ' Title is cleared even if the caller set it, so a later call derives it again from the
        ' file name.
        Title = ""

        Return True

    End Function

    ''' <summary>
    ''' Maps a file name to a DocuShare collection handle: the document type selects a collection
    ''' title, and the HandleNum stored for that title is read from Table_DocushareCollection.
    ''' </summary>
    Private Function GetDocushareCollectionNum(ByVal nameFile As String) As String
        Dim selectQuery As String
        Dim coll As String

        Dim con As SqlConnection
        Dim cmd As SqlClient.SqlCommand
        Dim rdr As SqlClient.SqlDataReader

        Dim docNum As Integer
        Dim rangeBegin As Integer
        Dim rangeEnd As Integer

        Dim docType As String = EclipseShared.SharedStuff.GetDocType(nameFile)

        ' get docushare collection Query
        Select Case docType
            Case "ActionSheetSenate"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Senate Action Sheets'"
            Case "ActionSheetHouse"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='House Action Sheets'"
            Case "BillSenate", "BillHouse", "ResoHouse", "ResoSenate", "ConcResoHouse", "ConcResoSenate"

                If docType = "BillSenate" Then
                    coll = "SB"
                ElseIf docType = "BillHouse" Then
                    coll = "HB"
                ElseIf docType = "ResoSenate" Then
                    coll = "SR"
                ElseIf docType = "ResoHouse" Then
                    coll = "HR"
                ElseIf docType = "ConcResoHouse" Then
                    coll = "HCR"
                ElseIf docType = "ConcResoSenate" Then
                    coll = "SCR"
                End If

                ' will be like 'SB0001-0050' in Table_DocushareCollection
                docNum = EclipseShared.SharedStuff.GetDocNum(nameFile)
                ' Rounds down to the start of the number's block of fifty. For 73, (72 Mod 50) is
                ' 22, so rangeBegin is 73 - 1 - 22 + 1 = 51 and rangeEnd is 100, giving
                ' SB0051-0100 for a Senate bill; 50 maps to 0001-0050.
                rangeBegin = docNum - 1 - ((docNum - 1) Mod 50) + 1
                rangeEnd = rangeBegin + 49

                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection WHERE Title='" & coll & Format(rangeBegin, "0000") & "-" & Format(rangeEnd, "0000") & "'"
            Case "ProposedDraft", "SenFloorAmendment", "HseFloorAmendment", "StandingCommitteeReportSenate", "StandingCommitteeReportHouse", "ConferenceCommitteeReport", "SpecialCommitteeReport"
                Dim hookupName As String
                Dim hookupType As String

                ' The text up to the first space names the document this one belongs to, and that
                ' document's type and number choose the collection.
                hookupName = Trim(Left(nameFile, InStr(1, nameFile, " ", CompareMethod.Text)))
                hookupType = EclipseShared.SharedStuff.GetDocType(hookupName)

                If hookupType = "BillSenate" Then
                    coll = "SB"
                ElseIf hookupType = "BillHouse" Then
                    coll = "HB"
                ElseIf hookupType = "ResoSenate" Then
                    coll = "SR"
                ElseIf hookupType = "ResoHouse" Then
                    coll = "HR"
                ElseIf hookupType = "ConcResoHouse" Then
                    coll = "HCR"
                ElseIf hookupType = "ConcResoSenate" Then
                    coll = "SCR"
                ElseIf hookupType = "GovernorsMessage" OrElse hookupType = "JudiciaryCommunication" OrElse hookupType = "MiscCommunication" OrElse hookupType = "DepartmentalCommunication" Then
                    coll = "GM"
                Else
                    Throw New InfoSystemException("EclipseVault.GetDocushareCollectionNum: can't get selectQuery for " & nameFile)
                End If

                ' these are handled differently than Bills - though their filenames
                ' contain the bill numbers, they aren't filed according to  those numbers
                ' rather, they're filed in collections according to thei actual numbers.
                docNum = EclipseShared.SharedStuff.GetDocNum(hookupName)
                ' Same fifty-number blocks as above, but using the related document's number.
                rangeBegin = docNum - 1 - ((docNum - 1) Mod 50) + 1
                rangeEnd = rangeBegin + 49

                ' Governor's messages and the communication types all share one collection
                ' regardless of number.
                If coll = "GM" Then
                    selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Gms and JCs'"
                Else
                    selectQuery = "SELECT HandleNum FROM Table_DocushareCollection WHERE Title='" & coll & Format(rangeBegin, "0000") & "-" & Format(rangeEnd, "0000") & "'"
                End If

            Case "OrderOfTheDayHouse"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='House Order of the Day'"
            Case "OrderOfTheDaySenate"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Senate Order of the Day'"
            Case "ReferralSheetHouse"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='House Referral Sheets'"
            Case "JudiciaryCommunication", "GovernorsMessage", "DepartmentalCommunication", "MiscCommunication"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Gms and JCs'"
            Case "HearingNoticeOther"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Other Meeting Notices'"
            Case "HearingNoticeHouse"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='House Hearing Notice'"
            Case "HearingNoticeSenate"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Senate Hearing Notice'"
            Case "HearingNoticeConference"
                selectQuery = "SELECT HandleNum FROM Table_DocushareCollection where Title='Conference Hearing Notice'"
            Case Else

                Throw New InfoSystemException("EclipseVault.GetDocushareCollectionNum: not valid to be filed in Docushare - " & nameFile)
        End Select

        Dim collNum As String

        'get collection number from database
        con = New SqlClient.SqlConnection(EclipseShared.SharedStuff.TestReportsConnString)
        cmd = New SqlClient.SqlCommand(selectQuery, con)
        Try
            con.Open()
            rdr = cmd.ExecuteReader()
            ' Only the first row's HandleNum is used. Any exception in this block, including the
            ' no-row case, reaches the caller as the general lookup error for nameFile.
            If Not rdr.Read Then
                rdr.Close()
                Throw New InfoSystemException("EclipseVault.GetDocushareCollectionNum: no Docushare collection number found for query: " & selectQuery)
            Else
                collNum = rdr.Item("HandleNum").ToString
            End If
            rdr.Close()
        Catch ex As Exception
            Throw New InfoSystemException("EclipseVault.GetDocushareCollectionNum: error getting Docushare collection number for " & nameFile)
        Finally
            ' The connection is closed and disposed whether or not the lookup succeeded.
            con.Close()
            cmd.Dispose()
            con.Dispose()
        End Try

        Return collNum

    End Function

#End Region

End Class
