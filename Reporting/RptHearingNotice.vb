' Assembles a parameterized hearing-notice query from the filter properties and runs it through
' FillDataSet into a table named Hearings. Generate works in one pass over a single SqlCommand:
' each filter step appends a condition to a restrictions list, adds its parameter to the command
' and extends the heading, and only at the end are the conditions AND-joined and the SELECT for
' the report type chosen. The report type decides both which committee filter applies and which
' joins are available, so the filter steps and the SELECT text have to agree on table names.
Imports System.Data.SqlClient
Imports EclipseShared
Imports EclipseShared.SharedStuff



''' <summary>
''' Builds the hearing-notice query and a readable heading from the filter properties. Generate
''' rewrites ReportHeading on every call and sets RptType to Website if it was unset.
''' </summary>
Public Class RptHearingNotice
    Private _hearingDate As Date
    Private _legislator As String
    Private _timeRange As Timeframe
    Private _rptType As NoticeRptType
    ''' <summary>
    ''' Committee names; each becomes a substring (LIKE) match, and an empty list means no committee
    ''' filter.
    ''' </summary>
    Private _commNotices As New ArrayList
    ''' <summary>
    ''' A measure identifier passed whole to TypeSplit and NumberSplit; empty means all measures.
    ''' </summary>
    Private _measureNotices As String
    Private _reportHeading As String

    Public ReadOnly Property ReportHeading() As String
        Get
            Return _reportHeading
        End Get
    End Property
    Public Property MeasureNotices() As String
        Get
            Return _measureNotices
        End Get
        Set(ByVal Value As String)
            _measureNotices = Value
        End Set
    End Property
    Public Property CommNotice() As ArrayList
        Get
            Return _commNotices
        End Get
        Set(ByVal Value As ArrayList)
            _commNotices = Value
        End Set
    End Property
    Public Property RptType() As NoticeRptType
        Get
            Return _rptType
        End Get
        Set(ByVal Value As NoticeRptType)
            _rptType = Value
        End Set
    End Property
    Public Property TimeRange() As Timeframe
        Get
            Return _timeRange
        End Get
        Set(ByVal Value As Timeframe)
            _timeRange = Value
        End Set
    End Property
    Public Property Legislator() As String
        Get
            Return _legislator
        End Get
        Set(ByVal Value As String)
            _legislator = Value
        End Set
    End Property
    Public Property HearingDate() As Date
        Get
            Return _hearingDate
        End Get
        Set(ByVal Value As Date)
            _hearingDate = Value
        End Set
    End Property
    Public Function Generate() As DataSet
        Dim cmd As SqlCommand
        Dim sql As String
        Dim restrictions As ArrayList
        Dim sqlRestriction As String
        Dim item As String
        ' Shared by both committee loops so parameter names run @comm0, @comm1 and so on within
        ' one command.
        Dim commIndex As Integer = 0

        ' An unset type is treated as Website, so the heading and query below always have a concrete type.
        If _rptType = 0 Then
            _rptType = NoticeRptType.Website
        End If

        restrictions = New ArrayList
        cmd = New SqlCommand
        ' datediff(day, timedate, getdate()) is today's day minus the notice day, so a notice
        ' tomorrow gives -1 (Future), yesterday gives 1 (Past). Unset or other values behave like
        ' Future.
        Select Case _timeRange
            Case Timeframe.Future
                _reportHeading = "Hearing notices"
                restrictions.Add("(datediff(day, Table_HearingNotice.timedate, getdate()) <= 0)")
            Case Timeframe.Past
                _reportHeading = "Past hearing notices"
                restrictions.Add("(datediff(day, Table_HearingNotice.timedate, getdate()) > 0)")
            Case Timeframe.Today
                _reportHeading = "Today's hearing notices"
                restrictions.Add("(datediff(day, Table_HearingNotice.timedate, getdate()) = 0)")
            Case Timeframe.CustomDate
                ' IsDate on a Date value is true, so this branch runs even for a HearingDate that
                ' was never assigned, filtering on the default date.
                If IsDate(_hearingDate) Then
                    _reportHeading = _hearingDate.ToString("d") & " hearing notices"
                    restrictions.Add("datediff(day, table_hearingnotice.timedate, @hearingDate)=0")
                    cmd.Parameters.AddWithValue("@hearingDate", _hearingDate)
                Else
                    _reportHeading = "Hearing notices"
                End If

            Case Else
                _reportHeading = "Hearing notices"
                restrictions.Add("(datediff(day, Table_HearingNotice.timedate, getdate()) <= 0)")
        End Select

        ' In Visual Basic a Nothing string also equals "", so an unset measure lists all measures.
        If _measureNotices = "" Then
            _reportHeading &= " for all House and Senate measures"
        Else
            _reportHeading &= " for measure number " & _measureNotices
            ' Type and number go in as parameters, matched exactly against vw_Measure.type and
            ' number.
            restrictions.Add("vw_Measure.type=@measureType ")
            cmd.Parameters.AddWithValue("@measureType", TypeSplit(_measureNotices))
            restrictions.Add("number=@measureNumber")
            cmd.Parameters.AddWithValue("@measureNumber", NumberSplit(_measureNotices))
        End If

        ' InConfForLegislator falls through every branch below, so committees are ignored for that
        ' type.
        If _rptType = NoticeRptType.Website Then
            If _commNotices.Count = 0 Then
                _reportHeading &= " in all committees"
            Else
                _reportHeading &= " in "
                sqlRestriction = ""
                ' Committees ["Finance", "Rules"] give the heading "... in Finance, Rules" after
                ' trimming ", ", and "((... @comm0 ...) OR (... @comm1 ...) )" after trimming "OR
                ' ".
                For Each comm As String In _commNotices
                    _reportHeading += comm & ", "
                    sqlRestriction += "(Table_HearingItems.Comm LIKE '%' + @comm" & commIndex & " + '%') OR "
                    cmd.Parameters.AddWithValue("@comm" & commIndex, comm)
                    commIndex += 1
                Next
                _reportHeading = Left(_reportHeading, Len(_reportHeading) - 2)
                sqlRestriction = Left(sqlRestriction, Len(sqlRestriction) - 3)
                restrictions.Add("(" & sqlRestriction & ")")
            End If
        ElseIf _rptType = NoticeRptType.InConfReferredTo And _commNotices.Count = 0 Then
            ' An empty committee list leaves committees unfiltered, as for the website report.
            _reportHeading &= " referred to any committee"
            ' Restricts to notices flagged conf = 1, with or without a committee list.
            restrictions.Add("table_hearingnotice.conf = 1")
        ElseIf _rptType = NoticeRptType.InConfReferredTo Then
            _reportHeading &= " referred to "
            restrictions.Add("table_hearingnotice.conf = 1")
            sqlRestriction = ""
            For Each comm As String In _commNotices
                _reportHeading &= comm & ", "
                ' Matches measures whose referral text contains the committee and is flagged as
                ' the latest Senate or House referral, rather than the committee named on the
                ' hearing item.
                sqlRestriction &= "(Table_HearingItems.p_key in (select p_key from table_referral where ref like '%' + @comm" & commIndex & " + '%' and (latest_sref=1 or latest_href=1))) OR "
                cmd.Parameters.AddWithValue("@comm" & commIndex, comm)
                commIndex += 1
            Next
            _reportHeading = Left(_reportHeading, Len(_reportHeading) - 2)
            sqlRestriction = Left(sqlRestriction, Len(sqlRestriction) - 3)
            restrictions.Add("(" & sqlRestriction & ")")
        End If

        If _legislator <> "" Then
            _reportHeading &= " for " & _legislator
            ' distinct_name belongs to table_legislators, which only the InConfForLegislator
            ' SELECT joins. Supplying a legislator also forces conf = 1.
            restrictions.Add("table_legislators.distinct_name=@legislator")
            cmd.Parameters.AddWithValue("@legislator", _legislator)
            restrictions.Add("table_hearingnotice.conf=1")
        End If

        If restrictions.Count = 0 Then
            sqlRestriction = ""
        Else
            ' Deleted = 0 is added only when some restriction exists; trimming 4 characters leaves
            ' a trailing space that separates the clause from ORDER BY.
            sqlRestriction = " WHERE Table_HearingItems.Deleted=0 AND "
            For Each item In restrictions
                sqlRestriction &= item & " AND "
            Next
            sqlRestriction = Left(sqlRestriction, Len(sqlRestriction) - 4)
        End If

        sql = ""
        ' Website returns the hearing committee and draft columns; InConfForLegislator starts from
        ' Table_ConfComm and adds chair_member; InConfReferredTo starts from the hearing items.
        ' Each sorts by measure type, then number.
        Select Case _rptType
            Case NoticeRptType.Website
                sql = "Select vw_measure.*, Table_HearingNotice.timedate, Table_HearingNotice.room, Table_HearingItems.comm, " & _
                    "Table_HearingNotice.filename, Table_HearingItems.hse_drafthear, Table_HearingItems.sen_drafthear, Table_HearingItems.conf_drafthear " & _
                    "FROM Table_HearingItems JOIN Table_HearingNotice on Table_HearingItems.notice_key = Table_HearingNotice.notice_key " & _
                    "JOIN vw_Measure ON vw_Measure.p_key = Table_HearingItems.p_key" & sqlRestriction & "ORDER BY vw_measure.type, vw_measure.number"
            Case NoticeRptType.InConfForLegislator
                sql = "select vw_measure.*, table_hearingitems.p_key, table_hearingitems.hearitem_key, " & _
                        " table_hearingnotice.timedate, table_hearingnotice.room, table_hearingnotice.filename, Table_ConfComm.chair_member " & _
                        "from table_confcomm join table_legislators on table_legislators.leg_key = table_confcomm.leg_key " & _
                        "join table_hearingitems on table_hearingitems.p_key=table_confcomm.p_key " & _
                        "join table_hearingnotice on table_hearingnotice.notice_key = table_hearingitems.notice_key " & _
                        "join vw_measure on vw_measure.p_key = table_confcomm.p_key" & sqlRestriction & "ORDER BY vw_measure.type, vw_measure.number"
            Case NoticeRptType.InConfReferredTo
                sql = "select vw_measure.*, table_hearingitems.p_key, Table_HearingItems.comm, table_hearingitems.hearitem_key, " & _
                        "table_hearingnotice.timedate, table_hearingnotice.room, table_hearingnotice.filename from table_hearingitems " & _
                        "join vw_measure on vw_measure.p_key = table_hearingitems.p_key " & _
                        "join table_hearingnotice on table_hearingnotice.notice_key=table_hearingitems.notice_key" & sqlRestriction & "ORDER BY vw_measure.type, vw_measure.number"
            Case Else
                ' Only values outside the three known types reach here, since 0 was already
                ' replaced by Website.
                Throw New InfoSystemException("RptHearingNotice.Generate: invalid report type " & _rptType)
        End Select

        ' The text is set last, after every parameter it names has been added to cmd.
        cmd.CommandText = sql
        Return FillDataSet(cmd, "Hearings")
    End Function
End Class
