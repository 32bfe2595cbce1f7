''' <summary>
''' Builds a printout of a parameter set. PrintLines makes the text lines, and PrintPdf puts them,
''' under the main form's text as title, on one PDF page built by hand from five numbered objects
''' with a cross-reference table of their positions.
''' </summary>
Public Class PdfPrint

    Private ReadOnly Owner As FrmMain

    Public Sub New(ByVal owner As FrmMain)
        Me.Owner = owner
    End Sub

    'the lines of the printout: the title, then a parameter a line
    Friend Shared Function PrintLines(ByVal title As String, ByVal StoreSet As ClsStoreSet, ByVal valuesOnly As Boolean) As String()
        ' Gives lines such as "KpPos [PAR] = 2", or "KpPos = 2" when valuesOnly is set.
        Return {title}.Concat(StoreSet.Param.ParmList.Select(
            Function(p) p.Name + If(valuesOnly, "", " [" + ClsFileMng.Areas(p.Store) + "]") + " = " + p.Value.ToString(CultureInfo.InvariantCulture))).ToArray()
    End Function

    'writes a one-page PDF in the standard Helvetica font
    Public Sub PrintPdf(ByVal StoreSet As ClsStoreSet, ByVal valuesOnly As Boolean, ByVal file As String)
        ' Backslashes are escaped before the parentheses, because doing it later would double the
        ' backslashes just added; "a(b" becomes "a\(b".
        Dim body As String = String.Join(" T* ", PrintLines(Owner.FormMainText, StoreSet, valuesOnly).Select(
            Function(l) "(" + l.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") + ") Tj"))
        ' The text uses font F1 at 10 points with a line spacing of 14 and starts at (40, 800);
        ' each T* between the lines steps down by that spacing.
        Dim content As String = "BT /F1 10 Tf 14 TL 40 800 Td " + body + " ET"
        ' Objects are numbered 1 to 5 by their position, and references such as "4 0 R" depend on
        ' that order.
        Dim objs As String() = {"<< /Type /Catalog /Pages 2 0 R >>",
            "<< /Type /Pages /Kids [3 0 R] /Count 1 >>",
            "<< /Type /Page /Parent 2 0 R /MediaBox [0 0 595 842] /Resources << /Font << /F1 4 0 R >> >> /Contents 5 0 R >>",
            "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica >>",
            "<< /Length " & content.Length & " >>" & vbLf & "stream" & vbLf & content & vbLf & "endstream"}
        Dim pdf As New Text.StringBuilder("%PDF-1.4" & vbLf)
        ' The entry for object 0, the head of the free list, which every table starts with.
        Dim xref As New Text.StringBuilder("0000000000 65535 f " & vbLf)
        For i As Integer = 0 To objs.Length - 1
            ' The position is taken before the object is appended, so it is where "N 0 obj"
            ' starts, padded to ten digits.
            xref.Append(pdf.Length.ToString("D10") & " 00000 n " & vbLf)
            pdf.Append(i + 1 & " 0 obj" & vbLf & objs(i) & vbLf & "endobj" & vbLf)
        Next
        ' The start of the xref section, which startxref points to.
        Dim start As Integer = pdf.Length
        ' /Size counts object 0 too, so five objects give 6.
        pdf.Append("xref" & vbLf & "0 " & objs.Length + 1 & vbLf & xref.ToString() &
                   "trailer << /Size " & objs.Length + 1 & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & start & vbLf & "%%EOF" & vbLf)
        IO.File.WriteAllText(file, pdf.ToString(), Text.Encoding.GetEncoding(28591))
    End Sub
End Class
