' Builds and runs committee-report queries from filter settings held in fields. Generate turns the
' report type, chamber, measure-type flags and timeframe into an AND-joined WHERE clause over
' Table_CommRpt, builds RptTitle alongside, and fills a DataSet table named CommitteeReports.
' RptNumToMeasureId combines type, chamber and RptNumber to look up a single p_key with a scalar
' query. Both throw InfoSystemException when the report type is neither Standing nor Conference,
' so the properties must be set before either call.
Imports System.Data.SqlClient
Imports EclipseShared
Imports EclipseShared.SharedStuff


Public Class RptCommRptList
    Dim _rptChamber As Chamber
    Dim _rptOnAdvCons As Boolean
    Dim _rptOnBills As Boolean
    Dim _rptOnConcResos As Boolean
    Dim _rptOnResos As Boolean
    Dim _rptTimeframe As RptTimeframe
    Dim _rptType As CommRptListType
    ''' <summary>
    ''' Written only by Generate, which reassigns it at the start of each call and then appends
    ''' phrases, so RptTitle has no value until Generate runs.
    ''' </summary>
    Dim _rptTitle As String
    ''' <summary>
    ''' Read only by RptNumToMeasureId, which treats 0 as unset.
    ''' </summary>
    Dim _rptNumber As Integer

    Public Property RptNumber() As Integer
        Get
            Return _rptNumber
        End Get
        Set(ByVal Value As Integer)
            _rptNumber = Value
        End Set
    End Property
    Public Property RptChamber() As Chamber
        Get
            Return _rptChamber
        End Get
        Set(ByVal Value As Chamber)
            _rptChamber = Value
        End Set
    End Property
    Public Property RptOnAdvCons() As Boolean
        Get
            Return _rptOnAdvCons
        End Get
        Set(ByVal Value As Boolean)
            _rptOnAdvCons = Value
        End Set
    End Property
    Public Property RptOnBills() As Boolean
        Get
            Return _rptOnBills
        End Get
        Set(ByVal Value As Boolean)
            _rptOnBills = Value
        End Set
    End Property
    Public Property RptOnConcResos() As Boolean
        Get
            Return _rptOnConcResos
        End Get
        Set(ByVal Value As Boolean)
            _rptOnConcResos = Value
        End Set
    End Property
    Public Property RptOnResos() As Boolean
        Get
            Return _rptOnResos
        End Get
        Set(ByVal Value As Boolean)
            _rptOnResos = Value
        End Set
    End Property
    Public Property RptTimeframe() As RptTimeframe
        Get
            Return _rptTimeframe
        End Get
        Set(ByVal Value As RptTimeframe)
            _rptTimeframe = Value
        End Set
    End Property
    Public Property RptType() As CommRptListType
        Get
            Return _rptType
        End Get
        Set(ByVal Value As CommRptListType)
            _rptType = Value
        End Set
    End Property

    Public ReadOnly Property RptTitle() As String
        Get
            Return _rptTitle
        End Get
    End Property
    Public Function Generate() As DataSet
        Dim cmd As SqlCommand
        Dim sql As String
        Dim restrictions As New ArrayList
        Dim sqlRestriction As String
        Dim restrictString As String = ""
        Dim tempStr As String
        Dim tempRes As New ArrayList
        Dim item As String
        sqlRestriction = ""

        ' Assigning rather than appending the title clears any title left by an earlier call.
        ' Conference also sets the chamber to House, overwriting RptChamber for later calls, so
        ' Conference reports are always filtered to by_chamber 'H'.
        Select Case _rptType
            Case CommRptListType.Standing
                restrictions.Add("Table_CommRpt.confrpt = 0")
                _rptTitle = "Standing Committee Reports "
            Case CommRptListType.Conference
                restrictions.Add("Table_CommRpt.confrpt = 1")
                _rptChamber = Chamber.House
                _rptTitle = "Conference Committee Reports "
            Case Else
                Throw New InfoSystemException("RptCommRptList.Generate: RptType not set.")
        End Select
        ' Each enabled flag adds one type test and a title phrase; the tests are ORed later, so
        ' more flags widen the result, and with no flag set there is no measure-type filter.
        If _rptOnAdvCons = True Then
            tempRes.Add("type in ('GM', 'JC')")
            _rptTitle &= "for Advise and Consent "
        End If
        If _rptOnBills = True Then
            tempRes.Add("type in ('SB', 'HB')")
            _rptTitle &= "for Bills "
        End If
        If _rptOnConcResos = True Then
            tempRes.Add("type in ('SCR', 'HCR')")
            _rptTitle &= "for Concurrent Resolutions "
        End If
        If _rptOnResos = True Then
            tempRes.Add("type in ('SR', 'HR')")
            _rptTitle &= "for Resolutions "
        End If

        ' Senate and House add a by_chamber filter; Both, or any other value, leaves chamber
        ' unfiltered. For Conference the House case adds the filter but no chamber phrase to the
        ' title.
        Select Case _rptChamber
            Case Chamber.Senate
                restrictions.Add("Table_CommRpt.by_chamber = 'S'")
                _rptTitle &= "filed by the Senate"
            Case Chamber.House
                restrictions.Add("Table_CommRpt.by_chamber = 'H'")
                If _rptType <> CommRptListType.Conference Then _rptTitle &= "filed by the House"
            Case Chamber.Both
        End Select

        ' Trimming 3 characters removes "OR " and leaves a trailing space: Bills plus Resolutions
        ' give "(type in ('SB', 'HB') OR type in ('SR', 'HR') )".
        If tempRes.Count > 0 Then
            For Each tempStr In tempRes
                restrictString &= tempStr & " OR "
            Next
            restrictString = Left(restrictString, Len(restrictString) - 3)
            restrictions.Add("(" & restrictString & ")")
        End If
        ' The confrpt test is always present, so a WHERE clause is always built. Standing, Senate
        ' and Bills give " WHERE Table_CommRpt.confrpt = 0 AND Table_CommRpt.by_chamber = 'S' AND
        ' (type in ('SB', 'HB') )".
        If restrictions.Count > 0 Then
            For Each item In restrictions
                sqlRestriction &= item & " AND "
            Next
            sqlRestriction = " WHERE " & Left(sqlRestriction, Len(sqlRestriction) - 4)
        End If

        ' Session joins vw_Activemeasure and All joins vw_measure; otherwise the queries match.
        ' Any other timeframe throws after the title has already been rebuilt.
        Select Case _rptTimeframe
            Case RptTimeframe.Session
                sql = "SELECT Table_CommRpt.rpt_no, vw_Activemeasure.*, dbo.stdcomm_filename(table_commrpt.commrpt_key) as stdcomm_filename, " & _
                        "table_commrpt.conf_draftcomm,table_commrpt.hse_draftcomm, table_commrpt.sen_draftcomm " & _
                        "FROM Table_CommRpt JOIN vw_Activemeasure ON vw_Activemeasure.p_key = Table_CommRpt.p_key " & sqlRestriction
            Case RptTimeframe.All
                sql = "SELECT Table_CommRpt.rpt_no, vw_measure.*, dbo.stdcomm_filename(table_commrpt.commrpt_key) as stdcomm_filename, " & _
                        "table_commrpt.conf_draftcomm,table_commrpt.hse_draftcomm, table_commrpt.sen_draftcomm " & _
                        "FROM Table_CommRpt JOIN vw_measure ON vw_measure.p_key = Table_CommRpt.p_key " & sqlRestriction
            Case Else
                Throw New InfoSystemException("RptCommRptList.Generate: RptTimeframe not set.")
        End Select

        ' The command has no parameters, since every filter value above is a literal.
        cmd = New SqlCommand(sql)
        Return FillDataSet(cmd, "CommitteeReports")
    End Function
    Public Function RptNumToMeasureId() As Integer
        Dim restrictions As New ArrayList
        Dim item As String
        Dim sqlRestriction As String = ""
        Select Case _rptType
            Case CommRptListType.Conference
                restrictions.Add("Table_CommRpt.confrpt=1")
            Case CommRptListType.Standing
                restrictions.Add("Table_CommRpt.confrpt=0")
            Case Else
                Throw New InfoSystemException("RptCommRptList.RptNumToMeasureId: RptType not set.")
        End Select
        Select Case _rptChamber
            Case Chamber.House
                restrictions.Add("Table_CommRpt.by_chamber='H'")
            Case Chamber.Senate
                restrictions.Add("Table_CommRpt.by_chamber='S'")
            Case Chamber.Both, Chamber.None
            Case Else
                Throw New InfoSystemException("RptCommRptList.RptNumToMeasureId: RptChamber not set.")
        End Select
        ' Comparing an Integer to Nothing tests for 0, so report number 0 is rejected.
        If _rptNumber = Nothing Then Throw New InfoSystemException("RptCommRptList.RptNumToMeasureId: RptNumber not set.")
        restrictions.Add("Table_CommRpt.rpt_no=" & _rptNumber.ToString)
        For Each item In restrictions
            sqlRestriction &= item & " AND "
        Next
        sqlRestriction = " WHERE " & Left(sqlRestriction, Len(sqlRestriction) - 4)
        Dim sql As String = "SELECT p_key FROM Table_CommRpt" & sqlRestriction
        Dim dbConnection As New SqlConnection(ReportsConnString)
        Dim dbCommand As New SqlCommand(sql, dbConnection)
        Dim pkey As Integer

        Try
            dbConnection.Open()
            ' With no matching row ExecuteScalar returns Nothing, which CInt turns into 0 and
            ' which is reported as p_key = 0; if several rows match, only the first key is
            ' returned.
            pkey = CInt(dbCommand.ExecuteScalar())
            If pkey = Nothing Then
                Throw New InfoSystemException("RptCommRptList.RptNumToMeasureId: p_key = 0")
            End If
        Catch ex As InfoSystemException
            Throw ex
        Catch ex As Exception
            Throw New InfoSystemException("RptCommRptList.RptNumToMeasureId: error with sql: " & ex.Message)
        Finally
            dbConnection.Close()
        End Try

        Return pkey
    End Function
End Class
