''' <summary>Reads back the PDFs that the library returns.</summary>
Module Leitura

    ''' <summary>Opens a PDF that has come back whole: it ends with "%%EOF" and its line end.</summary>
    Function Pdf(resultado As EtiquetaPDFReturn) As PdfDocument
        Dim bytes = Convert.FromBase64String(resultado.File)
        Assert.EndsWith("%%EOF" & vbLf, Text.Encoding.ASCII.GetString(bytes))
        Return PdfDocument.Open(bytes)
    End Function

    ''' <summary>The words of every page, page after page, one space between them.</summary>
    Function Texto(resultado As EtiquetaPDFReturn) As String
        Using doc = Pdf(resultado)
            Return String.Join(" ", doc.GetPages.Select(AddressOf Texto))
        End Using
    End Function

    Function Texto(pagina As Content.Page) As String
        Return String.Join(" ", pagina.GetWords.Select(Function(w) w.Text))
    End Function

    ''' <summary>The page count, and the first page's width and height in whole millimetres.</summary>
    Function Paginas(resultado As EtiquetaPDFReturn) As (Paginas As Integer, Largura As Integer, Altura As Integer)
        Using doc = Pdf(resultado)
            Dim pagina = doc.GetPage(1)
            Return (doc.NumberOfPages, CInt(pagina.Width * 25.4 / 72), CInt(pagina.Height * 25.4 / 72))
        End Using
    End Function

End Module
