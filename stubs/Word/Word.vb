' Stand-in for Microsoft Word (a host program reached through COM), which can't be had here.
' It holds only the members the filing objects call: Open reads a document's text (the file's
' bytes taken as text, printable characters kept), SaveAs writes it as a plain HTML page and
' ExportAsFixedFormat as a one-page PDF. Layout and formatting are not rebuilt.
Imports System.IO
Imports System.Text

Public Enum WdOpenFormat
    wdOpenFormatAuto = 0
End Enum

Public Enum WdSaveFormat
    wdFormatFilteredHTML = 10
End Enum

Public Enum WdExportFormat
    wdExportFormatPDF = 17
End Enum

Public Class Application
    Private ReadOnly _documents As New Documents

    Public Property Visible As Boolean

    Public ReadOnly Property Documents As Documents
        Get
            Return _documents
        End Get
    End Property

    ''' <summary>The document opened last.</summary>
    Public ReadOnly Property ActiveDocument As Document
        Get
            Return _documents.Items(_documents.Items.Count - 1)
        End Get
    End Property

    Public Sub Quit()
        _documents.Close(False)
    End Sub
End Class

Public Class Documents
    Friend ReadOnly Items As New List(Of Document)

    ''' <summary>The options after the file name (conversion, read-only, passwords, format) are taken and not used.</summary>
    Public Function Open(FileName As Object, ParamArray Options() As Object) As Document
        Dim doc As New Document(File.ReadAllBytes(CStr(FileName)))
        Items.Add(doc)
        Return doc
    End Function

    ''' <summary>Nothing is ever saved back to the source, so SaveChanges is not used.</summary>
    Public Sub Close(Optional SaveChanges As Object = Nothing)
        Items.Clear()
    End Sub
End Class

Public Class Document
    Private ReadOnly _lines As String()

    Friend Sub New(content As Byte())
        Dim text As New StringBuilder
        For Each c As Char In Encoding.UTF8.GetString(content).Replace(vbCrLf, vbLf).Replace(vbCr, vbLf)
            If c = vbTab Then
                text.Append(" "c)
            ElseIf c = vbLf OrElse Not (Char.IsControl(c) OrElse c = ChrW(&HFFFD)) Then
                text.Append(c)
            End If
        Next
        _lines = text.ToString().TrimEnd(vbLf(0)).Split(vbLf(0))
    End Sub

    Public Sub SaveAs(FileName As Object, Optional FileFormat As Object = Nothing)
        If CInt(FileFormat) <> WdSaveFormat.wdFormatFilteredHTML Then
            Throw New NotSupportedException("Only filtered HTML can be saved.")
        End If
        Dim html As New StringBuilder("<html><head><meta charset=""utf-8""></head><body>" & vbLf)
        For Each line As String In _lines
            html.Append("<p>").Append(System.Net.WebUtility.HtmlEncode(line)).Append("</p>" & vbLf)
        Next
        html.Append("</body></html>" & vbLf)
        File.WriteAllText(WithExtension(CStr(FileName), ".htm"), html.ToString(), New UTF8Encoding(False))
    End Sub

    Public Sub ExportAsFixedFormat(OutputFileName As String, ExportFormat As WdExportFormat)
        Dim latin1 As Encoding = Encoding.GetEncoding(28591)
        Dim page As New StringBuilder("BT /F1 11 Tf 14 TL 72 750 Td" & vbLf)
        For Each line As String In _lines
            Dim shown As New StringBuilder
            For Each c As Char In line
                If c = "("c OrElse c = ")"c OrElse c = "\"c Then shown.Append("\"c)
                shown.Append(If(AscW(c) > 255, "?"c, c))
            Next
            page.Append("(").Append(shown.ToString()).Append(") Tj T*" & vbLf)
        Next
        page.Append("ET")

        Dim objects As String() = {
            "<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 612 792] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>",
            "<< /Length " & latin1.GetByteCount(page.ToString()) & " >>" & vbLf & "stream" & vbLf & page.ToString() & vbLf & "endstream"}
        Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
        Dim offsets As New List(Of Integer)
        For i As Integer = 0 To objects.Length - 1
            offsets.Add(latin1.GetByteCount(pdf.ToString()))
            pdf.Append(i + 1).Append(" 0 obj" & vbLf).Append(objects(i)).Append(vbLf & "endobj" & vbLf)
        Next
        Dim xref As Integer = latin1.GetByteCount(pdf.ToString())
        pdf.Append("xref" & vbLf & "0 " & (objects.Length + 1) & vbLf & "0000000000 65535 f " & vbLf)
        For Each offset As Integer In offsets
            pdf.Append(offset.ToString("0000000000")).Append(" 00000 n " & vbLf)
        Next
        pdf.Append("trailer" & vbLf & "<< /Size " & (objects.Length + 1) & " /Root 1 0 R >>" & vbLf)
        pdf.Append("startxref" & vbLf & xref & vbLf & "%%EOF" & vbLf)
        File.WriteAllBytes(WithExtension(OutputFileName, ".pdf"), latin1.GetBytes(pdf.ToString()))
    End Sub

    ''' <summary>Word adds the format's extension unless the name already ends in it.</summary>
    Private Shared Function WithExtension(name As String, extension As String) As String
        If name.EndsWith(extension, StringComparison.OrdinalIgnoreCase) Then Return name
        Return name & extension
    End Function
End Class
