''' <summary>
''' Builds a waybill of two parcels for the carrier code given as the argument (none: the generic
''' label), renders its A6 labels and writes each document to "Nome.pdf" in the current folder.
''' </summary>
Public Module Program

    Sub Main(args As String())
        Dim dados = CartaPorte(If(args.Length > 0, args(0), Nothing))
        For Each documento In Gerar.GerarEtiquetaPDF(dados, FormatoEtiqueta.A6)
            ' File holds the PDF as base64, so it is decoded before writing. Nome with ".pdf"
            ' becomes a path relative to the current folder, and WriteAllBytes overwrites a file
            ' that already exists.
            IO.File.WriteAllBytes(documento.Nome & ".pdf", Convert.FromBase64String(documento.File))
            Console.WriteLine(documento.Nome & ".pdf")
        Next
    End Sub

    ''' <summary>Waybill 345 of series 1234 for a carrier code, one row a parcel, as the label path reads it.</summary>
    Public Function CartaPorte(empresa As String) As DataTable
        ' A column added with only a name is a String column; the typed columns follow below.
        Dim dados As New DataTable
        For Each coluna In {"CartaPorte", "Serie", "Barcode", "Tracking", "Empresa", "Servico", "Servico_Ext", "Empresa_Externa", "Num_Carta_Porte_Ext",
                            "NomeDestinatario", "Morada1Destinatario", "CodigoPostalDestinatario", "CidadeDestinatario", "PaisDestinatario", "ISO",
                            "Pedido_Documento_Observacoes", "AgenciaEnvialia", "CodigoClienteEnvialia"}
            dados.Columns.Add(coluna)
        Next
        For Each coluna In {"Carta_Porte", "validacao", "Procedencia", "Destino", "Id_Pacote", "Total_Pacotes"}
            dados.Columns.Add(coluna, GetType(Integer))
        Next
        For Each coluna In {"Contra_Reembolso", "Pedido_Documento", "EntregaSabado", "PermiteDevolucao"}
            dados.Columns.Add(coluna, GetType(Boolean))
        Next
        dados.Columns.Add("Total_Kgs", GetType(Decimal))
        dados.Columns.Add("Valor", GetType(Decimal))
        ' Both image columns start empty; the barcode test expects the label path to fill them
        ' with the same image bytes that other rows hold.
        dados.Columns.Add("Imagem", GetType(Byte()))
        dados.Columns.Add("Imagem_Servico", GetType(Byte()))

        ' Both rows describe the same waybill and differ only in Id_Pacote, so each row is one
        ' parcel, 1 and 2 of Total_Pacotes 2.
        For pacote As Integer = 1 To 2
            Dim linha = dados.NewRow
            ' The text number is Serie and Carta_Porte joined by a dash (1234 and 345 give
            ' 1234-345), kept in step with the next two lines by hand.
            linha("CartaPorte") = "1234-345"
            linha("Serie") = "1234"
            linha("Carta_Porte") = 345
            linha("validacao") = 7
            linha("Procedencia") = 1
            linha("Destino") = 7
            linha("Id_Pacote") = pacote
            linha("Total_Pacotes") = 2
            linha("Total_Kgs") = 12.5D
            linha("Valor") = 0D
            ' Every row gets the same Empresa, so the carrier chosen by the argument applies to
            ' the whole waybill.
            linha("Empresa") = empresa
            linha("Servico_Ext") = "PQ"
            linha("ISO") = "620"
            linha("NomeDestinatario") = "Maria Silva"
            linha("Morada1Destinatario") = "Rua do Souto 12"
            linha("CodigoPostalDestinatario") = "4705"
            linha("CidadeDestinatario") = "Braga"
            linha("PaisDestinatario") = "PT"
            linha("Contra_Reembolso") = False
            linha("Pedido_Documento") = False
            linha("EntregaSabado") = False
            linha("PermiteDevolucao") = False
            ' Columns not set here, such as Barcode, Tracking and Servico, stay DBNull in each new
            ' row.
            dados.Rows.Add(linha)
        Next
        Return dados
    End Function

End Module
