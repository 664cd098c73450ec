''' <summary>
''' Checks the day and session closing documents of Gerar and the courier guides, reading their PDFs
''' back through Pdf, Paginas and Texto. Dia turns the day's waybills into a table of CartaPorte
''' rows plus the closing columns, one row for each carrier passed in, numbered CP0, CP1 with
''' external numbers EXT0, EXT1. CartaDaSessao builds a session waybill with a fixed recipient and
''' destination. Expected strings span several cells of one printed line, so they rely on Texto
''' joining words in reading order. GerarFechoDia sends cttex rows, in any letter case, to the
''' carrier's closing pages and removes them from the caller's table, while the rest go to the
''' internal close.
''' </summary>
Public Class FechosTests

    ''' <summary>
    ''' Its Username and Nome are expected on the internal close page, before each waybill.
    ''' </summary>
    Private ReadOnly Cliente As New clsUtilizadores With {.Username = "joao", .Nome = "Joao Lda", .Morada = "Rua Nova 1", .Codigo_Postal = "4700-001", .Localidade = "Braga"}

    ''' <summary>The day's waybills: one row a waybill, CTT Express ones marked as such.</summary>
    Private Shared Function Dia(ParamArray empresasExternas As String()) As DataTable
        ' Clearing keeps the columns of CartaPorte so that rows copied from a fresh table fit
        ' them.
        Dim dados = CartaPorte(Nothing)
        dados.Rows.Clear()
        For Each coluna In {"Nome_Cliente", "Morada2Destinatario", "ServicoExterno"}
            dados.Columns.Add(coluna)
        Next
        dados.Columns.Add("Data", GetType(Date))
        For i As Integer = 0 To empresasExternas.Length - 1
            ' Each row is a copy of a fresh first row, so Empresa is Nothing and the other values
            ' are the sample ones.
            Dim linha = dados.Rows.Add(CartaPorte(Nothing).Rows(0).ItemArray)
            linha("CartaPorte") = "CP" & i
            linha("Num_Carta_Porte_Ext") = "EXT" & i
            ' Nothing marks an internal waybill; "cttex" and "CTTEX" both count as the carrier's
            ' in the tests below.
            linha("Empresa_Externa") = empresasExternas(i)
            linha("ServicoExterno") = "EXP"
        Next
        Return dados
    End Function

    Private Shared Function CartaDaSessao(numero As String, servico As String, volumes As Integer, peso As Decimal, Optional empresa As String = "CTTEX") As SessaoPicagemCartaPorte
        ' Empresa defaults to CTTEX, the value that ImprimirSessao leaves out of a session of
        ' another company.
        Return New SessaoPicagemCartaPorte With {.CartaPorteExt = numero, .Destinatario = "Maria Silva", .Destino = "4705 Braga", .ServicoExterno = servico, .TotalVolumes = volumes, .Peso = peso, .ServicoExternoEmpresa = empresa}
    End Function

    <Fact>
    Sub GerarFechoDiaLevaAsCartasCTTAoSeuFechoEAsOutrasAoFechoInterno()
        ' One cttex row and one internal row give both the carrier's pages and the internal close.
        Dim dados = Dia("cttex", Nothing)

        Dim fecho = Gerar.GerarFechoDia(dados, #12/15/2026#, Cliente, New clsMorada With {.Nome = "Centro Porto"})

        Assert.Equal("FechodoDia", fecho.Nome)
        Using doc = Pdf(fecho)
            ' Three pages: the collector guide, the carrier's list holding EXT0, and the internal
            ' close holding CP1.
            Assert.Equal(3, doc.NumberOfPages)
            Assert.Contains("Guia coletora Sessao joao2", Texto(doc.GetPage(1)))
            Assert.Contains("Destinatario Centro Porto", Texto(doc.GetPage(1)))
            Assert.Contains("EXT0 Maria Silva", Texto(doc.GetPage(2)))
            Assert.Contains("Cliente joao Joao Lda CP1 Maria Silva", Texto(doc.GetPage(3)))
        End Using
        ' After the call only the internal row is left in the table.
        Assert.Equal("CP1", Assert.Single(dados.Rows.Cast(Of DataRow))("CartaPorte"))
    End Sub

    <Fact>
    Sub GerarFechoDiaSoComCTTNaoDaFechoInternoESemCentroUsaODeBraga()
        ' With no address given, a default destination is printed; with only cttex rows there is
        ' no internal close page.
        Dim fecho = Gerar.GerarFechoDia(Dia("CTTEX", "cttex"), #12/15/2026#, Cliente, Nothing)

        Using doc = Pdf(fecho)
            Assert.Equal(2, doc.NumberOfPages)
            Assert.Contains("Destinatario OBR-CO Braga Parque Comercial dos Esporões 4705-475 Braga", Texto(doc.GetPage(1)))
            Assert.DoesNotContain("Fecho do dia", Texto(fecho))
        End Using
    End Sub

    <Fact>
    Sub GerarFechoDiaSemCTTDaSoOFechoInternoComOSeuNome()
        Dim fecho = Gerar.GerarFechoDia(Dia(Nothing, "gls"), #12/15/2026#, Cliente, Nothing)

        ' Without cttex rows the result carries no name and is only the internal close, on one A4
        ' page.
        Assert.Null(fecho.Nome)
        Assert.Equal((1, 210, 297), Paginas(fecho))
        Assert.Contains("CP0 Maria Silva 4705 Braga 2 12.5 kg CP1", Texto(fecho))
    End Sub

    <Fact>
    Sub GerarCTTFechoDaGuiaECertificadoPorServicoComOsSeusTotais()
        Dim sessao As New SessaoPicagem With {.Sessao = "S1", .EmpresaNome = "CTT Express", .CartasPorte = New List(Of SessaoPicagemCartaPorte) From {
            CartaDaSessao("A1", "EXP", 3, 1.5D), CartaDaSessao("B1", "eco", 1, 4D), CartaDaSessao("A2", "exp", 2, 2D)}}
        Dim morada As New clsMorada With {.Nome = "Centro"}

        Dim documentos = Gerar.GerarCTTFecho(sessao, morada, morada)

        ' One guide and one certificate are expected for each service. EXP and exp form one group,
        ' taken first, and eco forms another.
        Assert.Equal({"GuiaColectora", "CertificadoAceitacao", "GuiaColectora", "CertificadoAceitacao"}, documentos.Select(Function(d) d.Nome))
        ' Each certificate asks for 2 copies; each guide keeps the default of 1.
        Assert.Equal({1, 2, 1, 2}, documentos.Select(Function(d) d.Copias))
        ' The first guide totals EXP and exp: 3 + 2 = 5 volumes and 1.5 + 2 = 3.5 kg.
        Assert.Contains("Volumes 5 Peso total 3.5 kg", Texto(documentos(0)))
        Assert.Contains("A1 Maria Silva 4705 Braga 3 1.5 kg A2", Texto(documentos(1)))
        Assert.Contains("Volumes 1 Peso total 4 kg", Texto(documentos(2)))
        ' The eco certificate lists only B1.
        Assert.DoesNotContain("A1", Texto(documentos(3)))
    End Sub

    <Fact>
    Sub ImprimirSessaoListaSoAsCartasDaEmpresaDaSessao()
        Dim sessao As New SessaoPicagem With {.Sessao = "S2", .Empresa = "CASAV", .EmpresaNome = "Casa", .CartasPorte = New List(Of SessaoPicagemCartaPorte) From {
            CartaDaSessao("C1", "EXP", 1, 1D, "Casa"), CartaDaSessao("X1", "EXP", 1, 1D, "CTTEX")}}

        Dim certificado = Gerar.ImprimirSessao(sessao)

        Assert.Equal("CertificadoAceitacao", certificado.Nome)
        Assert.Equal((1, 210, 297), Paginas(certificado))
        Dim conteudo = Texto(certificado)
        Assert.Contains("Certificado de aceitacao Casa Sessao S2 C1 Maria Silva", conteudo)
        ' The CTTEX waybill is left out of the Casa session.
        Assert.DoesNotContain("X1", conteudo)
    End Sub

    <Fact>
    Sub GerarGuiaEsperaLevantamentoListaAsCartas()
        Dim guia = Gerar.GerarGuiaEsperaLevantamento(Dia(Nothing, Nothing))

        Assert.Equal((1, 210, 297), Paginas(guia))
        Assert.Contains("Guia de espera de levantamento CP0 Maria Silva 4705 Braga 2 CP1", Texto(guia))
    End Sub

    <Fact>
    Sub GuiasDoEstafetaListamAsRecolhasDeUmaListaEDeUmaTabela()
        ' The same guide is built from a list of Recolha and, in the next lines, from a table of
        ' text columns.
        Dim recolhas As New List(Of Recolha) From {New Recolha With {.Cliente = "Loja Azul", .Morada = "Rua A", .CodigoPostal = "4700", .Localidade = "Braga", .Volumes = 3}}
        Dim tabela As New DataTable
        For Each coluna In {"Cliente", "Morada", "CodigoPostal", "Localidade", "Volumes"}
            tabela.Columns.Add(coluna)
        Next
        ' Volumes is text here because the columns were added without a type.
        tabela.Rows.Add("Loja Verde", "Rua B", "4800", "Guimaraes", "1")

        Dim guia = Gerar.GerarGuiaEstafetaRecolhas("Rui", #12/15/2026#, recolhas)
        Dim guia2 = Gerar.GerarGuiaEstafetaRecolhas2("Rui", #12/15/2026#, tabela)

        Assert.Equal((1, 210, 297), Paginas(guia))
        Assert.Contains("Recolhas de Rui Dia 12/15/2026", Texto(guia))
        Assert.Contains("Loja Azul Rua A 4700 Braga 3", Texto(guia))
        Assert.Contains("Loja Verde Rua B 4800 Guimaraes 1", Texto(guia2))
    End Sub

    <Fact>
    Sub GuiasDeEntregasCODListamAsEntregasDoEstafetaEDeTodos()
        Dim entregas As New List(Of clsEstafetasEntregasCOD) From {
            New clsEstafetasEntregasCOD With {.Estafeta = "Rui", .CartaPorte = "CP7", .Destinatario = "Maria Silva", .Valor = 30D},
            New clsEstafetasEntregasCOD With {.Estafeta = "Ana", .CartaPorte = "CP8", .Destinatario = "Pedro Costa", .Valor = 12.5D}}

        ' Take(1) passes only the first entry, so the courier's guide lists one delivery.
        Dim doEstafeta = Gerar.GerarGuiaEntregasCOD("Rui", #12/15/2026#, entregas.Take(1).ToList)
        Dim todos = Gerar.GerarGuiaEntregasCODTodos(#12/15/2026#, entregas)

        Assert.Equal((1, 210, 297), Paginas(doEstafeta))
        Assert.Contains("Entregas com cobranca de Rui", Texto(doEstafeta))
        Assert.Contains("Rui CP7 Maria Silva 30 EUR", Texto(doEstafeta))
        ' The guide for all couriers lists every entry in list order, each with its Valor in EUR.
        Assert.Contains("Rui CP7 Maria Silva 30 EUR Ana CP8 Pedro Costa 12.5 EUR", Texto(todos))
    End Sub

End Class
