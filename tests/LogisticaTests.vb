Public Class LogisticaTests

    <Fact>
    Sub EtiquetaEntradaCaixaMostraOPackingListESeuCodigoDeBarras()
        Dim resultado = Gerar.GerarEtiquetaEntradaCaixaPDF("PL20261215")

        Assert.Equal((1, 102, 40), Paginas(resultado))
        Assert.Contains("PL20261215", Texto(resultado))
        Using doc = Pdf(resultado)
            Assert.Single(doc.GetPage(1).GetImages)
        End Using
    End Sub

End Class
