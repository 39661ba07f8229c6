' Looks up the status lines of one measure in table_Status. A caller sets either BillType and
' Number or MeasureID, then calls GetStatus; type and number take priority when both are present.
' GetStatus first reads one row to confirm a match and to refresh all three identifying fields. It
' then builds a second command with the same SQL and parameters and returns FillDataSet's result
' for it, ordered by sortorder. GetStatus does not use Code, SortOrder, StatusDate, StatusID or
' StatusText.
Imports System.Data.SqlClient
Imports EclipseShared
Imports EclipseShared.SharedStuff

Public Class StatusObj

    ''' <summary>
    ''' The connection string is captured from ReportsConnString when the object is created. Only
    ''' the probe query in GetStatus opens a connection with it.
    ''' </summary>
    Private _sqlConnString As String = ReportsConnString
    Dim _code As Integer
    Dim _sortOrder As Integer
    Dim _measureID As Integer
    Dim _statusDate As Date
    Dim _statusID As Integer
    Dim _statusText As String
    Dim _billType As String
    Dim _number As Integer

    Property Code() As Integer
        Get
            Return _code
        End Get
        Set(ByVal Value As Integer)
            _code = Value
        End Set
    End Property

    Property SortOrder() As Integer
        Get
            Return _sortOrder
        End Get
        Set(ByVal Value As Integer)
            _sortOrder = Value
        End Set
    End Property

    Property MeasureID() As Integer
        Get
            Return _measureID
        End Get
        Set(ByVal Value As Integer)
            _measureID = Value
        End Set
    End Property

    Property StatusDate() As Date
        Get
            Return _statusDate
        End Get
        Set(ByVal Value As Date)
            _statusDate = Value
        End Set
    End Property

    Property StatusID() As Integer
        Get
            Return _statusID
        End Get
        Set(ByVal Value As Integer)
            _statusID = Value
        End Set
    End Property

    Property StatusText() As String
        Get
            Return _statusText
        End Get
        Set(ByVal Value As String)
            _statusText = Value
        End Set
    End Property

    Property BillType() As String
        Get
            Return _billType
        End Get
        Set(ByVal Value As String)
            ' The value is accepted only if it equals an entry in BillTypes. Otherwise the
            ' previous type is kept and an exception is thrown.
            Dim typeOK As Boolean = False
            Dim i As String
            For Each i In BillTypes
                If Value = i Then typeOK = True
            Next
            If typeOK Then _billType = Value Else Throw New InfoSystemException("StatusObj.BillType: invalid type.")
        End Set
    End Property

    Property Number() As Integer
        Get
            Return _number
        End Get
        Set(ByVal Value As Integer)
            _number = Value
        End Set
    End Property

    Function GetStatus() As DataSet
        Dim cmd As SqlCommand
        Dim conn As SqlConnection
        Dim sql As String
        Dim dr As SqlDataReader

        Dim whereClause As String
        Dim byTypeNumber As Boolean = False
        ' An unset BillType is Nothing, which VB string comparison treats as equal to "", so it
        ' fails this test. Example: a set BillType with Number 5 selects by type and number, while
        ' Number 0 with MeasureID 42 falls through to p_key.
        If _billType <> "" And _number <> 0 Then
            whereClause = "type=@type and number=@number"
            byTypeNumber = True
        ElseIf _measureID <> 0 Then
            whereClause = "p_key=@measureID"
        Else
            Throw New InfoSystemException("StatusObj.GetStatus: no type/number or measureId is set.")
        End If

        ' Only the fixed where clause text is concatenated into the SQL. The values themselves are
        ' bound as parameters by AddWhereParameters.
        sql = "SELECT * from table_Status WHERE " & whereClause & " ORDER BY sortorder"

        conn = New SqlConnection(_sqlConnString)
        cmd = New SqlCommand(sql, conn)
        AddWhereParameters(cmd, byTypeNumber)

        Try
            conn.Open()
            dr = cmd.ExecuteReader()
            ' An empty result raises an error, so the DataSet below is built only when at least
            ' one status row matches.
            If (Not dr.Read()) Then Throw New InfoSystemException("StatusObj.GetStatus: no line in table_status found for " & whereClause)
            ' The first row, which has the lowest sortorder, fills all three identifiers. A lookup
            ' by MeasureID therefore also yields BillType and Number, and the reverse.
            _billType = dr("type").ToString
            _number = dr("number")
            _measureID = dr("p_key")

        Catch ex As Exception
            Throw New InfoSystemException("StatusObj.GetStatus: error opening connection and running query.")

        Finally
            ' The probe connection and command are closed and disposed whether or not the read
            ' succeeded.
            conn.Close()
            cmd.Dispose()
            conn.Dispose()
        End Try

        'If found, regenerate a dataset with the status lines

        Dim sqlCmd As New SqlCommand(sql)
        ' The second command gets its own parameters, taken from fields now refreshed from the
        ' matched row, and FillDataSet runs it to return every status line.
        AddWhereParameters(sqlCmd, byTypeNumber)
        Return FillDataSet(sqlCmd, "Status")
    End Function

    ''' <summary>
    ''' Binds the parameters named in the where clause that GetStatus built. byTypeNumber must match
    ''' the clause chosen there, or the query would reference a parameter that was never added.
    ''' </summary>
    Private Sub AddWhereParameters(ByVal command As SqlCommand, ByVal byTypeNumber As Boolean)
        If byTypeNumber Then
            command.Parameters.AddWithValue("@type", _billType)
            command.Parameters.AddWithValue("@number", _number)
        Else
            command.Parameters.AddWithValue("@measureID", _measureID)
        End If
    End Sub

    Public Sub New()
    End Sub
End Class
