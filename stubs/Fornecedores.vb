' Stand-in for the carriers' label services, Integration.Fornecedores.Envialia.Client and
' Integration.Fornecedores.Tipsa.Client, which can't be reached from here. Etiqueta makes the label
' from its arguments alone: the number as text and as a Code 128 barcode, the agency and the client.
Namespace Integration.Fornecedores

    Public MustInherit Class ClienteEtiquetas

        ''' <summary>
        ''' Returns a base64 PDF: one 15.24 x 10.16 cm landscape page, or an A4 sheet where the label
        ''' takes the quarter at the given position, 1 to 4 from the top left (any other: the first).
        ''' </summary>
        Public Shared Function Etiqueta(numero As String, a4 As Boolean, posicao As Integer, agencia As String, cliente As String) As String
            Dim pagina = If(a4, PageSize.A4, New Rectangle(432, 288))
            Dim quarto = If(a4 AndAlso posicao >= 1 AndAlso posicao <= 4, posicao - 1, 0)
            Dim largura = pagina.Width / If(a4, 2, 1)
            Dim altura = pagina.Height / If(a4, 2, 1)
            Dim esquerda = (quarto Mod 2) * largura
            Dim topo = pagina.Height - (quarto \ 2) * altura
            Using output As New IO.MemoryStream
                Dim doc As New Document(pagina)
                Dim writer = PdfWriter.GetInstance(doc, output)
                doc.Open()
                Dim coluna As New ColumnText(writer.DirectContent)
                coluna.SetSimpleColumn(esquerda + 20, topo - altura + 20, esquerda + largura - 20, topo - 20)
                coluna.AddElement(New Paragraph(numero))
                coluna.AddElement(New Barcode128 With {.Code = numero}.CreateImageWithBarcode(writer.DirectContent, Nothing, Nothing))
                coluna.AddElement(New Paragraph("Agencia " & agencia & " Cliente " & cliente))
                coluna.Go()
                doc.Close()
                Return Convert.ToBase64String(output.ToArray)
            End Using
        End Function

    End Class

End Namespace

Namespace Integration.Fornecedores.Envialia
    Public Class Client
        Inherits ClienteEtiquetas
    End Class
End Namespace

Namespace Integration.Fornecedores.Tipsa
    Public Class Client
        Inherits ClienteEtiquetas
    End Class
End Namespace
