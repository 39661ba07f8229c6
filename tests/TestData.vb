Imports System.Data.SqlClient
Imports EclipseShared
Imports Xunit

' The tests share one database and one set of folders, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Data the tests write, through the program's own connection (the SQL Server stand-in), and the
''' folders the settings name.
''' </summary>
Public Module TestData

    ''' <summary>Runs one statement with @p0, @p1, ... and returns its first value.</summary>
    Public Function Exec(ByVal sql As String, ByVal ParamArray values() As Object) As Object
        Using cn As New SqlConnection(SharedStuff.TestClerksConnString)
            Dim cmd As New SqlCommand(sql, cn)
            For i As Integer = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, values(i))
            Next
            cn.Open()
            Return cmd.ExecuteScalar()
        End Using
    End Function

    ''' <summary>Empties every table and makes the folders anew, empty.</summary>
    Public Sub Clean()
        Exec("TRUNCATE Table_Measure, table_legislators, Table_HearingNotice, Table_LegislativeDay, " &
             "Table_DocushareCollection, Table_SDailyFA, Table_Broadcast, Table_WebUser CASCADE")
        Dim root As String = IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(SharedStuff.TempCopyArea))
        If IO.Directory.Exists(root) Then IO.Directory.Delete(root, True)
        For Each folder As String In {SharedStuff.TempCopyArea, Setting("DocuShareStore"), Setting("BillInfoPath"),
                                       Setting("DailyCdPath"), Setting("DraftingPath")}
            IO.Directory.CreateDirectory(folder)
        Next
        For Each web As String In {SharedStuff.Web1Path, SharedStuff.Web2Path}
            For Each folder As String In {"bills", "CommReports", "hearingnotices", "ActionSheets", "OrderOfTheDay",
                                           "Referrals", "Attendance", "FloorActions", "testimony", "rss"}
                IO.Directory.CreateDirectory(web & "session2009/" & folder)
            Next
        Next
    End Sub

    Public Function Setting(ByVal key As String) As String
        Return Configuration.ConfigurationManager.AppSettings(key)
    End Function

    ''' <summary>A measure with one status line per text given; returns its p_key.</summary>
    Public Function AddMeasure(ByVal type As String, ByVal number As Integer, ByVal title As String,
                               ByVal ParamArray statusLines() As String) As Integer
        Dim key As Integer = CInt(Exec("INSERT INTO Table_Measure (type, number, measure_title, report_title, description) " &
                                       "VALUES (@p0, @p1, @p2, @p3, @p4) RETURNING p_key",
                                       type, number, title, title & " report", title & " description"))
        For i As Integer = 0 To statusLines.Length - 1
            Exec("INSERT INTO table_Status (p_key, type, number, sortorder, status_date, status_text, entered_by) " &
                 "VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)",
                 key, type, number, i + 1, New Date(2026, 1, 20 + i), statusLines(i), If(i Mod 2 = 0, "S", "H"))
        Next
        Return key
    End Function

End Module
