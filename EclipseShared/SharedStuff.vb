' Shared enumerations, configuration values and file-name helpers for the document system.
' SharedStuff reads connection strings and paths from application settings and fills DataSets from
' the reports database. GetDocNum relies on GetDocType to classify a file name before it strips
' the prefix, any hyphen or word suffix and the extension to leave the number. GetDocType calls
' ValidStart, which uses StartsWithInteger, to check testimony names. UserChamber is shared state
' that GetDocType reads for hearing notices, and errors are raised as InfoSystemException.
Imports System.Data.SqlClient


Public Enum AdvConsRptType As Integer
    ReferredTo
    RecommittedTo
    CurrentlyIn
    All
End Enum

Public Enum CommRptListType As Integer
    Standing
    Conference
End Enum

Public Enum CommRptType As Integer
    HSCR
    SSCR
    CCR
    SPCR
End Enum

Public Enum Chamber
    House
    Senate
    Both
    None
End Enum

Public Enum CommReportRptType As Integer
    ReferredTo
    RecommittedTo
    CurrentlyIn
    ReportedFrom
    InOrWasIn
    FirstLateral
    SecondLateral
    FirstDecking
    SecondDecking
End Enum

Public Enum GMType As Integer
    None
    AdvCons
    RptToLeg
    IntentVeto
    Veto
    Act
    Fiscal
    Misc
End Enum

Public Enum GovAction As Integer
    NoActionYet
    Vetoed
    Signed
    LawWOSig
    Other
    VetoOverride
End Enum

Public Enum IntroRptType As Integer
    PriCoBR
    PriCo
    Pri
    Co
    FirstPri
    PriBR
    CoBR
    BRPriBRCo
    All
End Enum

Public Enum IntroType As Integer
    Primary
    CoSponsor
    PrimaryBR
    CoSponsorBR
End Enum

Public Enum LegDocType As Integer
    Bill
    Reso
    ConcReso
    HearingNotice
    CommRpt
    Testimony
    OrderOfTheDay
    ReferralSheet
    ActionSheet
    FloorAction
    Attendance
    SplCommRpt
    ProposedDraft
    GM
    JC
    MC
    DC
    FloorAmendment
    InfoBriefing
    ConferenceNotice
End Enum

''' <summary>
''' Unlike the other enumerations here, which start at 0, these members carry explicit values 1 to
''' 3.
''' </summary>
Public Enum NoticeRptType As Integer
    Website = 1
    InConfReferredTo = 2
    InConfForLegislator = 3
End Enum

Public Enum RptTimeframe As Integer
    Session
    All
End Enum

Public Enum Timeframe As Integer
    Future
    Past
    Today
    CustomDate
End Enum

