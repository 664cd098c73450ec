' Stand-in for Microsoft.Reporting.WinForms (Microsoft's ReportViewer), which is not served here; its
' renderer is not rebuilt. Only the members that Gerar calls. LocalReport reads the RDLC template
' embedded in the assembly that set ReportEmbeddedResource and Render("PDF", deviceInfo) draws its
' body in order, with iTextSharp, on pages of the deviceInfo's PageWidth x PageHeight: a Textbox's
' TextRuns (literal text, =Fields!X.Value, =Parameters!X.Value), an Image whose value is a field
' holding PNG bytes, a Tablix once per record of its DataSetName (a DataTable's rows by column name,
' or a list's objects by property name) and a Subreport through SubreportProcessing. Nothing else of
' RDL is interpreted. As the real one does, it throws for a missing template, for a parameter that
' the template does not declare and for a template DataSet with no data source of its name.
Namespace Microsoft.Reporting.WinForms

    Public Class ReportViewer
        Implements IDisposable

        Public ReadOnly Property LocalReport As New LocalReport

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    Public Class ReportDataSource

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As Object

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = value
        End Sub

    End Class

    Public Class ReportParameter

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As String

        Public Sub New(name As String, value As String, Optional visible As Boolean = True)
            Me.Name = name
            Me.Value = value
        End Sub

    End Class

    Public Class ReportDataSourceCollection
        Inherits System.Collections.ObjectModel.Collection(Of ReportDataSource)

        Default Public Overloads ReadOnly Property Item(name As String) As ReportDataSource
            Get
                Return Me.FirstOrDefault(Function(d) d.Name = name)
            End Get
        End Property

    End Class

    Public Class SubreportProcessingEventArgs
        Inherits EventArgs

        Public ReadOnly Property DataSources As New ReportDataSourceCollection

    End Class

    Public Class LocalReport

        Private Shared ReadOnly TextFont As Font = FontFactory.GetFont(FontFactory.HELVETICA, 8)

        Private Resource As String
        Private ResourceAssembly As System.Reflection.Assembly
        Private ReadOnly Parameters As New Dictionary(Of String, String)

        Public Property EnableExternalImages As Boolean
        Public ReadOnly Property DataSources As New ReportDataSourceCollection
        Public Event SubreportProcessing(sender As Object, e As SubreportProcessingEventArgs)

        Public Property ReportEmbeddedResource As String
            Get
                Return Resource
            End Get
            <System.Runtime.CompilerServices.MethodImpl(System.Runtime.CompilerServices.MethodImplOptions.NoInlining)>
            Set(value As String)
                Resource = value
                ResourceAssembly = System.Reflection.Assembly.GetCallingAssembly()
            End Set
        End Property

        Public Sub SetParameters(values As IEnumerable(Of ReportParameter))
            Dim report = Template(Resource)
            Dim declared = report.Descendants(report.Name.Namespace + "ReportParameter").Select(Function(p) p.@Name).ToList
            For Each parameter In values
                If Not declared.Contains(parameter.Name) Then Throw New ArgumentException("An attempt was made to set a report parameter '" & parameter.Name & "' that is not defined in this report.")
                Parameters(parameter.Name) = parameter.Value
            Next
        End Sub

        Public Sub Refresh()
        End Sub

        Public Function Render(format As String, deviceInfo As String) As Byte()
            Dim info = XElement.Parse(deviceInfo)
            Using output As New System.IO.MemoryStream
                Dim doc As New Document(New Rectangle(Size(info.<PageWidth>.Value), Size(info.<PageHeight>.Value)), 14, 14, 14, 14)
                Dim writer = PdfWriter.GetInstance(doc, output)
                doc.Open()
                ' A report with nothing to draw still gives one empty page.
                writer.PageEmpty = False
                Draw(doc, Template(Resource), DataSources)
                doc.Close()
                Return output.ToArray
            End Using
        End Function

        Private Function Template(name As String) As XElement
            Using stream = ResourceAssembly.GetManifestResourceStream(name)
                If stream Is Nothing Then Throw New InvalidOperationException("The report definition for report '" & name & "' has not been specified.")
                Return XElement.Load(stream, LoadOptions.PreserveWhitespace)
            End Using
        End Function

        Private Sub Draw(doc As Document, report As XElement, sources As ReportDataSourceCollection)
            Dim ns = report.Name.Namespace
            For Each dataSet In report.Descendants(ns + "DataSet")
                If sources(dataSet.@Name) Is Nothing Then Throw New InvalidOperationException("A data source instance has not been supplied for the data source '" & dataSet.@Name & "'.")
            Next
            For Each item In report.Element(ns + "Body").Element(ns + "ReportItems").Elements
                Select Case item.Name.LocalName
                    Case "Tablix"
                        doc.Add(Table(item, sources(item.Element(ns + "DataSetName").Value).Value))
                    Case "Subreport"
                        ' A subreport is looked up beside its parent, in the same namespace.
                        Dim args As New SubreportProcessingEventArgs
                        RaiseEvent SubreportProcessing(Me, args)
                        Draw(doc, Template(Resource.Remove(Resource.LastIndexOf(".", Resource.Length - 6) + 1) & item.Element(ns + "ReportName").Value & ".rdlc"), args.DataSources)
                    Case Else
                        Dim element = Content(item, Nothing)
                        If element IsNot Nothing Then doc.Add(element)
                End Select
            Next
        End Sub

        ''' <summary>
        ''' Each record gives every row of the Tablix body, each row at least its own height; a record's
        ''' rows are kept together on one page.
        ''' </summary>
        Private Function Table(tablix As XElement, data As Object) As PdfPTable
            Dim ns = tablix.Name.Namespace
            Dim widths = tablix.Descendants(ns + "TablixColumn").Select(Function(c) Size(c.Element(ns + "Width").Value)).ToArray
            Dim result As New PdfPTable(1) With {.WidthPercentage = 100}
            Dim records As IEnumerable = If(TypeOf data Is DataTable, CType(data, DataTable).Rows, data)
            For Each record In records
                Dim recordTable As New PdfPTable(widths)
                For Each row In tablix.Descendants(ns + "TablixRow")
                    For Each cell In row.Descendants(ns + "CellContents")
                        Dim pdfCell As New PdfPCell With {.MinimumHeight = Size(row.Element(ns + "Height").Value)}
                        For Each item In cell.Elements
                            Dim element = Content(item, record)
                            If element IsNot Nothing Then pdfCell.AddElement(element)
                        Next
                        recordTable.AddCell(pdfCell)
                    Next
                Next
                result.AddCell(New PdfPCell(recordTable))
            Next
            Return result
        End Function

        Private Function Content(item As XElement, record As Object) As IElement
            Dim ns = item.Name.Namespace
            Select Case item.Name.LocalName
                Case "Textbox"
                    Return New Paragraph(String.Join(vbLf, item.Descendants(ns + "Paragraph").Select(Function(p) String.Concat(p.Descendants(ns + "Value").Select(Function(v) Convert.ToString(Evaluate(v.Value, record)))))), TextFont)
                Case "Image"
                    Dim bytes = TryCast(Evaluate(item.Element(ns + "Value").Value, record), Byte())
                    If bytes Is Nothing Then Return Nothing
                    Dim picture = Image.GetInstance(bytes)
                    picture.ScaleToFit(Size(item.Element(ns + "Width").Value), Size(item.Element(ns + "Height").Value))
                    Return picture
            End Select
            Return Nothing
        End Function

        ''' <summary>A field or parameter that has no value gives Nothing; any other text is literal.</summary>
        Private Function Evaluate(expression As String, record As Object) As Object
            Dim match = System.Text.RegularExpressions.Regex.Match(expression, "^=(Fields|Parameters)!(\w+)\.Value$")
            If Not match.Success Then Return expression
            Dim name = match.Groups(2).Value
            If match.Groups(1).Value = "Parameters" Then Return If(Parameters.ContainsKey(name), Parameters(name), Nothing)
            Dim row = TryCast(record, DataRow)
            If row IsNot Nothing Then Return If(row.Table.Columns.Contains(name), row(name), Nothing)
            Return record?.GetType.GetProperty(name)?.GetValue(record)
        End Function

        ''' <summary>A length in centimetres, as the templates and the deviceInfo give it, in points.</summary>
        Private Shared Function Size(length As String) As Single
            Return Single.Parse(length.Replace("cm", ""), System.Globalization.CultureInfo.InvariantCulture) * 72 / 2.54F
        End Function

    End Class

End Namespace
