Imports System.Data.SqlClient
Imports EclipseShared
Imports LegislativeDocs
Imports Xunit

Public Class MeasureTests

    Public Sub New()
        TestData.Clean()
    End Sub

    <Fact>
    Public Sub FillDataSetFillsItsNamedTableOrThrows()
        TestData.AddMeasure("SB", 12, "Fish")
        ' The rows land in the table named by the second argument.
        Dim ds As DataSet = SharedStuff.FillDataSet(New SqlCommand("SELECT type, number FROM Table_Measure"), "Measures")
        Assert.Equal("SB", ds.Tables("Measures").Rows(0)("type"))
        Assert.Equal(12, ds.Tables("Measures").Rows(0)("number"))
        ' Invalid SQL surfaces as InfoSystemException rather than a SqlException.
        Assert.Throws(Of InfoSystemException)(Function() SharedStuff.FillDataSet(New SqlCommand("SELECT nothing FROM nowhere"), "Measures"))
    End Sub

    <Fact>
    Public Sub MeasureIsAddedFoundUpdatedAndDeleted()
        Dim measure As New JcMcDcObj With {.BillType = "JC", .Number = 3, .MeasureTitle = "Judges", .ReportTitle = "",
            .Description = "Appointing judges", .SSpecial = "", .HSpecial = "", .ActionTitle = ""}
        ' A successful add is expected to set MeasureID to the new positive key.
        Assert.True(measure.AddMeasure())
        Assert.True(measure.MeasureID > 0)
        ' A status row for the new key feeds StatusText and StatusDate on the object that is
        ' loaded next.
        TestData.Exec("INSERT INTO table_Status (p_key, type, number, sortorder, status_date, status_text, entered_by) " &
                      "VALUES (@p0, 'JC', 3, 1, @p1, 'Received', 'S')", measure.MeasureID, New Date(2026, 2, 3))

        ' Lookup by type and number loads the key, the title and the latest status.
        Dim found As New JcMcDcObj With {.BillType = "JC", .Number = 3}
        Assert.True(found.Exists())
        Assert.Equal(measure.MeasureID, found.MeasureID)
        Assert.Equal("Judges", found.MeasureTitle)
        Assert.Equal("Received", found.StatusText)
        Assert.Equal(New Date(2026, 2, 3), found.StatusDate)
        Assert.Equal("Appointing judges", found.GetInfo().Tables("Info").Rows(0)("description"))

        found.MeasureTitle = "Judges and clerks"
        Assert.True(found.UpdateMeasure())
        ' Lookup by key alone is the other path Exists takes.
        Dim again As New JcMcDcObj With {.MeasureID = measure.MeasureID}
        Assert.True(again.Exists())
        Assert.Equal("Judges and clerks", again.MeasureTitle)

        Assert.True(again.DeleteMeasure())
        Assert.False(New JcMcDcObj With {.BillType = "JC", .Number = 3}.Exists())
        ' Updating a deleted measure returns False rather than throwing.
        Assert.False(again.UpdateMeasure())

        ' Text left unset is stored as NULL.
        Dim bare As New JcMcDcObj With {.BillType = "JC", .Number = 4}
        Assert.True(bare.AddMeasure())
        Assert.True(bare.UpdateMeasure())
        Assert.Equal(DBNull.Value, bare.GetInfo().Tables("Info").Rows(0)("s_special"))
    End Sub

    <Fact>
    Public Sub AddMeasureRefusesADuplicateAndBillTypeAnUnknownType()
        TestData.AddMeasure("SB", 12, "Fish")
        Dim duplicate As New JcMcDcObj With {.BillType = "SB", .Number = 12}
        Assert.Throws(Of InfoSystemException)(Function() duplicate.AddMeasure())
        ' BillType validates in its setter, so an unknown type throws before any database call.
        Assert.Throws(Of InfoSystemException)(Sub() duplicate.BillType = "XB")
        ' An object with no type or number cannot be added.
        Assert.Throws(Of InfoSystemException)(Function() New JcMcDcObj().AddMeasure())
    End Sub

    <Fact>
    Public Sub GetStatusReadsTheLinesByTypeAndNumberOrByKey()
        Dim key As Integer = TestData.AddMeasure("HB", 7, "Roads", "Introduced", "Passed First Reading")
        Dim byNumber As New StatusObj With {.BillType = "HB", .Number = 7}
        ' Lines come back in sortorder, Introduced first and then Passed First Reading. Loading
        ' also fills MeasureID.
        Dim lines As DataTable = byNumber.GetStatus().Tables("Status")
        Assert.Equal(2, lines.Rows.Count)
        Assert.Equal("Introduced", lines.Rows(0)("status_text"))
        Assert.Equal(key, byNumber.MeasureID)

        ' Given only the key, GetStatus fills BillType and Number back in.
        Dim byKey As New StatusObj With {.MeasureID = key}
        Assert.Equal("Passed First Reading", byKey.GetStatus().Tables("Status").Rows(1)("status_text"))
        Assert.Equal("HB", byKey.BillType)
        Assert.Equal(7, byKey.Number)

        Assert.Throws(Of InfoSystemException)(Function() New StatusObj().GetStatus())
        ' An empty object and a measure that does not exist both throw.
        Assert.Throws(Of InfoSystemException)(Function() New StatusObj With {.BillType = "SB", .Number = 99}.GetStatus())
    End Sub

End Class
