''' <summary>
''' Checks the waybill-label methods of Gerar against the table that CartaPorte builds. Each test
''' edits that table (carrier in Empresa, Servico, external numbers, cash on delivery) and reads the
''' returned PDFs back through Paginas, Pdf and Texto. Paginas yields the page count, Largura and
''' Altura in millimetres, as the A4 value 210 by 297 shows, so (2, 102, 152) means two A6 portrait
''' pages. Gerar writes into the table it is given, filling Barcode, Tracking and the image columns.
''' GerarEtiqueta also hands back format and landscape through its arguments, so a test checks the
''' variables it passed in and not only the file.
''' </summary>
Public Class EtiquetasTests

    <Fact>
    Sub GerarEtiquetaPDFDaUmaEtiquetaA6PorVolume()
        ' With Empresa Nothing on both rows, the generic label is expected as a single document
        ' holding one page for each row, that is one page for each parcel.
        Dim documentos = Gerar.GerarEtiquetaPDF(CartaPorte(Nothing), FormatoEtiqueta.A6)

        Dim etiqueta = Assert.Single(documentos)
        Assert.Equal("1234-345 - CartaPorte", etiqueta.Nome)
        Assert.Equal((2, 102, 152), Paginas(etiqueta))
        Using doc = Pdf(etiqueta)
            Dim conteudo = Texto(doc.GetPage(2))
            ' Page 2 belongs to the row with Id_Pacote 2, so it shows "Volume 2 de 2" and a
            ' tracking that ends in 002. The weight is printed with a point, 12.5, and the
            ' postcode, city and country are joined on one line.
            For Each valor In {"Carta de porte 1234-345", "Maria Silva", "Rua do Souto 12", "4705 Braga PT", "Volume 2 de 2", "Peso 12.5 kg", "Tracking 0000712300345002"}
                Assert.Contains(valor, conteudo)
            Next
            ' The single image on a generic label page is the one barcode.
            Assert.Single(doc.GetPage(2).GetImages)
        End Using
    End Sub

    <Fact>
    Sub GerarEtiquetaDevolveOPdfComOFormatoEAOrientacaoDoModelo()
        Dim formato = FormatoEtiqueta.A6
        ' The variable starts as False so the assertion below can show that GerarEtiqueta sets it
        ' through the argument.
        Dim landscape = False

        ' The final 0 is posicao: no blank spaces before the first label.
        Dim ficheiro = Gerar.GerarEtiqueta(CartaPorte("CTTEX"), formato, landscape, 0, EtiquetaInformacao.Etiqueta)

        Assert.True(landscape)
        Dim etiqueta As New EtiquetaPDFReturn With {.File = ficheiro}
        ' The pages are 152 wide by 102 tall: the model turns this carrier's A6 label landscape.
        Assert.Equal((2, 152, 102), Paginas(etiqueta))
        Using doc = Pdf(etiqueta)
            Assert.Equal(2, doc.GetPage(1).GetImages.Count)
        End Using
    End Sub

    <Fact>
    Sub GerarEtiquetaPDFResumoListaCadaCartaDePorteNumaLinhaEmA4()
        Dim dados = CartaPorte("Resumo")
        ' A different number on the second row makes the summary list two waybills instead of two
        ' parcels of one.
        dados.Rows(1)("CartaPorte") = "1234-346"

        ' A6 is requested, but the summary comes back as an A4 document, as Format shows below.
        Dim resumo = Gerar.GerarEtiquetaPDFResumo(dados, FormatoEtiqueta.A6)

        Assert.Equal("Resumo", resumo.Nome)
        Assert.Equal(FormatoEtiqueta.A4, resumo.Format)
        Assert.Equal((1, 210, 297), Paginas(resumo))
        Dim conteudo = Texto(resumo)
        ' One summary line reads number, recipient, postcode and city, Total_Pacotes 2 and the
        ' weight in kg.
        Assert.Contains("1234-345 Maria Silva 4705 Braga 2 12.5 kg", conteudo)
        Assert.Contains("1234-346 Maria Silva", conteudo)
    End Sub

    <Fact>
    Sub CriarBarCodesConstroiOsCodigosETrackingDasTransportadoras()
        Dim dados = CartaPorte(Nothing)
        ' Clearing keeps the columns, and each row is then copied by ItemArray from a fresh table
        ' so that every row carries its own Empresa.
        dados.Rows.Clear()
        ' Each carrier row is followed by a row without Empresa; the Barcode preset on that second
        ' row is what the carrier's service barcode is expected to reuse.
        For Each empresa In {"ochoa", Nothing, "redur", Nothing, "corre", Nothing}
            Dim linha = CartaPorte(empresa).Rows(0)
            dados.Rows.Add(linha.ItemArray)
        Next
        dados.Rows(1)("Barcode") = "00123400345007705001"
        dados.Rows(3)("Barcode") = "1" & "4705000" & "0" & "620" & "50031223400345" & "001"
        dados.Rows(5)("Barcode") = "PQ868401234-345"

        ' The returned file is ignored; the assertions read what GerarEtiqueta wrote back into the
        ' rows.
        Gerar.GerarEtiqueta(dados, FormatoEtiqueta.A6, False, 0, EtiquetaInformacao.Etiqueta)

        ' validacao 7, Serie 1234, Carta_Porte 345 and Id_Pacote 1; a Barcode that is set stays.
        Assert.Equal("0000712300345001", dados.Rows(0)("Barcode"))
        Assert.Equal("00123400345007705001", dados.Rows(1)("Barcode"))
        ' A service barcode is the same image as the Barcode of a row that holds its code.
        Assert.Equal(dados.Rows(1)("Imagem"), dados.Rows(0)("Imagem_Servico"))
        ' The tracking expected here is the part of row 3's barcode that lies between "620" and
        ' the final "001".
        Assert.Equal("50031223400345", dados.Rows(2)("Tracking"))
        Assert.Equal(dados.Rows(3)("Imagem"), dados.Rows(2)("Imagem_Servico"))
        ' For this carrier the tracking is the whole barcode of row 5, service prefix included.
        Assert.Equal("PQ868401234-345", dados.Rows(4)("Tracking"))
        Assert.Equal(dados.Rows(5)("Imagem"), dados.Rows(4)("Imagem_Servico"))
    End Sub

    <Theory>
    <InlineData("resumo", "", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A6, FormatoEtiqueta.A4, False)>
    <InlineData("cttex", "", EtiquetaInformacao.NotaCobranca, FormatoEtiqueta.A6, FormatoEtiqueta.A4, False)>
    <InlineData("cttex", "", EtiquetaInformacao.AssinaturaDocumentos, FormatoEtiqueta.A6, FormatoEtiqueta.A4, False)>
    <InlineData("cttex", "", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A6, FormatoEtiqueta.A6, True)>
    <InlineData("cttex", "FEMACARGAVOL", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A6, FormatoEtiqueta.A6, False)>
    <InlineData("corre", "", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A4, FormatoEtiqueta.A4, True)>
    <InlineData("ontim", "", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A6, FormatoEtiqueta.A6, True)>
    <InlineData(Nothing, "", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A6, FormatoEtiqueta.A6, True)>
    <InlineData(Nothing, "", EtiquetaInformacao.Etiqueta, FormatoEtiqueta.A4, FormatoEtiqueta.A4, False)>
    Sub OModeloDecideOFormatoEAOrientacao(empresa As String, servico As String, informacao As EtiquetaInformacao, formato As FormatoEtiqueta, formatoEsperado As FormatoEtiqueta, landscapeEsperado As Boolean)
        Dim dados = CartaPorte(empresa)
        ' Only the first row gets Servico; with "FEMACARGAVOL" the cttex A6 label stays portrait
        ' instead of landscape.
        dados.Rows(0)("Servico") = servico
        ' A table without Empresa is an external ("externa") label.
        If empresa Is Nothing Then dados.Columns.Remove("Empresa")
        ' Starting from the opposite value proves that GerarEtiqueta assigned landscape rather
        ' than leaving it.
        Dim landscape = Not landscapeEsperado

        Dim ficheiro = Gerar.GerarEtiqueta(dados, formato, landscape, 0, informacao)

        ' An A6 request comes back as A4 for the summary, for NotaCobranca and for
        ' AssinaturaDocumentos.
        Assert.Equal(formatoEsperado, formato)
        Assert.Equal(landscapeEsperado, landscape)
        Dim pagina = Paginas(New EtiquetaPDFReturn With {.File = ficheiro})
        ' The rendered page must agree with the returned flag: landscape means wider than tall.
        Assert.Equal(landscapeEsperado, pagina.Largura > pagina.Altura)
    End Sub

    <Fact>
    Sub PosicaoDeixaEspacosEmBrancoSoEmA4EDevolveAsLinhas()
        Dim dados = CartaPorte(Nothing)

        ' An A4 page holds three labels: three blank spaces push the waybill to the second page.
        Using doc = Pdf(Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A4, 3)(0))
            Assert.Equal(2, doc.NumberOfPages)
            Assert.DoesNotContain("1234-345", Texto(doc.GetPage(1)))
            Assert.Contains("1234-345", Texto(doc.GetPage(2)))
        End Using
        ' Blank spaces do not change the caller's table: it still has 2 rows, with the first still
        ' 1234-345.
        Assert.Equal(2, dados.Rows.Count)
        Assert.Equal("1234-345", dados.Rows(0)("CartaPorte"))

        ' In A6 the posicao of 3 is ignored, and the first page is still parcel 1.
        Using doc = Pdf(Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A6, 3)(0))
            Assert.Contains("Volume 1 de 2", Texto(doc.GetPage(1)))
        End Using
    End Sub

    <Fact>
    Sub CTTExpressJuntaANotaDeCobrancaEOsDocumentos()
        Dim dados = CartaPorte("cttex")
        ' Marking every row with cash on delivery and a document request makes both extra pages
        ' appear.
        For Each linha As DataRow In dados.Rows
            linha("Empresa_Externa") = "cttex"
            linha("Contra_Reembolso") = True
            linha("Valor") = 25D
            linha("Pedido_Documento") = True
            linha("Pedido_Documento_Observacoes") = "Fatura assinada"
        Next

        ' In A4 everything comes as one document of three pages: label, then the Valor page, then
        ' the documents page. Its name gains _COD_DAC. A copy keeps what this call writes out of
        ' the table that the A6 call uses next.
        Dim a4 = Assert.Single(Gerar.GerarEtiquetaPDF(dados.Copy, FormatoEtiqueta.A4))
        Assert.Equal("1234-345 - CartaPorte_COD_DAC", a4.Nome)
        Using doc = Pdf(a4)
            Assert.Equal(3, doc.NumberOfPages)
            Assert.Contains("Valor a cobrar 25", Texto(doc.GetPage(2)))
            Assert.Contains("Documentos Fatura assinada", Texto(doc.GetPage(3)))
        End Using

        ' In A6 the labels and the two extra pages come back as two separate documents.
        Dim a6 = Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A6)
        Assert.Equal(2, a6.Count)
        Assert.Equal("1234-345 - CartaPorte", a6(0).Nome)
        Assert.Equal(2, Paginas(a6(1)).Paginas)
    End Sub

    <Fact>
    Sub EtiquetasExternasSoParaNumerosComecadosPorZero()
        Dim dados = CartaPorte(Nothing)
        ' Only the first row is external; an external label needs Num_Carta_Porte_Ext to start
        ' with 0.
        dados.Rows(0)("Empresa_Externa") = "envia"
        dados.Rows(0)("Num_Carta_Porte_Ext") = "0123456789"
        dados.Rows(0)("AgenciaEnvialia") = "AG1"
        dados.Rows(0)("CodigoClienteEnvialia") = "CL1"

        ' Position 1 reaches the carrier as 2: the top right quarter of the sheet.
        Dim envia = Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A4, 1)(0)
        Assert.True(envia.Landscape)
        Using doc = Pdf(envia)
            Dim numero = doc.GetPage(1).GetWords.First(Function(w) w.Text = "0123456789")
            Assert.True(numero.BoundingBox.Left > doc.GetPage(1).Width / 2 AndAlso numero.BoundingBox.Bottom > doc.GetPage(1).Height / 2)
            Assert.Contains("AG1", Texto(doc.GetPage(1)))
        End Using

        dados.Rows(0)("Empresa_Externa") = "tipsa"
        ' The tipsa label is a single 152 by 102 page, and its agency text is TIPSA_AGENCY_CODE
        ' rather than the row's AgenciaEnvialia.
        Dim tipsa = Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A6)(0)
        Assert.Equal((1, 152, 102), Paginas(tipsa))
        Assert.Contains("TIPSA_AGENCY_CODE", Texto(tipsa))

        ' A number that does not start with 0 falls back to the generic label.
        dados.Rows(0)("Num_Carta_Porte_Ext") = "9123456789"
        Assert.Contains("Carta de porte 1234-345", Texto(Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A6)(0)))
    End Sub

    <Fact>
    Sub TabelaVaziaRecusadaNaEtiquetaESoComNomeNoResumo()
        Dim vazia = CartaPorte(Nothing)
        vazia.Rows.Clear()

        ' Assert.Throws(Of Exception) passes only for exactly Exception, not a subclass.
        Dim erro = Assert.Throws(Of Exception)(Function() Gerar.GerarEtiquetaPDF(vazia, FormatoEtiqueta.A6))
        Assert.Contains("Carta de Porte não foi encontrada", erro.Message)

        ' The summary of an empty table does not throw: it keeps its name and leaves File as
        ' Nothing.
        Dim resumo = Gerar.GerarEtiquetaPDFResumo(vazia, FormatoEtiqueta.A6)
        Assert.Equal("Resumo", resumo.Nome)
        Assert.Null(resumo.File)
    End Sub

End Class
