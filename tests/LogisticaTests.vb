''' <summary>
''' Checks each logistics and report generator by decoding the returned PDF and asserting on its
''' page count, its page size in whole millimetres, its extracted words and its images. Small
''' builders assemble the input DataSets and claim objects, so their table positions and column
''' names are the inputs the generators receive. The label tests expect 102 by 40 mm pages, the
''' dispatch order expects 102 by 152 mm, and the claim, price table and terms sheets expect A4.
''' Expected strings use single spaces because extracted words are joined that way, whatever line
''' breaks the layout has.
''' </summary>
Public Class LogisticaTests

    <Fact>
    Sub EtiquetaEntradaCaixaMostraOPackingListESeuCodigoDeBarras()
        Dim resultado = Gerar.GerarEtiquetaEntradaCaixaPDF("PL20261215")

        ' Sizes come back from points: a width of about 289 pt gives 289 × 25.4 / 72 ≈ 101.9,
        ' which CInt rounds to 102.
        Assert.Equal((1, 102, 40), Paginas(resultado))
        Assert.Contains("PL20261215", Texto(resultado))
        Using doc = Pdf(resultado)
            ' The page must hold exactly one image, which the test name takes to be the packing
            ' list's barcode.
            Assert.Single(doc.GetPage(1).GetImages)
        End Using
    End Sub

    <Fact>
    Sub EtiquetasLogisticasUmaPorCaixaOuLinhaPorOrdem()
        Dim caixas As New List(Of Classes.Logistica.clsCaixa) From {New Classes.Logistica.clsCaixa With {.BarCode = "CX001"}, New Classes.Logistica.clsCaixa With {.BarCode = "CX002"}}
        Dim linhas As New DataTable
        For Each coluna In {"CodigoBarras", "CodClienteFinal", "RefArtigo", "Cor"}
            linhas.Columns.Add(coluna)
        Next
        linhas.Rows.Add("PK001", "C10", "R20", "Azul")
        linhas.Rows.Add("PK002", "C11", "R21", "Verde")

        ' There is one page per box from the box list and one per DataTable row, so two boxes and
        ' two rows each give two label pages.
        For Each etiquetas In {Gerar.GerarEtiquetaLogisticaPDF(caixas), Gerar.GerarEtiquetaLogisticaPackingListPDF(linhas)}
            Assert.Equal((2, 102, 40), Paginas(etiquetas))
        Next
        Using doc = Pdf(Gerar.GerarEtiquetaLogisticaPDF(caixas))
            Assert.Contains("CX001", Texto(doc.GetPage(1)))
            Assert.Contains("CX002", Texto(doc.GetPage(2)))
        End Using
        Using doc = Pdf(Gerar.GerarEtiquetaLogisticaPackingListPDF(linhas))
            ' The expected text follows each row's barcode with its values, put after the fixed
            ' words Cliente, Ref. and Cor in column order.
            Assert.Contains("PK001 Cliente C10 Ref. R20 Cor Azul", Texto(doc.GetPage(1)))
            Assert.Contains("PK002 Cliente C11 Ref. R21 Cor Verde", Texto(doc.GetPage(2)))
        End Using
    End Sub

    ''' <summary>An order's header, its lines and its layout (2: by boxes).</summary>
    Private Shared Function PedidoDeExpedicao(layout As Integer) As DataSet
        Dim dados As New DataSet
        ' Table 0 is the header, table 1 the lines and table 2 the layout, and each is reached
        ' only by position.
        dados.Tables.Add().Columns.Add("Numero")
        dados.Tables(0).Rows.Add("PE100")
        Dim linhas = dados.Tables.Add()
        For Each coluna In {"Caixa", "Referencia", "Quantidade"}
            linhas.Columns.Add(coluna)
        Next
        linhas.Rows.Add("1", "REF-A", "4")
        ' Only the layout column is typed Integer; every other value is added as a string.
        dados.Tables.Add().Columns.Add("Layout", GetType(Integer))
        dados.Tables(2).Rows.Add(layout)
        Return dados
    End Function

    <Fact>
    Sub GerarPedidoExpedicaoReportPDFMostraOPedidoESuasLinhas()
        Dim pedido = Gerar.GerarPedidoExpedicaoReportPDF(PedidoDeExpedicao(1))

        Assert.Equal((1, 102, 152), Paginas(pedido))
        ' Layout 1 gives the plain title, followed by the header number and the line's reference
        ' and quantity.
        Assert.Contains("Pedido de expedicao PE100 REF-A 4", Texto(pedido))
        Using doc = Pdf(pedido)
            Assert.Single(doc.GetPage(1).GetImages)
        End Using
    End Sub

    <Fact>
    Sub GerarPedidoExpedicaoReportPDFComDoisEscolheAsCaixasEAceitaSegundaChamada()
        Dim dados = PedidoDeExpedicao(2)

        ' The first result is thrown away, and the assertion reads only the second call on the
        ' same DataSet, which must still give the by-boxes report with the box number.
        Gerar.GerarPedidoExpedicaoReportPDF(dados)
        Dim pedido = Gerar.GerarPedidoExpedicaoReportPDF(dados)

        Assert.Contains("Pedido de expedicao por caixas PE100 Caixa 1 REF-A 4", Texto(pedido))
    End Sub

    ''' <summary>
    ''' Every field the claim sheet prints is filled, and the claim is closed so that a closing date
    ''' appears.
    ''' </summary>
    Private Shared Function CartaComReclamacao() As clsCartas_Porte
        Return New clsCartas_Porte With {.CartaPorte = "1234-345", .NomeCliente = "Joao Lda", .Total_Kgs = 12.5D,
            .Reclamacao = New clsReclamacao With {.Numero = "R7", .Data = #12/1/2026#, .Estado = ReclamacaoEstados.Fechada, .Tipo = New clsReclamacaoTipo With {.Descricao = "Avaria"},
                .DescricaoMercadoria = "Vidros", .ValorMercadoria = 80D, .DataFecho = #12/10/2026#}}
    End Function

    <Fact>
    Sub ImprimirReclamacaoMostraAFichaDaReclamacao()
        Dim ficha = Gerar.ImprimirReclamacao(CartaComReclamacao())

        Assert.Equal("Reclamacao", ficha.Nome)
        Assert.Equal((1, 210, 297), Paginas(ficha))
        Dim conteudo = Texto(ficha)
        ' VB date literals are month/day/year, so the expected closing date puts the day first;
        ' 12.5D and 80D are expected as 12.5 and 80.
        For Each valor In {"Reclamacao: R7", "Carta de porte: 1234-345", "Cliente: Joao Lda", "Estado: Fechada", "Tipo: Avaria", "Mercadoria: Vidros", "Peso: 12.5", "Valor da mercadoria: 80", "Data de fecho: 10-12-2026"}
            Assert.Contains(valor, conteudo)
        Next
    End Sub

    <Fact>
    Sub ImprimirReclamacaoRecusaSemCartaOuReclamacaoEDeixaADataDeFechoVazia()
        Dim semReclamacao = CartaComReclamacao()
        semReclamacao.Reclamacao = Nothing
        For Each carta In {Nothing, semReclamacao}
            ' xUnit's Throws needs the exact type Exception, so a missing carta and a missing
            ' claim must both raise a plain Exception with this message.
            Dim erro = Assert.Throws(Of Exception)(Function() Gerar.ImprimirReclamacao(carta))
            Assert.Contains("Não existe reclação!", erro.Message)
        Next

        Dim aberta = CartaComReclamacao()
        aberta.Reclamacao.DataFecho = Nothing
        ' With no closing date, its label is the last word on the sheet, because nothing follows
        ' it once the words are joined.
        Assert.EndsWith("Data de fecho:", Texto(Gerar.ImprimirReclamacao(aberta)))
    End Sub

    ''' <summary>A price table: weight bands and their prices, then additional costs.</summary>
    Private Shared Function TabelaDePrecos() As DataSet
        Dim dados As New DataSet
        ' The values are strings, and the expected text shows them unchanged, with kg and EUR
        ' around them.
        dados.Tables.Add().Columns.Add("Peso")
        dados.Tables(0).Columns.Add("Preco")
        dados.Tables(0).Rows.Add("5", "7.5")
        dados.Tables.Add().Columns.Add("Descricao")
        dados.Tables(1).Columns.Add("Valor")
        dados.Tables(1).Rows.Add("Portagem", "2")
        Return dados
    End Function

    <Fact>
    Sub ImprimirTabelaMostraPrecosECustos()
        Dim tabela = Gerar.ImprimirTabela(TabelaDePrecos(), "Nacional", False)

        Assert.Equal("Tabela", tabela.Nome)
        Assert.Equal((1, 210, 297), Paginas(tabela))
        Assert.Contains("Tabela UPS Nacional 5 kg 7.5 EUR Custos adicionais Portagem 2 EUR", Texto(tabela))
    End Sub

    <Fact>
    Sub ImprimirTabelaAgrupadaMostraOsCustosNoSubrelatorio()
        ' With the grouped flag True the title changes and the costs come from the subreport, but
        ' the extracted text keeps the same order.
        Assert.Contains("Tabela de precos Nacional 5 kg 7.5 EUR Custos adicionais Portagem 2 EUR", Texto(Gerar.ImprimirTabela(TabelaDePrecos(), "Nacional", True)))
    End Sub

    <Fact>
    Sub GerarAceitacaoTermosEAlertasMostraOTermoEASuaAceitacao()
        Dim registo As New UtilizadorTermoEAlerta With {.Titulo = "Termos 2027", .Versao = "3", .Descricao = "Novas tarifas", .ForcaAceitacao = True,
            .TextoAceitacao = "Li e aceito", .Nome = "Joao", .Codigo = "C1", .Data = #12/1/2026#, .DataAceitacao = #12/2/2026#}

        Dim aceitacao = Gerar.GerarAceitacaoTermosEAlertas(registo)

        Assert.Equal((1, 210, 297), Paginas(aceitacao))
        Dim conteudo = Texto(aceitacao)
        ' A True ForcaAceitacao is expected as the Boolean text True; the two dates are set but
        ' not checked.
        For Each valor In {"Titulo: Termos 2027", "Versao: 3", "Descricao: Novas tarifas", "Aceitacao obrigatoria: True", "Texto de aceitacao: Li e aceito", "Aceite por: Joao", "Codigo: C1"}
            Assert.Contains(valor, conteudo)
        Next
    End Sub

End Class
