' Stand-in for the local report of Microsoft's ReportViewer (Microsoft.Reporting.WebForms), which no
' registry serves here. It reads the report definition (.rdlc) at ReportPath: its parameters, and for
' each DataSet the rows of the data source of that name, one column per Field. It shows them as lines
' of text, renders those lines as the plainest PDF (built-in Helvetica), or as EMF pages whose text is
' drawn as glyph outlines, the only text that libgdiplus plays back.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Web

Namespace Microsoft.Reporting.WebForms

    Public Class LocalReport
        Public Property ReportPath As String
        Public Property EnableExternalImages As Boolean
        Public ReadOnly Property DataSources As New List(Of ReportDataSource)
        Private ReadOnly mValues As New Dictionary(Of String, String)

        ' A relative ReportPath is taken from the web application's root, as the page gives it.
        Private Function Definition() As XDocument
            Return XDocument.Load(If(HttpContext.Current Is Nothing, ReportPath, Path.Combine(HttpRuntime.AppDomainAppPath, ReportPath)))
        End Function

        Private Shared Function Named(root As XContainer, name As String) As IEnumerable(Of XElement)
            Return root.Descendants().Where(Function(x) x.Name.LocalName = name)
        End Function

        ' Every report is processed when it is rendered, so there is nothing held to refresh.
        Public Sub Refresh()
        End Sub

        Public Sub SetParameters(parameters As IEnumerable(Of ReportParameter))
            Dim names As List(Of String) = Named(Definition(), "ReportParameter").Select(Function(p) p.@Name).ToList()
            For Each parameter In parameters
                If Not names.Contains(parameter.Name) Then Throw New ArgumentException("The report has no parameter named '" & parameter.Name & "'.")
                mValues(parameter.Name) = parameter.Values(0)
            Next
        End Sub

        Public Function GetParameters() As ReportParameterInfoCollection
            Return New ReportParameterInfoCollection(Named(Definition(), "ReportParameter").Select(
                Function(p) New ReportParameterInfo(If(mValues.ContainsKey(p.@Name), {mValues(p.@Name)}, {}))).ToList())
        End Function

        ' The value of the field of this name in a row of the DataSet ds.
        Private Shared Function Cell(ds As XElement, row As DataRow, field As String) As String
            Return row(Named(ds, "Field").First(Function(f) f.@Name = field).Elements().First(Function(x) x.Name.LocalName = "DataField").Value).ToString()
        End Function

        Private Function Rows(ds As XElement) As DataRowCollection
            Dim source As ReportDataSource = DataSources.FirstOrDefault(Function(s) s.Name = ds.@Name)
            If source Is Nothing Then Throw New InvalidOperationException("A data source instance has not been supplied for the data source '" & ds.@Name & "'.")
            Return DirectCast(source.Value, DataTable).Rows
        End Function

        ' What the report shows, a line of cells each: every parameter, then for each DataSet its field
        ' names and its rows. Drillthrough is the index of a row that the Drillthrough action is on, else -1.
        Friend Iterator Function Lines() As IEnumerable(Of (Drillthrough As Integer, Cells As String()))
            Dim doc As XDocument = Definition()
            For Each p In Named(doc, "ReportParameter")
                Yield (-1, {p.@Name & ": " & If(mValues.ContainsKey(p.@Name), mValues(p.@Name), "")})
            Next
            Dim action As XElement = Named(doc, "Drillthrough").FirstOrDefault()
            For Each ds In Named(doc, "DataSet")
                Dim fields As List(Of String) = Named(ds, "Field").Select(Function(f) f.@Name).ToList()
                Dim links As Boolean = action IsNot Nothing AndAlso ActionDataSet(action) = ds.@Name
                Yield (-1, fields.ToArray())
                Dim i As Integer = 0
                For Each row As DataRow In Rows(ds)
                    Yield (If(links, i, -1), fields.Select(Function(f) Cell(ds, row, f)).ToArray())
                    i += 1
                Next
            Next
        End Function

        ' The DataSet of the data region that holds the action.
        Private Shared Function ActionDataSet(action As XElement) As String
            Return action.Ancestors().Elements().First(Function(x) x.Name.LocalName = "DataSetName").Value
        End Function

        ' The report that the Drillthrough action names, beside this one, with its parameters taken from
        ' the fields of the row at this index as the action maps them.
        Friend Function Drillthrough(rowIndex As Integer) As LocalReport
            Dim doc As XDocument = Definition()
            Dim action As XElement = Named(doc, "Drillthrough").First()
            Dim ds As XElement = Named(doc, "DataSet").First(Function(d) d.@Name = ActionDataSet(action))
            Dim row As DataRow = Rows(ds)(rowIndex)
            Dim report As New LocalReport With {.ReportPath = Path.Combine(Path.GetDirectoryName(ReportPath), Named(action, "ReportName").First().Value & ".rdlc")}
            report.SetParameters(Named(action, "Parameter").Select(
                Function(p) New ReportParameter(p.@Name, Cell(ds, row, Regex.Match(p.Value, "Fields!(\w+)\.Value").Groups(1).Value))))
            Return report
        End Function

        ' A size in inches that deviceInfo gives, else the default (Letter, with margins of a quarter inch).
        Private Shared Function Inches(deviceInfo As String, name As String) As Double
            Dim m As Match = Regex.Match(If(deviceInfo, ""), "<" & name & ">([\d.]+)in<")
            If m.Success Then Return Double.Parse(m.Groups(1).Value, System.Globalization.CultureInfo.InvariantCulture)
            Return If(name = "PageWidth", 8.5, If(name = "PageHeight", 11, 0.25))
        End Function

        ' The lines as text, split into pages of 10-point text on 14-point lines.
        Private Function Pages(deviceInfo As String) As List(Of List(Of String))
            Dim perPage As Integer = CInt(Math.Floor((Inches(deviceInfo, "PageHeight") - Inches(deviceInfo, "MarginTop") - Inches(deviceInfo, "MarginBottom")) * 72 / 14))
            Dim result As New List(Of List(Of String))
            For Each line In Lines()
                If result.Count = 0 OrElse result.Last().Count = perPage Then result.Add(New List(Of String))
                result.Last().Add(String.Join(" | ", line.Cells))
            Next
            Return result
        End Function

        ' PDF: one file of all pages.
        Public Function Render(format As String, deviceInfo As String, ByRef mimeType As String, ByRef encoding As String, ByRef fileNameExtension As String, ByRef streams As String(), ByRef warnings As Warning()) As Byte()
            If format <> "PDF" Then Throw New NotSupportedException(format)
            mimeType = "application/pdf"
            fileNameExtension = "pdf"
            streams = {}
            warnings = {}
            Dim width As Integer = CInt(Inches(deviceInfo, "PageWidth") * 72), height As Integer = CInt(Inches(deviceInfo, "PageHeight") * 72)
            Dim left As Integer = CInt(Inches(deviceInfo, "MarginLeft") * 72), top As Integer = height - CInt(Inches(deviceInfo, "MarginTop") * 72)
            Dim objects As New List(Of String) From {"<< /Type /Catalog /Pages 2 0 R >>", "", "<< /Type /Font /Subtype /Type1 /BaseFont /Helvetica /Encoding /WinAnsiEncoding >>"}
            Dim kids As New List(Of String)
            For Each page In Pages(deviceInfo)
                Dim text As New StringBuilder("BT /F1 10 Tf 14 TL " & left & " " & top & " Td")
                For Each line In page
                    text.Append(" (" & line.Replace("\", "\\").Replace("(", "\(").Replace(")", "\)") & ") '")
                Next
                text.Append(" ET")
                objects.Add("<< /Length " & text.Length & " >>" & vbLf & "stream" & vbLf & text.ToString() & vbLf & "endstream")
                objects.Add("<< /Type /Page /Parent 2 0 R /MediaBox [0 0 " & width & " " & height & "] /Resources << /Font << /F1 3 0 R >> >> /Contents " & objects.Count & " 0 R >>")
                kids.Add(objects.Count & " 0 R")
            Next
            objects(1) = "<< /Type /Pages /Kids [" & String.Join(" ", kids) & "] /Count " & kids.Count & " >>"
            Dim pdf As New StringBuilder("%PDF-1.4" & vbLf)
            Dim xref As New StringBuilder("xref" & vbLf & "0 " & (objects.Count + 1) & vbLf & "0000000000 65535 f " & vbLf)
            For i As Integer = 0 To objects.Count - 1
                xref.Append(pdf.Length.ToString("D10") & " 00000 n " & vbLf)
                pdf.Append((i + 1) & " 0 obj" & vbLf & objects(i) & vbLf & "endobj" & vbLf)
            Next
            pdf.Append(xref.ToString() & "trailer << /Size " & (objects.Count + 1) & " /Root 1 0 R >>" & vbLf & "startxref" & vbLf & pdf.Length & vbLf & "%%EOF")
            ' One byte a character: what Latin-1 lacks is written as "?".
            Return System.Text.Encoding.GetEncoding("ISO-8859-1").GetBytes(pdf.ToString())
        End Function

        ' Image: one EMF page a stream that createStream gives, in units of 1/600 inch.
        Public Sub Render(format As String, deviceInfo As String, createStream As CreateStreamCallback, ByRef warnings As Warning())
            If format <> "Image" OrElse Not deviceInfo.Contains("<OutputFormat>EMF</OutputFormat>") Then Throw New NotSupportedException(format)
            warnings = {}
            Dim pageList As List(Of List(Of String)) = Pages(deviceInfo)
            Dim width As Integer = CInt(Inches(deviceInfo, "PageWidth") * 600), height As Integer = CInt(Inches(deviceInfo, "PageHeight") * 600)
            Dim left As Integer = CInt(Inches(deviceInfo, "MarginLeft") * 600), top As Integer = CInt(Inches(deviceInfo, "MarginTop") * 600)
            For i As Integer = 0 To pageList.Count - 1
                Dim bytes As Byte() = Emf(pageList(i), width, height, left, top)
                createStream(Path.GetFileNameWithoutExtension(ReportPath) & "_" & (i + 1), "emf", Nothing, "image/emf", False).Write(bytes, 0, bytes.Length)
            Next
        End Sub

        ' The lines' glyph outlines as one path, filled in black: MOVETOEX, LINETO and POLYBEZIERTO16
        ' records, CLOSEFIGURE where a figure closes, inside BEGINPATH and ENDPATH, then FILLPATH.
        Private Shared Function Emf(lines As List(Of String), width As Integer, height As Integer, left As Integer, top As Integer) As Byte()
            Dim body As New MemoryStream()
            Dim writer As New BinaryWriter(body)
            Dim count As Integer = 0
            Dim record = Sub(type As Integer, values As Integer())
                             writer.Write(type)
                             writer.Write(8 + 4 * values.Length)
                             For Each value In values
                                 writer.Write(value)
                             Next
                             count += 1
                         End Sub
            Dim point = Function(p As PointF) (CInt(p.Y) << 16) Or (CInt(p.X) And &HFFFF)
            record(39, {1, 0, 0, 0}) ' CREATEBRUSHINDIRECT: slot 1, solid black
            record(37, {1}) ' SELECTOBJECT
            record(59, {}) ' BEGINPATH
            Using glyphs As New GraphicsPath()
                For i As Integer = 0 To lines.Count - 1
                    glyphs.AddString(lines(i), FontFamily.GenericSansSerif, FontStyle.Regular, 10 * 600 / 72, New PointF(left, top + i * 14 * 600 / 72), StringFormat.GenericDefault)
                Next
                If glyphs.PointCount > 0 Then
                    Dim points As PointF() = glyphs.PathPoints, types As Byte() = glyphs.PathTypes
                    Dim k As Integer = 0
                    While k < points.Length
                        Select Case types(k) And 7
                            Case 0 : record(27, {CInt(points(k).X), CInt(points(k).Y)}) ' MOVETOEX
                            Case 1 : record(54, {CInt(points(k).X), CInt(points(k).Y)}) ' LINETO
                            Case 3 ' POLYBEZIERTO16: bounds, then three points
                                record(88, {0, 0, 0, 0, 3, point(points(k)), point(points(k + 1)), point(points(k + 2))})
                                k += 2
                        End Select
                        If (types(k) And &H80) <> 0 Then record(61, {}) ' CLOSEFIGURE
                        k += 1
                    End While
                End If
            End Using
            record(60, {}) ' ENDPATH
            record(62, {0, 0, width - 1, height - 1}) ' FILLPATH
            record(14, {0, 16, 20}) ' EOF
            Dim records As Byte() = body.ToArray()
            body = New MemoryStream()
            writer = New BinaryWriter(body)
            ' The 88-byte header: bounds, frame in 0.01 mm, " EMF", version, size, records, handles,
            ' no description or palette, and a device of 6000 units to 254 mm.
            record(1, {0, 0, width - 1, height - 1, 0, 0, width * 254 \ 60, height * 254 \ 60, &H464D4520, &H10000,
                       88 + records.Length, count + 1, 2, 0, 0, 0, 6000, 6000, 254, 254})
            writer.Write(records)
            Return body.ToArray()
        End Function
    End Class

End Namespace
