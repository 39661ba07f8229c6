Imports Microsoft.VisualBasic
Imports System
Imports System.Collections
Imports System.Text
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO


''' <summary>
''' Turns a GridView into a download, either CSV or an HTML table sent as Excel. Only Label text is
''' exported; links become Labels and other input controls are dropped first.
''' </summary>
Public Class GridViewExportUtil

    Public Shared Sub ExportCsv(ByVal filename As String, ByVal gv As GridView)

        ' Clears anything already buffered so only the CSV reaches the client.
        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.ClearHeaders()
        HttpContext.Current.Response.ClearContent()

        HttpContext.Current.Response.AddHeader("content-disposition", String.Format("attachment; filename={0}", filename))
        HttpContext.Current.Response.ContentType = "text/csv"

        If gv.HeaderRow IsNot Nothing Then
            PrepareControlForExport(gv.HeaderRow)
            Dim theCells As New ArrayList
            BreakItUp(gv.HeaderRow, theCells)
            Dim theBuilder As New StringBuilder
            For Each cell As String In theCells
                ' This one header expands to four columns. Each data row's width depends on its
                ' own cells and any D/S/H merging.
                If cell Like "Measure, Title, and Description" Then
                    AddComma("Measure No.", theBuilder)
                    AddComma("Measure Title", theBuilder)
                    AddComma("Report Title", theBuilder)
                    AddComma("Description", theBuilder)
                Else
                    AddComma(cell, theBuilder)
                End If
            Next
            HttpContext.Current.Response.Write(theBuilder.ToString)
            HttpContext.Current.Response.Write(Environment.NewLine)
        End If
        Dim i As Integer
        Dim row As GridViewRow
        ' The footer row is not written to CSV.
        For Each row In gv.Rows
            PrepareControlForExport(row)

            'build up arraylist of cell strings
            Dim rowCells As New ArrayList
            BreakItUp(row, rowCells)
            Dim theBuilder As New StringBuilder

            For i = 0 To rowCells.Count - 1
                Dim theText As String = Trim(CStr(rowCells(i)))
                ' A cell that trims to exactly D, S or H is merged with the next two cells, so
                ' cells "S", "B", "45" give "S B: 45". At least two cells must follow that letter,
                ' or indexing past the list throws.
                If theText = "D" Or theText = "S" Or theText = "H" Then
                    'this checks for the measure number common columns.  In the RPT, these get left together (i.e. Type: X, Number: 99)
                    'While we could just read out the contents of the columns (which would be fine for csv), this would be 
                    'little help for anyone reading the csv file itself.  So we'll do a little munging here to reconstitute the string.
                    AddComma(theText + " " + CStr(rowCells(i + 1)) + ": " + CStr(rowCells(i + 2)), theBuilder)
                    ' Skips the two merged cells; the loop's own step then moves on to the next
                    ' unread cell.
                    i = i + 2
                Else
                    AddComma(theText, theBuilder)
                End If
            Next

            HttpContext.Current.Response.Write(theBuilder.ToString)
            HttpContext.Current.Response.Write(Environment.NewLine)
        Next

        ' Response.End stops the page so no page markup follows the file. It ends by throwing
        ' ThreadAbortException, so code after the call never runs.
        HttpContext.Current.Response.End()

    End Sub
    ''' <summary>
    ''' A comma inside a value becomes an underscore so it cannot split the field. "Smith, J" is
    ''' written as "Smith_ J, ". Every field, including the last on a line, is followed by ", ".
    ''' </summary>
    Private Shared Sub AddComma(ByVal theElement As String, ByRef theBuilder As StringBuilder)
        Dim element As String
        element = Replace(theElement, ",", "_")
        theBuilder.Append(element)
        theBuilder.Append(", ")

    End Sub
    Public Shared Sub Export(ByVal fileName As String, ByVal gv As GridView)

        HttpContext.Current.Response.Clear()
        HttpContext.Current.Response.AddHeader("content-disposition", String.Format("attachment; filename={0}", fileName))
        HttpContext.Current.Response.ContentType = "application/ms-excel"

        Dim sw As New StringWriter()
        Dim hw As New HtmlTextWriter(sw)
        Dim table As New Table()
        table.GridLines = gv.GridLines

        If gv.HeaderRow IsNot Nothing Then
            PrepareControlForExport(gv.HeaderRow)
            Dim theCells As New ArrayList
            BreakItUp(gv.HeaderRow, theCells)
            Dim theRow As New TableRow
            For Each cell As String In theCells
                Dim theCell As New TableCell
                If cell Like "Measure, Title, and Description" Then
                    theCell.Text = "Measure No."
                Else
                    theCell.Text = cell
                End If
                theRow.Cells.Add(theCell)
                ' Also fires for a header whose own text is "Measure No.", which then gains the
                ' three extra columns too.
                If theCell.Text = "Measure No." Then
                    For x As Integer = 1 To 3
                        Dim theNextCell As New TableCell
                        Select Case x
                            Case 1
                                theNextCell.Text = "Measure Title"
                            Case 2
                                theNextCell.Text = "Report Title"
                            Case 3
                                theNextCell.Text = "Description"
                        End Select
                        theRow.Cells.Add(theNextCell)
                        theNextCell.Dispose()
                    Next
                End If
                theCell.Dispose()
            Next


            table.Rows.Add(theRow)
            theRow.Dispose()
        End If
        Dim i As Integer
        For Each r As GridViewRow In gv.Rows
            PrepareControlForExport(r)

            'build up arraylist of cell strings
            Dim rowCells As New ArrayList
            BreakItUp(r, rowCells)
            Dim theRow As New TableRow
            For i = 0 To rowCells.Count - 1
                Dim theCell As New TableCell
                Dim theText As String = Trim(CStr(rowCells(i)))
                If theText = "D" Or theText = "S" Or theText = "H" Then
                    'this checks for the measure number common columns.  In the RPT, these get left together (i.e. Type: X, Number: 99)
                    'While we could just read out the contents of the columns (which would be fine for csv), this would be 
                    'little help for anyone reading the csv file itself, so we have to reconsititute the string.
                    theCell.Text = theText + " " + CStr(rowCells(i + 1)) + ": " + CStr(rowCells(i + 2))
                    i = i + 2
                Else
                    theCell.Text = theText
                End If

                theRow.Cells.Add(theCell)
                theCell.Dispose()
            Next
            table.Rows.Add(theRow)
            theRow.Dispose()
        Next
        If gv.FooterRow IsNot Nothing Then
            PrepareControlForExport(gv.FooterRow)
            ' The footer is the grid's own row rather than one rebuilt from Labels, so it renders
            ' with whatever controls remain after preparation. Adding it moves it out of the grid
            ' into this table.
            table.Rows.Add(gv.FooterRow)
        End If
        table.RenderControl(hw)


        HttpContext.Current.Response.Write(sw.ToString())
        HttpContext.Current.Response.End()


    End Sub
    ''' <summary>
    ''' Collects Label text depth-first in control order. Cells whose text is set directly, with no
    ''' Label inside, contribute nothing.
    ''' </summary>
    Private Shared Sub BreakItUp(ByVal theRow As Control, ByRef theArray As ArrayList)
        For i As Integer = 0 To theRow.Controls.Count - 1


            Dim current As Control = theRow.Controls(i)

            If TypeOf current Is Label Then

                theArray.Add(DirectCast(current, Label).Text)

            End If

            If current.HasControls() Then

                BreakItUp(current, theArray)

            End If

        Next
    End Sub
    ''' <summary>
    ''' LinkButtons and HyperLinks are swapped for Labels at the same index, so their text keeps its
    ''' column position. ImageButtons and DropDownLists are removed and add no column. The loop
    ''' runs from the last control back, so a removal moves none of the controls still to visit.
    ''' </summary>
    Private Shared Sub PrepareControlForExport(ByVal control As Control)

        For i As Integer = control.Controls.Count - 1 To 0 Step -1



            Dim current As Control = control.Controls(i)

            If TypeOf current Is LinkButton Then

                control.Controls.Remove(current)

                Dim theLabel As New Label
                theLabel.Text = DirectCast(current, LinkButton).Text

                control.Controls.AddAt(i, theLabel)
                theLabel.Dispose()

            ElseIf TypeOf current Is ImageButton Then

                control.Controls.Remove(current)

            ElseIf TypeOf current Is HyperLink Then

                control.Controls.Remove(current)
                'exclude hyperlinks from web reports
                Dim theLabel As New Label
                theLabel.Text = DirectCast(current, HyperLink).Text

                control.Controls.AddAt(i, theLabel)
                theLabel.Dispose()


            ElseIf TypeOf current Is DropDownList Then

                control.Controls.Remove(current)

            ElseIf TypeOf current Is CheckBox Then


            End If

            If current.HasControls() Then

                PrepareControlForExport(current)

            End If

        Next
    End Sub


End Class