Public Class SharedStuff

    ''' <summary>
    ''' GetDocType reads this to tell house from senate hearing notices, so it must be set to "H" or
    ''' "S" before such names are classified; any other value makes them "NotValidFile".
    ''' </summary>
    Public Shared UserChamber As String

    ''' <summary>
    ''' The same ten prefixes appear in the split pattern of TypeSplit and NumberSplit and in the
    ''' prefix checks of ValidStart.
    ''' </summary>
    Public Shared BillTypes As String() = {"HB", "HR", "HCR", "SB", "SR", "SCR", "GM", "JC", "DC", "MC"}


    ''' <summary>
    ''' These values are read from AppSettings when the class is first used; a missing key leaves
    ''' the field Nothing.
    ''' </summary>
    Public Shared WebConnString As String = Configuration.ConfigurationManager.AppSettings("WebConnString")
    Public Shared TestReportsConnString As String = Configuration.ConfigurationManager.AppSettings("TestReportsConnString")
    Public Shared TestClerksConnString As String = Configuration.ConfigurationManager.AppSettings("TestClerksConnString")

    Public Shared ReportsConnString As String = Configuration.ConfigurationManager.AppSettings("ReportsConnString")
    Public Shared ClerksConnString As String = Configuration.ConfigurationManager.AppSettings("ClerksConnString")

    Public Shared TempCopyArea As String = Configuration.ConfigurationManager.AppSettings("TempCopyArea")
    Public Shared WebsiteLink As String = "http://www.legislature.example/"
    Public Shared StatusLink As String = "lists/getstatus2.asp?billno="
    Public Shared SessionLink As String = "session2009/"
    Public Shared HearingLink As String = "hearingnotices/"
    Public Shared Web2Path As String = Configuration.ConfigurationManager.AppSettings("Web2Path")
    Public Shared Web1Path As String = Configuration.ConfigurationManager.AppSettings("Web1Path")
    Public Shared SessionPath As String = "session2009\"
    Public Shared RssPath As String = "rss\"

    Public Shared BroadcastLink As String = "site1/info/bcast/bcast.asp"

    'daily floor action
    Public Shared SenFloorActionLink As String = "site1/senate/DailyFloor.asp"

    Public Shared _wdFormatFilteredHTML As Object = 10

    ''' <summary>
    ''' Runs the caller's command against the reports database and returns a new DataSet whose
    ''' results sit in a table named tableName. The command's own Connection is replaced by a new
    ''' connection, which is closed in Finally whether the fill succeeds or fails.
    ''' </summary>
    Public Shared Function FillDataSet(ByVal cmd As SqlCommand, ByVal tableName As String) As DataSet

        Dim conn As SqlConnection = New SqlConnection(ReportsConnString)
        cmd.Connection = conn
        Dim da As New SqlDataAdapter(cmd)
        Dim ds As New DataSet

        ' An error reaches the caller as an InfoSystemException that names the table.
        Try
            conn.Open()
            da.Fill(ds, tableName)
        Catch ex As Exception
            Throw New InfoSystemException("SharedStuff.FillDataSet: error filling " & tableName & ". " & ex.Message, ex)
        Finally
            conn.Close()
        End Try

        Return ds

    End Function

    ''' <summary>
    ''' Regex.Split keeps captured text, so "HB123" splits into {"", "HB", "123"} and element 1 is
    ''' the type prefix. A name with no listed prefix splits into one element, and indexing element
    ''' 1 raises IndexOutOfRangeException.
    ''' </summary>
    Public Shared Function TypeSplit(ByRef measure As String) As String
        Dim components() As String

        components = Text.RegularExpressions.Regex.Split(measure, "(HB)|(HR)|(HCR)|(SB)|(SR)|(SCR)|(GM)|(JC)|(MC)|(DC)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return components(1)
    End Function

    ''' <summary>
    ''' Uses the same split as TypeSplit and returns element 2, the text after the prefix, so
    ''' "SCR45" gives "45". HB and HR are tried before HCR, but neither matches "HCR", so HCR still
    ''' splits correctly.
    ''' </summary>
    Public Shared Function NumberSplit(ByRef measure As String) As String

        Dim components() As String

        components = Text.RegularExpressions.Regex.Split(measure, "(HB)|(HR)|(HCR)|(SB)|(SR)|(SCR)|(GM)|(JC)|(MC)|(DC)", Text.RegularExpressions.RegexOptions.IgnoreCase)
        Return components(2)
    End Function

    ''' <summary>
    ''' Maps a file name to a document-type string, or to "NotValidFile" when no pattern matches.
    ''' The If chain is checked in order and the first match wins.
    ''' </summary>
    Public Shared Function GetDocType(ByVal DocName As String) As String

        Dim strReturn As String
        Dim strName As String

        ' Like compares case-sensitively by default, so the name is uppercased before any pattern
        ' is tested.
        strName = UCase(DocName)

        ' Tests that search anywhere in the name come before the prefix tests. For example, "SB12
        ' SFA3" becomes "SenFloorAmendment", not "BillSenate".
        If strName Like "*SSCR*" Then
            strReturn = "StandingCommitteeReportSenate"
        ElseIf strName Like "*HSCR*" Then
            strReturn = "StandingCommitteeReportHouse"
        ElseIf strName Like "*CCR*" Then
            strReturn = "ConferenceCommitteeReport"
        ElseIf strName Like "*PROPOSED*" Then
            strReturn = "ProposedDraft"
        ElseIf strName Like "*SFA*" Then
            strReturn = "SenFloorAmendment"
        ElseIf strName Like "*HFA*" Then
            strReturn = "HseFloorAmendment"
        ElseIf strName Like "*SPCR*" Then
            strReturn = "SpecialCommitteeReport"
        ElseIf strName Like "*SAS*" Then
            strReturn = "ActionSheetSenate"
        ElseIf strName Like "*HAS*" Then
            strReturn = "ActionSheetHouse"
        ElseIf strName Like "*HSEDAILYATTEND*" Then
            strReturn = "AttendanceHouse"
        ElseIf strName Like "HOD*" Then
            strReturn = "OrderOfTheDayHouse"
        ElseIf strName Like "SOD*" Then
            strReturn = "OrderOfTheDaySenate"
        ElseIf strName Like "HREF*" Then
            strReturn = "ReferralSheetHouse"
        ElseIf strName Like "SREF*" Then
            strReturn = "ReferralSheetSenate"
        ElseIf strName Like "*FLOORACTION*" Then
            strReturn = "FloorActionSenate"
        ElseIf strName Like "*TESTIMONY*" Then
            ' A testimony name must start with INFO or with a measure prefix and number, such as
            ' "SB1234 TESTIMONY.DOC"; otherwise the error string is returned instead of a type.
            If strName Like "INFO*" Or ValidStart(strName) Then
                strReturn = "Testimony"
            Else
                strReturn = "Invalid testimony name"
            End If
        ElseIf strName Like "SB*" Then
            strReturn = "BillSenate"
        ElseIf strName Like "HB*" Then
            strReturn = "BillHouse"
        ElseIf strName Like "SR*" Then
            strReturn = "ResoSenate"
        ElseIf strName Like "HR*" Then
            strReturn = "ResoHouse"
        ElseIf strName Like "SCR*" Then
            strReturn = "ConcResoSenate"
        ElseIf strName Like "HCR*" Then
            strReturn = "ConcResoHouse"
        ElseIf strName Like "GM*" Then
            strReturn = "GovernorsMessage"
        ElseIf strName Like "JC*" Then
            strReturn = "JudiciaryCommunication"
        ElseIf strName Like "MC*" Then
            strReturn = "MiscCommunication"
        ElseIf strName Like "DC*" Then
            strReturn = "DepartmentalCommunication"
        ElseIf strName Like "SEN-HSE*" Then
            strReturn = "HearingNoticeOther"
        ElseIf strName Like "CONF*" Then
            strReturn = "HearingNoticeConference"
        ElseIf strName Like "HEARING*" And UserChamber = "H" Then
            strReturn = "HearingNoticeHouse"
        ElseIf strName Like "HEARING*" And UserChamber = "S" Then
            strReturn = "HearingNoticeSenate"
        Else
            strReturn = "NotValidFile"
        End If

        Return strReturn

    End Function

    ''' <summary>
    ''' Returns the number part of a document file name as a string. Names whose type is not handled
    ''' here throw InfoSystemException.
    ''' </summary>
    Public Shared Function GetDocNum(ByVal FileName As String) As String
        Dim intNumberCharsInPrefix As Integer
        Dim strDocType As String
        Dim strFileNoExt As String
        Dim i As Integer
        Dim strName As String

        ' Underscores become spaces, so "SB_1234" and "SB 1234" are parsed the same way.
        strFileNoExt = Replace(UCase(FileName), "_", " ")

        'get rid of file extension (".doc" assumed)
        If Right(strFileNoExt, 4) = ".DOC" Then
            strFileNoExt = Left(strFileNoExt, Len(strFileNoExt) - 4)
        End If

        'get document type: SCR69 -> "ConcResoSenate"
        strDocType = GetDocType(FileName)

        Select Case strDocType
            Case "StandingCommitteeReportHouse", "StandingCommitteeReportSenate", "ConferenceCommitteeReport", "SpecialCommitteeReport" ' These are the files with number like SSCR4109-1415R.doc
                ' Get rid of stuff in the number including the hyphen-suffix, such as SSCR4109-1415R.doc -> SSCR4109. #488
                If (InStr(strFileNoExt, "-") > 0) Then
                    ' Example: "SSCR4109-1415R" is cut to "SSCR4109".
                    strFileNoExt = Left(strFileNoExt, InStr(strFileNoExt, "-") - 1)
                End If

                Select Case strDocType
                    Case "StandingCommitteeReportHouse"
                        ' Keeps the characters after the report prefix. For "SSCR4109", the prefix
                        ' is found at 1, length 8 - 1 - 3 = 4 leaves "4109"; the CCR case
                        ' subtracts 2 because its prefix is one character shorter.
                        Return Right(strFileNoExt, Len(strFileNoExt) - InStr(strFileNoExt, "HSCR") - 3)
                    Case "StandingCommitteeReportSenate"
                        Return Right(strFileNoExt, Len(strFileNoExt) - InStr(strFileNoExt, "SSCR") - 3)
                    Case "ConferenceCommitteeReport"
                        Return Right(strFileNoExt, Len(strFileNoExt) - InStr(strFileNoExt, "CCR") - 2)
                    Case "SpecialCommitteeReport"
                        Return Right(strFileNoExt, Len(strFileNoExt) - InStr(strFileNoExt, "SPCR") - 3)
                    Case Else
                        Return "FileVault.GetDocNum: error getting document number from " & FileName
                End Select
            Case "SenFloorAmendment", "HseFloorAmendment", "ProposedDraft"
                ' Get rid of the text after the first space to get rid of the FA number.
                strName = Trim(Left(strFileNoExt, InStr(1, strFileNoExt, " ", CompareMethod.Text)))
                ' The recursive call parses the remaining measure name as a bill or resolution, so
                ' "SB123" yields "123".
                Return (GetDocNum(strName))
            Case "BillHouse", "BillSenate", "ResoHouse", "ResoSenate", _
                 "GovernorsMessage", "JudiciaryCommunication", "MiscCommunication", "DepartmentalCommunication", _
                 "ConcResoHouse", "ConcResoSenate"
                ' These are the files where we take everything to the right of the prefix as number
                ' e.g. HB1.doc -> 1
                If strDocType = "ConcResoHouse" Or strDocType = "ConcResoSenate" Then
                    ' HCR and SCR prefixes have three letters; every other type in this Case has
                    ' two.
                    intNumberCharsInPrefix = 3
                Else
                    intNumberCharsInPrefix = 2
                End If

                ' Some files have words after the number... let's deal with them.  #558
                ' e.g., HB1.doc -> HB1, HCR1 FD.doc -> HCR1, SCR123 FINAL RVS.doc -> SCR123
                ' A separator right after the prefix (SB_1234) is dropped first.
                If Mid(strFileNoExt, intNumberCharsInPrefix + 1, 1) = " " Then strFileNoExt = Left(strFileNoExt, intNumberCharsInPrefix) & Mid(strFileNoExt, intNumberCharsInPrefix + 2)
                i = InStr(1, strFileNoExt, " ", CompareMethod.Text)

                If i > 0 Then
                    strName = Trim(Left(strFileNoExt, InStr(1, strFileNoExt, " ", CompareMethod.Text)))
                Else
                    strName = strFileNoExt
                End If

                ' Example: "HCR1 FD" becomes "HCR1" above, and Right(4 - 3) leaves "1".
                Return Right(strName, Len(strName) - intNumberCharsInPrefix)

            Case Else
                Throw New InfoSystemException("GetDocNum: Invalid document name: " & FileName)
        End Select
    End Function

    ''' <summary>
    ''' True when the name is a known measure prefix followed by text that StartsWithInteger
    ''' accepts. The two-letter prefixes are checked first, and SCR and HCR fall through to the
    ''' three-letter check.
    ''' </summary>
    Public Shared Function ValidStart(ByVal fileName As String) As Boolean

        'see if filename consists of a prefix followed by a number (optionally having an underline to separate them)
        'SB1234 or SB_1234
        Dim fileWONum As String
        Dim strName As String
        Dim FirstTwo As String
        Dim FirstThree As String

        strName = UCase(fileName)

        FirstTwo = Left(strName, 2)

        Select Case FirstTwo

            Case "SB", "SR", "HB", "HR", "GM", "JC", "MC", "DC"
                ' Example: "SB1234 TESTIMONY.DOC" passes "1234 TESTIMONY.DOC" on.
                fileWONum = Right(strName, Len(strName) - 2)
                Return StartsWithInteger(fileWONum)

            Case Else
                FirstThree = Left(strName, 3)

                Select Case FirstThree

                    Case "SCR", "HCR"
                        fileWONum = Right(strName, Len(strName) - 3)
                        Return StartsWithInteger(fileWONum)

                    Case Else
                        ' Assigning to the function name returns False for any name without a
                        ' listed prefix.
                        ValidStart = False

                End Select
        End Select

    End Function

    ''' <summary>
    ''' Cuts the text at the first separator and accepts it only if what is left converts to an
    ''' Integer. The separator is a space for .DOC names and an underscore otherwise; with no
    ''' separator, the last four characters are dropped as an extension.
    ''' </summary>
    Private Shared Function StartsWithInteger(ByVal inputFilename As String) As Boolean
        Dim strName As String
        Dim charSplit As String
        Dim intIndex As Integer
        Dim nTest As Integer

        strName = UCase(inputFilename)

        ' Inputs shorter than four characters are rejected outright. For example, "1" left over
        ' from "SB1" returns False.
        If (Len(strName) < 4) Then
            Return False
        End If

        ' if file has extension .DOC, split on " " else split on "_"
        If Right(strName, 4) = ".DOC" Then
            charSplit = " "
        Else
            charSplit = "_"
        End If

        ' Examples: "1234 TESTIMONY.DOC" cuts at the space to "1234", and "1234_TESTIMONY" cuts at
        ' the underscore to "1234".
        intIndex = InStr(strName, charSplit, CompareMethod.Text)
        If intIndex > 0 Then
            strName = Left(strName, intIndex - 1)
        Else
            strName = Left(strName, Len(strName) - 4)
        End If

        ' we have just a number now if it's a valid file format
        Try
            ' The conversion throws on non-numeric or out-of-range text, and the Catch turns that
            ' into False.
            nTest = CType(strName, Integer)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class

''' <summary>
''' Application-level exception used by FillDataSet and GetDocNum; the two-argument constructor
''' keeps the original error as InnerException.
''' </summary>
Public Class InfoSystemException
    Inherits ApplicationException

    Public Sub New()

    End Sub
    Public Sub New(ByVal message As String)
        MyBase.New(message)
    End Sub

    Public Sub New(ByVal message As String, ByVal inner As Exception)
        MyBase.New(message, inner)
    End Sub

End Class
