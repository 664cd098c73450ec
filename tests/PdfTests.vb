''' <summary>
''' Exercises MerdePDF with entry-box labels as input. Two labels must merge into one document named
''' by the second argument, with their pages in list order. A single entry comes back as the same
''' object, and an empty list gives Nothing.
''' </summary>
Public Class PdfTests

    <Fact>
    Sub MerdePDFJuntaOsDocumentosPorOrdem()
        Dim lista As New List(Of EtiquetaPDFReturn) From {Gerar.GerarEtiquetaEntradaCaixaPDF("PRIMEIRA"), Gerar.GerarEtiquetaEntradaCaixaPDF("SEGUNDA")}

        Dim junto = Gerar.MerdePDF(lista, "Junto")

        Assert.Equal("Junto", junto.Nome)
        Using doc = Pdf(junto)
            Assert.Equal(2, doc.NumberOfPages)
            Assert.Contains("PRIMEIRA", Texto(doc.GetPage(1)))
            Assert.Contains("SEGUNDA", Texto(doc.GetPage(2)))
        End Using
    End Sub

    <Fact>
    Sub MerdePDFDevolveUmaSoEntradaComoEstaENadaParaUmaListaVazia()
        Dim unica = Gerar.GerarEtiquetaEntradaCaixaPDF("UNICA")

        Assert.Same(unica, Gerar.MerdePDF(New List(Of EtiquetaPDFReturn) From {unica}, "Junto"))
        Assert.Null(Gerar.MerdePDF(New List(Of EtiquetaPDFReturn), "Junto"))
    End Sub

End Class
