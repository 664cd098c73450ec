Namespace Global.Classes

    ''' <summary>
    ''' One rendered document: its name, the PDF as base64, its page format and orientation, and
    ''' how many copies whoever prints it should print.
    ''' </summary>
    Public Class EtiquetaPDFReturn
        Public Property Nome As String
        ''' <summary>
        ''' The PDF as base64 text, decoded with Convert.FromBase64String as Main does; a summary of
        ''' an empty table leaves it Nothing.
        ''' </summary>
        Public Property File As String
        ''' <summary>
        ''' The format of the document actually rendered, which can differ from the one requested: a
        ''' summary asked for in A6 comes back as A4.
        ''' </summary>
        Public Property Format As FormatoEtiqueta
        Public Property Landscape As Boolean
        ''' <summary>
        ''' Defaults to 1 for each new instance; the tests expect 2 on CertificadoAceitacao.
        ''' </summary>
        Public Property Copias As Integer = 1
    End Class

    ''' <summary>
    ''' A4 pages measure 210 by 297 mm and A6 pages 102 by 152 mm in portrait, as the tests read
    ''' them back.
    ''' </summary>
    Public Enum FormatoEtiqueta
        A4
        A6
    End Enum

    ''' <summary>
    ''' Chooses which document GerarEtiqueta renders for a waybill; for cttex, NotaCobranca and
    ''' AssinaturaDocumentos come out A4 portrait even when A6 is requested.
    ''' </summary>
    Public Enum EtiquetaInformacao
        Etiqueta
        NotaCobranca
        AssinaturaDocumentos
    End Enum

    Public Class clsUtilizadores
        Public Property Username As String
        Public Property Nome As String
        Public Property Morada As String
        Public Property Codigo_Postal As String
        Public Property Localidade As String
        Public Property Telefone As String
        Public Property Email As String
    End Class

    ''' <summary>
    ''' GerarFechoDia takes one as the destination printed on the collector guide, and Nothing gives
    ''' a default destination.
    ''' </summary>
    Public Class clsMorada
        Public Property Nome As String
        Public Property Morada1 As String
        Public Property CodigoPostal As String
        Public Property Cidade As String
        Public Property Pais As String
        Public Property Telefone As String
        Public Property Email As String
    End Class

    ''' <summary>
    ''' Header of a session. ImprimirSessao is expected to leave out CartasPorte whose
    ''' ServicoExternoEmpresa belongs to another company.
    ''' </summary>
    Public Class SessaoPicagem
        Public Property Sessao As String
        Public Property Operador As String
        Public Property Empresa As String
        Public Property EmpresaNome As String
        Public Property Data As Date
        Public Property DataImpressao As Date
        Public Property Filial As String
        ''' <summary>
        ''' There is no initializer, so this stays Nothing until a list is assigned.
        ''' </summary>
        Public Property CartasPorte As List(Of SessaoPicagemCartaPorte)
    End Class

    ''' <summary>
    ''' GerarCTTFecho groups these by ServicoExterno regardless of letter case and totals
    ''' TotalVolumes and Peso for each group.
    ''' </summary>
    Public Class SessaoPicagemCartaPorte
        Public Property Serie As String
        Public Property Carta_Porte As Integer
        Public Property Data As Date
        Public Property Cliente As String
        Public Property Destinatario As String
        Public Property Destino As String
        Public Property MoradaDestinatario As String
        Public Property PaisDestinatario As String
        Public Property TotalVolumes As Integer
        Public Property Peso As Decimal
        Public Property Servico As String
        Public Property CartaPorteExt As String
        Public Property Observacoes As String
        ''' <summary>
        ''' This is an amount, while the waybill table keeps a Boolean Contra_Reembolso with the
        ''' amount in Valor.
        ''' </summary>
        Public Property ContraReembolso As Decimal
        Public Property ServicoExterno As String
        Public Property ServicoExternoEmpresa As String
    End Class

    Namespace Logistica
        Public Class clsCaixa
            Public Property BarCode As String
        End Class
    End Namespace

    Public Class clsCartas_Porte
        Public Property CartaPorte As String
        Public Property NomeCliente As String
        Public Property Total_Kgs As Decimal
        Public Property BrarotraPro As String
        ''' <summary>
        ''' This stays Nothing until a complaint is attached.
        ''' </summary>
        Public Property Reclamacao As clsReclamacao
    End Class

    Public Class clsReclamacao
        Public Property Numero As String
        ''' <summary>
        ''' Data and DataFecho are nullable and hold no value until set, unlike the plain Date
        ''' fields of the other classes.
        ''' </summary>
        Public Property Data As Date?
        Public Property Tipo As clsReclamacaoTipo
        Public Property TipoEmbalagem As clsTipoEmbalagem
        Public Property Estado As ReclamacaoEstados
        Public Property Descricao As String
        Public Property DescricaoMercadoria As String
        Public Property PesoDanificado As Decimal
        Public Property ValorMercadoria As Decimal
        Public Property ValorMercadoriaDanificada As Decimal
        Public Property ValorOperador As Decimal
        Public Property ProcessoOperador As String
        Public Property FaturaOperador As String
        Public Property ValorCliente As Decimal
        Public Property FaturaCliente As String
        Public Property CartaPorteReposicao As String
        Public Property CartaPorteDevolucao As String
        Public Property ObservacoesFecho As String
        Public Property DataFecho As Date?
    End Class

    Public Class clsReclamacaoTipo
        Public Property Descricao As String
    End Class

    Public Class clsTipoEmbalagem
        Public Property Descricao As String
    End Class

    ''' <summary>
    ''' Aberta is 0, the value that Estado holds in a new clsReclamacao.
    ''' </summary>
    Public Enum ReclamacaoEstados
        Aberta
        Fechada
    End Enum

    Public Class UtilizadorTermoEAlerta
        Public Property Codigo As String
        Public Property Nome As String
        Public Property Versao As String
        Public Property Titulo As String
        Public Property Data As Date
        Public Property Descricao As String
        Public Property ForcaAceitacao As Boolean
        Public Property TextoAceitacao As String
        ''' <summary>
        ''' A plain Date, so until assigned it holds Date.MinValue rather than Nothing.
        ''' </summary>
        Public Property DataAceitacao As Date
    End Class

    ''' <summary>A pickup on a courier's guide.</summary>
    Public Class Recolha
        ''' <summary>
        ''' The courier pickup guide prints one line for each pickup with these five fields in this
        ''' order.
        ''' </summary>
        Public Property Cliente As String
        Public Property Morada As String
        Public Property CodigoPostal As String
        Public Property Localidade As String
        Public Property Volumes As Integer
    End Class

    ''' <summary>A cash-on-delivery delivery on a courier's list.</summary>
    Public Class clsEstafetasEntregasCOD
        Public Property Estafeta As String
        Public Property CartaPorte As String
        Public Property Destinatario As String
        ''' <summary>
        ''' The cash-on-delivery guides print this with EUR after it.
        ''' </summary>
        Public Property Valor As Decimal
    End Class

End Namespace
