' Builds label and report PDFs. Each method loads an embedded RDLC template into a ReportViewer's
' LocalReport, feeds it a DataTable, a list or parameters, renders it to PDF and returns the bytes
' as Base64 in an EtiquetaPDFReturn. Before label rows are rendered, Criar_BarCodes draws Code 128
' or Code 39 images with iTextSharp and stores them in each row as PNG bytes; the padding helpers
' build the fixed-width codes. The public GerarEtiquetaPDF passes each request through a private
' overload, which may trim the table, call an external client for some rows, or fall back to
' GerarEtiqueta. Several results are joined by MerdePDF through concatAndAddContent. Many methods
' take the DataTable ByRef and change it in place (new columns, blank padding rows, removed rows),
' so the order of calls on one table matters.
Imports Classes
Imports iTextSharp.text.pdf
Imports iTextSharp.text
Imports System.IO
Imports System.Drawing
Imports Microsoft.Reporting.WinForms
Imports Integration.Fornecedores.Tipsa
Imports Integration.Fornecedores.Envialia

''' <summary>
''' Every member is Shared and the class keeps no fields, so each call creates its own ReportViewer
''' and barcode objects and shares nothing between calls.
''' </summary>
Public Class Gerar

#Region "Geral"

    ''' <summary>
    ''' Returns a three-digit code taken from a postal code. For "pt" a leading zero is added first,
    ''' and then characters 3 to 5 of a five-character code are used. Example: Pais "PT", CP "1234"
    ''' gives "01234" and then "234"; Pais "ES", CP "28001" gives "001". Any other length gives "0",
    ''' which pads to "000".
    ''' </summary>
    Private Shared Function Trata_CP(ByVal Pais As String, ByVal CP As String) As String

        ' Empty country or empty postal code short-circuits to the same "000" that an unusable
        ' length produces later.
        If Pais = "" OrElse CP = "" Then Return "000"

        ' The country check ignores case, so "PT" and "pt" both get the extra leading zero that
        ' turns a four-digit code into five.
        If Pais.ToLower = "pt" Then CP = "0" & CP

        Dim Resultado As String = "0"
        ' Only exactly five characters are sliced; a six-character or three-character code falls
        ' through with "0".
        If CP.Length = 5 Then Resultado = CP.Substring(2, 3)

        Return Tratar_Inteiros(Resultado, 3)

    End Function

    ''' <summary>
    ''' Left-pads with zeros to a fixed width and cuts longer input from the right, keeping the
    ''' leading characters. Example: ("42", 5) gives "00042" and ("123456", 3) gives "123".
    ''' Criar_BarCodes and the label codes rely on this for their fixed-width fields.
    ''' </summary>
    Private Shared Function Tratar_Inteiros(ByVal Texto As String, ByVal Tamanho As Integer) As String


        ' In VB, comparing a String with Nothing is also true for "", so both cases become "" and
        ' the loop below returns all zeros, for example "000" for width 3.
        If Texto = Nothing Then Texto = ""
        If Texto.Length > Tamanho Then Texto = Texto.Substring(0, Tamanho)

        Do While Texto.Length < Tamanho
            Texto = "0" & Texto
        Loop

        Return Texto
    End Function

    ''' <summary>
    ''' Same padding as Tratar_Inteiros, but overlong input keeps its rightmost characters. Example:
    ''' ("12345", 3) gives "345", while Tratar_Inteiros would give "123".
    ''' </summary>
    Private Shared Function Tratar_Inteiros_Invertidos(ByVal Texto As String, ByVal Tamanho As Integer) As String

        If Texto = Nothing Then Texto = ""
        If Texto.Length > Tamanho Then Texto = Texto.Substring(Texto.Length - Tamanho)

        Do While Texto.Length < Tamanho
            Texto = "0" & Texto
        Loop

        Return Texto
    End Function

    ''' <summary>
    ''' Pads on the right with zeros instead of the left, after trimming and flattening line breaks.
    ''' Example: ("12", 4) gives "1200" and ("123456", 4) gives "1234". The "redur" barcode uses
    ''' this to give the postal code a fixed width.
    ''' </summary>
    Private Shared Function Tratar_Inteiros_Invertidos2(ByVal Texto As String, ByVal Tamanho As Integer) As String

        Texto = If(String.IsNullOrEmpty(Texto), "", Texto)
        ' Trimming comes before the length check, so surrounding spaces never use up the width.
        Texto = Texto.TrimEnd.TrimStart
        ' Both CRLF and lone LF become a single space, so the result stays on one line inside a
        ' fixed-width field.
        Texto = Texto.Replace(Environment.NewLine, " ").Replace(vbLf, " ")


        If Texto.Length > Tamanho Then Texto = Texto.Substring(0, Tamanho)

        Do While Texto.Length < Tamanho
            Texto = Texto & "0"
        Loop

        Return Texto
    End Function

    ''' <summary>
    ''' Builds a fixed-width text field: it trims, flattens line breaks, cuts to Tamanho and pads on
    ''' the right with spaces. Example: ("ab", 4) gives "ab  " and ("abcdef", 4) gives "abcd"; null
    ''' or empty gives Tamanho spaces.
    ''' </summary>
    Private Shared Function Controla_String(ByVal Texto As String, ByVal Tamanho As Integer) As String

        Texto = If(String.IsNullOrEmpty(Texto), "", Texto)
        Texto = Texto.TrimEnd.TrimStart
        Texto = Texto.Replace(Environment.NewLine, " ").Replace(vbLf, " ")

        Dim Resultado As String = IIf(String.IsNullOrEmpty(Texto), "", Texto)

        If Resultado.Length > Tamanho Then Resultado = Resultado.Substring(0, Tamanho)

        Do While Resultado.Length < Tamanho
            Resultado = Resultado & " "
        Loop

        Return Resultado
    End Function

    ''' <summary>
    ''' Fills, for every row, N_linha, Barcode (when empty), Tracking and Imagem. For the company
    ''' keys it recognises, it also fills Imagem_Servico with a second barcode in that company's
    ''' layout. The table is changed in place and these values stay after GerarEtiqueta returns. The
    ''' columns Barcode, Tracking, Imagem and Imagem_Servico, plus the ones each case reads, must
    ''' already exist; only N_linha is added here.
    ''' </summary>
    Private Shared Sub Criar_BarCodes(ByRef dados As DataTable)


        ' N_linha is added as Int32 only when absent, so calling this again on the same table
        ' renumbers rows instead of failing on a duplicate column.
        If Not dados.Columns.Contains("N_linha") Then dados.Columns.Add(New DataColumn("N_linha", Type.GetType("System.Int32")))

        'Informação Barcode 128
        Dim barcode128 As New iTextSharp.text.pdf.Barcode128
        ' One Barcode128 instance is reused for every image, and only Code changes between
        ' drawings. Extended allows the full character set. With Size 25, Baseline is 25 and
        ' BarHeight is 25 * 2.5 = 62.5. N sets the wide-to-narrow bar ratio.
        With barcode128
            .Extended = True
            .Size = 25
            .Baseline = .Size
            .BarHeight = .Size * 2.5
            .N = 5.0F
        End With

        ' The Code 39 settings are used only by the "cttex" case. With Size 28, BarHeight is 70.
        ' GenerateChecksum adds a check character, and ChecksumText and StartStopText print that
        ' character and the start/stop marks under the bars.
        Dim Barcode39 As New Barcode39
        With Barcode39
            .Extended = True
            .Size = 28
            .Baseline = .Size
            .BarHeight = .Size * 2.5
            .N = 5.0F
            .ChecksumText = True
            .GenerateChecksum = True
            .StartStopText = True
        End With

        ' The numbering starts at 1 and follows the table's row order at the moment of the call.
        Dim N_linha As Integer = 1


        ' Each row is processed independently. A missing column or a value that cannot be
        ' converted in any row throws and stops the remaining rows.
        For Each linha As DataRow In dados.Rows
            linha("N_linha") = N_linha
            N_linha += 1


            ' A missing Barcode is built from four zero-padded fields, 5+3+5+3 = 16 characters.
            ' Example: validacao 7, Serie 1, Carta_Porte 123, Id_Pacote 2 give "0000700100123002".
            ' An existing Barcode is kept as is.
            If linha("Barcode") Is DBNull.Value Then linha("Barcode") =
                Tratar_Inteiros(linha("validacao"), 5) &
                Tratar_Inteiros(linha("Serie"), 3) &
                Tratar_Inteiros(linha("Carta_Porte"), 5) &
                Tratar_Inteiros(linha("Id_Pacote"), 3)

            ' Tracking defaults to the Barcode value. Only the "corre" and "redur" cases below
            ' give it another value.
            linha("Tracking") = linha("Barcode")

            'Mark - Imagem Identificação (Barcode)
            Using Stream As New MemoryStream()
                ' The generic Code 128 image of Barcode goes into Imagem for every row, whatever
                ' the company. Imagem_Servico is left untouched for companies not listed below.
                barcode128.Code = linha("Barcode")
                Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                bm.Dispose()
                linha("Imagem") = Stream.GetBuffer
            End Using

            ' The company key is lowercased, so "OCHOA" and "ochoa" match the same case. A null
            ' Empresa becomes "", matches no case and leaves Imagem_Servico unset.
            Select Case If(linha("Empresa") Is DBNull.Value, "", linha("Empresa").ToString.ToLower)

                Case "ochoa"
                    'Mark - Ochoa
                    Using Stream As New MemoryStream()
                        ' Each null column is replaced before padding. Procedencia and Serie
                        ' become "", so they pad to zeros, and Destino and ID_Pacote become "0".
                        Dim Identificacao As String = Tratar_Inteiros(IIf(linha("Procedencia") Is DBNull.Value, "", linha("Procedencia")), 3)
                        ' Serie keeps its last three characters and carta_porte is padded to five,
                        ' for example Serie "A12" and carta_porte 45 give "A1200045".
                        Dim Cliente_Destino As String = Tratar_Inteiros_Invertidos(IIf(linha("Serie") Is DBNull.Value, "", linha("serie")), 3) & Tratar_Inteiros(IIf(linha("carta_porte") Is DBNull.Value, "", linha("carta_porte")), 5)
                        Dim Area_Viaje As String = Tratar_Inteiros(IIf(linha("Destino") Is DBNull.Value, "0", linha("Destino")), 3)
                        Dim CP As String = Trata_CP(IIf(linha("PaisDestinatario") Is DBNull.Value, "", linha("PaisDestinatario")), IIf(linha("CodigoPostalDestinatario") Is DBNull.Value, "", linha("CodigoPostalDestinatario")))
                        Dim Num_bulto As String = Tratar_Inteiros(IIf(linha("ID_Pacote") Is DBNull.Value, "0", linha("ID_Pacote")), 3)


                        ' The code is 3+8+3+3+3 = 20 characters. Example: Procedencia 1, Serie 7,
                        ' carta_porte 45, Destino 12, Pais "PT" with CP "1234", package 2 give
                        ' "001" "00700045" "012" "234" "002", which is "00100700045012234002".
                        barcode128.Code = Identificacao & Cliente_Destino & Area_Viaje & CP & Num_bulto
                        Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                        bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                        bm.Dispose()
                        linha("Imagem_Servico") = Stream.GetBuffer
                    End Using

                Case "trans"
                    'Mark - Transporta2
                    Using Stream As New MemoryStream()
                        ' For "trans" the service image draws the same Barcode value as Imagem, so
                        ' the two images match.
                        barcode128.Code = linha("Barcode")
                        Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                        bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                        bm.Dispose()
                        linha("Imagem_Servico") = Stream.GetBuffer
                    End Using
                Case "cttex"
                    'Mark - CTT Expresso
                    Using Stream As New MemoryStream()

                        'Code 39
                        Barcode39.Code = linha("Barcode")

                        ' For "cttex" only, the service image is drawn as Code 39 with a generated
                        ' check character, from the same Barcode text.
                        Dim bm = Barcode39.CreateDrawingImage(Color.Black, Color.White)

                        bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                        bm.Dispose()

                        linha("Imagem_Servico") = Stream.GetBuffer
                    End Using

                Case "corre"
                    'Mark - Correos
                    Using Stream As New MemoryStream()
                        ' For "corre" Tracking is replaced by Servico_Ext followed by the fixed
                        ' digits "8684", a "0" and CartaPorte. The barcode encodes this new
                        ' Tracking, so Tracking no longer equals Barcode for these rows.
                        linha("Tracking") = linha("Servico_Ext") & "8684" & "0" & linha("CartaPorte")
                        barcode128.Code = linha("Tracking")

                        Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)

                        bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                        bm.Dispose()
                        linha("Imagem_Servico") = Stream.GetBuffer
                    End Using
                Case "redur"
                    'Mark - Redur
                    Using Stream As New MemoryStream()
                        ' The package number is padded to three digits, with a null value treated
                        ' as "0", so "2" becomes "002" at the end of the code.
                        Dim ID_Pacote As String = Tratar_Inteiros(IIf(linha("ID_Pacote") Is DBNull.Value, "0", linha("ID_Pacote")), 3)
                        Dim Cliente_Destino As String = Tratar_Inteiros_Invertidos(IIf(linha("Serie") Is DBNull.Value, "", linha("serie")), 3) & Tratar_Inteiros(IIf(linha("carta_porte") Is DBNull.Value, "", linha("carta_porte")), 5)

                        ' For "redur" Tracking becomes the fixed prefix "500312" plus the
                        ' eight-character series and carta_porte block built as in the "ochoa"
                        ' case.
                        linha("Tracking") = "500312" & Cliente_Destino
                        barcode128.Code = "1"
                        ' When ISO is "620" the postal code is cut or right-padded to 4
                        ' characters, otherwise to 5, and then right-padded with zeros to 7.
                        ' Examples: ISO "620" with "1234" gives "1234000"; another ISO with
                        ' "28001" gives "2800100".
                        barcode128.Code &= Tratar_Inteiros_Invertidos2(If(linha("ISO").ToString = "620", Tratar_Inteiros_Invertidos2(linha("CodigoPostalDestinatario").ToString, 4), Tratar_Inteiros_Invertidos2(linha("CodigoPostalDestinatario").ToString, 5)), 7)
                        ' One flag digit: "1" when Valor is non-zero, "0" otherwise. A null Valor
                        ' would fail this comparison.
                        barcode128.Code &= If(linha("Valor") <> 0, "1", "0")
                        barcode128.Code &= linha("ISO")
                        barcode128.Code &= linha("Tracking")
                        ' The final code is "1", 7 postal characters, the flag, ISO, the
                        ' 14-character Tracking and the 3-digit package number, in that order.
                        barcode128.Code &= ID_Pacote
                        Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                        bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                        bm.Dispose()
                        linha("Imagem_Servico") = Stream.GetBuffer
                    End Using
                Case "txt"
                    'Mark - Txt
                    Using Stream As New MemoryStream()
                        ' For "txt" Tracking is reset to Barcode and the service image repeats it.
                        linha("Tracking") = linha("Barcode")
                        barcode128.Code = linha("Tracking")
                        Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)

                        bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                        bm.Dispose()
                        linha("Imagem_Servico") = Stream.GetBuffer
                    End Using

            End Select
        Next

    End Sub

    ''' <summary>
    ''' Renders one PDF for the whole table and returns it as Base64. It changes three things the
    ''' caller sees: Formato (forced to A4 for some templates), Landscape (set per template) and
    ''' dados (barcode columns, and blank rows added and then removed). Empresa and Servico are read
    ''' from the first row only, so a mixed table is rendered entirely with the first row's
    ''' template.
    ''' </summary>
    Public Shared Function GerarEtiqueta(ByRef dados As DataTable, ByRef Formato As FormatoEtiqueta, ByRef Landscape As Boolean, Posicao As Integer, Informacao As EtiquetaInformacao) As String

        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Dim Empresa As String = ""

            If dados.Rows.Count > 0 Then
                ' If the table has no Empresa column, the key becomes "externa", which skips
                ' Criar_BarCodes and selects the "externa" template. A null value in the first row
                ' gives "" and falls to the default template. An empty table leaves "" as well.
                Empresa = If(Not dados.Columns.Contains("Empresa"), "externa", If(dados.Rows(0)("Empresa") Is DBNull.Value, "", dados.Rows(0)("Empresa").ToString.ToLower))
            End If

            Dim Servico As String = ""
            If dados.Rows.Count > 0 Then
                ' Servico follows the same rule. It only chooses between templates in the "cttex"
                ' and "expre" cases.
                Servico = If(Not dados.Columns.Contains("Servico"), "externa", If(dados.Rows(0)("Servico") Is DBNull.Value, "", dados.Rows(0)("Servico").ToString.ToLower))
            End If

            ' A6 output always starts at the first slot; Posicao only has an effect for other
            ' formats.
            Posicao = If(Formato = FormatoEtiqueta.A6, 0, Posicao)

            'Defenição de Template
            If Informacao = EtiquetaInformacao.Etiqueta Then

                ' Blank leading rows are inserted only for the Etiqueta document. Other documents
                ' render the rows as given, with no padding and no barcode pass.
                If Empresa <> "externa" Then

                    ' Barcodes are created before the blank rows are inserted, so padding rows get
                    ' no N_linha, barcode or image.
                    Criar_BarCodes(dados)

                    ' Posicao blank rows are inserted at index 0, so the first real row lands in
                    ' slot Posicao + 1. Example: Posicao 2 puts two blanks first and the real
                    ' labels start on the third slot of the page. The fields set here give the
                    ' blanks non-null values in those columns.
                    For x As Integer = 0 To Posicao - 1
                        Dim drEmpty As DataRow = dados.NewRow()
                        drEmpty("Carta_Porte") = -1
                        drEmpty("Contra_Reembolso") = False
                        drEmpty("Pedido_Documento") = False
                        drEmpty("EntregaSabado") = False
                        drEmpty("PermiteDevolucao") = False
                        dados.Rows.InsertAt(drEmpty, 0)
                    Next
                Else
                    'Mark - CP Etiquetas online
                    For x As Integer = 0 To Posicao - 1
                        ' Without a company column the blank rows carry no values at all; only the
                        ' count of rows at the top matters.
                        Dim drEmpty As DataRow = dados.NewRow()
                        dados.Rows.InsertAt(drEmpty, 0)
                    Next
                End If


            End If

            'Definição de Landa
            Landscape = False
            ' Landscape was reset to False just above, so it is True only when one of the branches
            ' below sets it.
            Select Case Empresa
                Case "ochoa"
                    ' Most companies follow the same pattern: the A4 value of Formato selects the
                    ' full-page template, and any other value selects the _A6 template.
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Ochoa.rdlc", "TransReports.Carta_Porte_Ochoa_A6.rdlc")

                Case "cttex"
                    ' The payment note and the document-signature sheet have their own templates
                    ' and always use A4, overriding the caller's format through the ByRef
                    ' parameter.
                    If Informacao = EtiquetaInformacao.NotaCobranca Then
                        Report.LocalReport.ReportEmbeddedResource = "TransReports.Carta_Porte_CTTExpresso_Cobranca.rdlc"
                        Formato = FormatoEtiqueta.A4
                    ElseIf Informacao = EtiquetaInformacao.AssinaturaDocumentos Then
                        Report.LocalReport.ReportEmbeddedResource = "TransReports.Carta_Porte_CTTExpresso_DACs.rdlc"
                        Formato = FormatoEtiqueta.A4
                    Else


                        ' The two cargo service codes use one shared template. Only the general
                        ' "cttex" label sets Landscape, so cargo labels stay portrait.
                        If Servico.ToUpper = "FEMACARGAPLT" Then
                            Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_CTTExpresso_Cargo.rdlc", "TransReports.Carta_Porte_CTTExpresso_Cargo_A6.rdlc")
                        ElseIf Servico.ToUpper = "FEMACARGAVOL" Then
                            Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_CTTExpresso_Cargo.rdlc", "TransReports.Carta_Porte_CTTExpresso_Cargo_A6.rdlc")
                        Else
                            Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_CTTExpresso.rdlc", "TransReports.Carta_Porte_CTTExpresso_A6.rdlc")
                            Landscape = True
                        End If

                    End If
                Case "sv"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_SV.rdlc", "TransReports.Carta_Porte_SV_A6.rdlc")
                Case "corre"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Correos.rdlc", "TransReports.Carta_Porte_Correos_A6.rdlc")
                    Landscape = True
                Case "ontim"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Ontime.rdlc", "TransReports.Carta_Porte_Ontime_A6.rdlc")
                    Landscape = True
                Case "expre"
                    If Servico.ToUpper = "FEMANEXP" Then
                        Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Expresso.rdlc", "TransReports.Carta_Porte_Expresso_A6.rdlc")
                    Else
                        Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Expresso_TRA.rdlc", "TransReports.Carta_Porte_Expresso_TRA_A6.rdlc")
                    End If
                Case "nauti"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Transnautica.rdlc", "TransReports.Carta_Porte_Transnautica_A6.rdlc")
                Case "trans"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Transporta2.rdlc", "TransReports.Carta_Porte_Transporta2_A6.rdlc")
                Case "redur"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Redur.rdlc", "TransReports.Carta_Porte_Redur_A6.rdlc")
                Case "txt"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_TXT.rdlc", "TransReports.Carta_Porte_TXT_A6.rdlc")
                Case "range"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_Rangel.rdlc", "TransReports.Carta_Porte_Rangel_A6.rdlc")
                Case "gls"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_GLS.rdlc", "TransReports.Carta_Porte_GLS_A6.rdlc")
                Case "externa"
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte_UPS.rdlc", "TransReports.Carta_Porte_UPS_A6.rdlc")
                    ' For "externa" the A4 page is portrait and the other format is landscape.
                    Landscape = If(Formato = FormatoEtiqueta.A4, False, True)
                Case "resumo"
                    ' The summary templates force A4 whatever the caller asked for.
                    ' GerarEtiquetaPDFResumo reads the changed Formato back afterwards.
                    Formato = FormatoEtiqueta.A4
                    Report.LocalReport.ReportEmbeddedResource = "TransReports.Carta_Porte_Resumo.rdlc"
                Case "resumo2"
                    Formato = FormatoEtiqueta.A4
                    Report.LocalReport.ReportEmbeddedResource = "TransReports.Carta_Porte_Resumo_2.rdlc"
                Case Else
                    ' Any unknown or empty company key uses the generic template.
                    Report.LocalReport.ReportEmbeddedResource = If(Formato = FormatoEtiqueta.A4, "TransReports.Carta_Porte.rdlc", "TransReports.Carta_Porte_A6.rdlc")
            End Select

            'Mark - Definição do Report
            Dim StringDeviceInfo As String
            ' A6 pages are 10.16 cm by 15.24 cm and A4 pages 21 cm by 29.7 cm; landscape swaps
            ' width and height. Render applies these device settings.
            If Landscape Then
                StringDeviceInfo = If(Formato = FormatoEtiqueta.A6, "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>15.24cm</PageWidth> <PageHeight>10.16cm</PageHeight></DeviceInfo>", "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>29.7cm</PageWidth> <PageHeight>21cm</PageHeight></DeviceInfo>")
            Else
                StringDeviceInfo = If(Formato = FormatoEtiqueta.A6, "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>10.16cm</PageWidth> <PageHeight>15.24cm</PageHeight></DeviceInfo>", "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>")
            End If


            ' The templates read their rows from the dataset named "Carta_porte", so this name has
            ' to match the name used in the embedded templates.
            Dim dsDados As New ReportDataSource("Carta_porte", dados)
            Report.LocalReport.DataSources.Add(dsDados)
            Report.LocalReport.Refresh()


            'Mark - Render
            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            'Mark - Repor Dados
            If Informacao = EtiquetaInformacao.Etiqueta Then
                ' The Posicao blank rows that were inserted at index 0 are removed from the top
                ' again, so the caller gets back the real rows, still with the barcode columns
                ' filled.
                For i As Integer = 0 To Posicao - 1
                    dados.Rows.RemoveAt(0)
                Next
            End If

            ' The caller receives Base64 text, not raw bytes. MerdePDF decodes it again when
            ' several documents are joined.
            Return Convert.ToBase64String(Bytes)

        End Using


    End Function

    ''' <summary>
    ''' Produces one Etiqueta-type document named "Resumo". An empty table returns a result with
    ''' only the name set and no File.
    ''' </summary>
    Public Shared Function GerarEtiquetaPDFResumo(ByRef dados As DataTable, Formato As FormatoEtiqueta, Optional Posicao As Integer = 0) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn
            Resultado.Nome = "Resumo"

            Dim Landa As Boolean = False

            If dados.Rows.Count > 0 Then
                ' Formato and Landa are passed ByRef, so the format and orientation that
                ' GerarEtiqueta chooses (for example A4 forced by the "resumo" templates) are the
                ' ones stored in the result.
                Resultado.File = GerarEtiqueta(dados, Formato, Landa, Posicao, EtiquetaInformacao.Etiqueta)
                Resultado.Format = Formato
                Resultado.Landscape = Landa
            End If

            Return Resultado

        Catch ex As Exception
            ' Any error is rethrown with a fixed prefix joined to the original message. Only the
            ' message text of the first exception is kept.
            Throw New Exception("Erro ao gerar a carta de porte!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds one document of the requested kind for the first carta de porte. For the two extra
    ''' documents it first cuts the table down to the first row plus an identical copy. Rows marked
    ''' "envia" or "tipsa" whose external number starts with "0" get their file from the matching
    ''' external client; everything else falls back to GerarEtiqueta. An empty table throws.
    ''' </summary>
    Private Shared Function GerarEtiquetaPDF(ByRef dados As DataTable, Formato As FormatoEtiqueta, Posicao As Integer, Informacao As EtiquetaInformacao) As EtiquetaPDFReturn

        Dim Resultado As New Classes.EtiquetaPDFReturn

        ' The file name prefix is "<CartaPorte> - " from the first row, or empty when there is no
        ' table, no rows or no CartaPorte column.
        Dim CP_String As String = If(dados Is Nothing OrElse dados.Rows.Count = 0 OrElse dados.Columns.IndexOf("CartaPorte") = -1, "", dados.Rows(0)("CartaPorte") & " - ")

        'Mark - Filtros
        Select Case Informacao
            Case EtiquetaInformacao.NotaCobranca

                Resultado.Nome = CP_String & "NotaCobranca"

                ' Every row after the first is deleted from the caller's table. This is why the
                ' public GerarEtiquetaPDF renders the Etiqueta document before these two.
                Do While dados.Rows.Count > 1
                    dados.Rows.RemoveAt(1)
                Loop

                ' Copying ItemArray into a new row produces a second, identical row, so the
                ' template gets exactly two copies of the same record. A second call (for
                ' AssinaturaDocumentos after NotaCobranca) trims again to one row and copies it
                ' again, so the count stays at two.
                Dim drEmpty As DataRow = dados.NewRow()
                Dim drInit = dados.Rows(0)
                drEmpty.ItemArray = drInit.ItemArray.Clone()
                dados.Rows.Add(drEmpty)

            Case EtiquetaInformacao.AssinaturaDocumentos

                Resultado.Nome = CP_String & "AssinaturaDocumentos"

                Do While dados.Rows.Count > 1
                    dados.Rows.RemoveAt(1)
                Loop

                Dim drEmpty As DataRow = dados.NewRow()
                Dim drInit = dados.Rows(0)
                drEmpty.ItemArray = drInit.ItemArray.Clone()
                dados.Rows.Add(drEmpty)

            Case Else
                Resultado.Nome = CP_String & "CartaPorte"
        End Select

        Dim Landa As Boolean = False

        If dados.Rows.Count > 0 Then

            'Geração de Etiqueta Envialia CTTEX
            If dados.Columns.Contains("Empresa_Externa") AndAlso dados.Rows(0)("Empresa_Externa").ToString.ToLower = "envia" AndAlso dados.Rows(0)("Num_Carta_Porte_Ext").ToString.StartsWith("0") Then

                ' For the external label clients, positions 1 and 2 are swapped before the call;
                ' any other value passes through unchanged.
                If Posicao = 1 Then
                    Posicao = 2
                ElseIf Posicao = 2 Then
                    Posicao = 1
                End If

                ' Arguments: the first row's external number, True when A4 is requested, the
                ' adjusted position, and that row's agency and client codes. The external result
                ' is always flagged landscape and keeps the caller's format.
                Resultado.File = Integration.Fornecedores.Envialia.Client.Etiqueta(dados.Rows(0)("Num_Carta_Porte_Ext").ToString, Formato = FormatoEtiqueta.A4, Posicao, dados.Rows(0)("AgenciaEnvialia").ToString, dados.Rows(0)("CodigoClienteEnvialia").ToString)
                Resultado.Format = Formato
                Resultado.Landscape = True


            End If

            'Geração de Etiqueta Tipsa BRAROTRA
            If dados.Columns.Contains("Empresa_Externa") AndAlso dados.Rows(0)("Empresa_Externa").ToString.ToLower = "tipsa" AndAlso dados.Rows(0)("Num_Carta_Porte_Ext").ToString.StartsWith("0") Then

                If Posicao = 1 Then
                    Posicao = 2
                ElseIf Posicao = 2 Then
                    Posicao = 1
                End If

                ' Same call shape as the "envia" branch, but the agency and client codes are fixed
                ' strings instead of row values.
                Resultado.File = Integration.Fornecedores.Tipsa.Client.Etiqueta(dados.Rows(0)("Num_Carta_Porte_Ext").ToString, Formato = FormatoEtiqueta.A4, Posicao, "TIPSA_AGENCY_CODE", "TIPSA_CLIENT_CODE")
                Resultado.Format = Formato
                Resultado.Landscape = True


            End If

            'Caso não seja Envia ou Tipsa vai buscar carta de porte normal
            If String.IsNullOrEmpty(Resultado.File) Then

                ' Runs when no external branch matched or an external call returned an empty file.
                ' The document kind is passed on, so NotaCobranca and AssinaturaDocumentos pick
                ' their own "cttex" templates.
                Resultado.File = GerarEtiqueta(dados, Formato, Landa, Posicao, Informacao)
                Resultado.Format = Formato
                Resultado.Landscape = Landa

            End If

        Else

            ' An empty table is an error here. The public caller turns this into its own message.
            Throw New Exception("Carta de Porte não foi encontrada.")
        End If


        Return Resultado

    End Function

    ''' <summary>
    ''' Returns the list of PDFs to print for a carta de porte. With A6 the label is its own entry;
    ''' with other formats it is merged with any extra documents. When Empresa_Externa is "cttex", a
    ''' payment note is added when Contra_Reembolso is True and a signature sheet when
    ''' Pedido_Documento is True. The table is changed along the way: after the extra documents it
    ''' holds two copies of the first row.
    ''' </summary>
    Public Shared Function GerarEtiquetaPDF(ByRef dados As DataTable, Formato As FormatoEtiqueta, Optional Posicao As Integer = 0) As List(Of EtiquetaPDFReturn)

        Dim EtiquetasPDF As New List(Of EtiquetaPDFReturn)

        Try

            Dim ListaTemp As New List(Of EtiquetaPDFReturn)

            Dim CP_String As String = If(dados Is Nothing OrElse dados.Rows.Count = 0 OrElse dados.Columns.IndexOf("CartaPorte") = -1, "", dados.Rows(0)("CartaPorte") & " - ")

            ' With A6 the label goes straight to the result, so it is never merged with the A4
            ' extra documents.
            If Formato = FormatoEtiqueta.A6 Then

                'Etiquetas separadas
                EtiquetasPDF.Add(GerarEtiquetaPDF(dados, Formato, Posicao, EtiquetaInformacao.Etiqueta))

            Else

                ListaTemp.Add(GerarEtiquetaPDF(dados, Formato, Posicao, EtiquetaInformacao.Etiqueta))
                ' The merged name grows with each document kind. Example: "123 - CartaPorte", then
                ' "123 - CartaPorte_COD_DAC" when both extras are present.
                CP_String = CP_String & "CartaPorte"

            End If

            'Serviços Especiais

            'Zona Continental - CTTEX
            If dados.Columns.Contains("Empresa_Externa") Then

                ' Only the first row's Empresa_Externa decides whether extra documents are
                ' produced. The flags below are read as Booleans from that same row, so a null
                ' flag would fail.
                If dados.Rows(0)("Empresa_Externa").ToString.ToLower = "cttex" Then

                    'Contra Reembolso
                    If dados.Rows(0)("Contra_Reembolso") Then
                        ' The label has already been generated from the full table before this
                        ' call trims it. Reversing these calls would print a label for the first
                        ' row only.
                        ListaTemp.Add(GerarEtiquetaPDF(dados, Formato, Posicao, EtiquetaInformacao.NotaCobranca))
                        CP_String = CP_String & "_COD"
                    End If

                    'Documentos
                    If dados.Rows(0)("Pedido_Documento") Then
                        ListaTemp.Add(GerarEtiquetaPDF(dados, Formato, Posicao, EtiquetaInformacao.AssinaturaDocumentos))
                        CP_String = CP_String & "_DAC"
                    End If

                End If

            End If

            ' The list is empty for an A6 label without extras. With exactly one entry, MerdePDF
            ' returns that entry unchanged, keeping its own name.
            If ListaTemp.Count > 0 Then

                ' A leading "_" appears only when the prefix was empty, for example an A6 request
                ' without a CartaPorte column and both extras: "_COD_DAC" becomes "COD_DAC".
                If CP_String.StartsWith("_") Then CP_String = CP_String.Substring(1)

                EtiquetasPDF.Add(MerdePDF(ListaTemp, CP_String))
            End If


            Return EtiquetasPDF

        Catch ex As Exception
            ' When the failure came wrapped, the inner message is shown, for example the "not
            ' found" message from the private overload, which is easier to read than the outer
            ' one.
            Throw New Exception("Erro ao gerar a carta de porte!" & If(ex.InnerException Is Nothing, ex.Message, ex.InnerException.Message))
        End Try


    End Function

    ''' <summary>
    ''' Builds the day-close PDF. Rows whose Empresa_Externa is "cttex" are turned into a session
    ''' and produce a collection guide and an acceptance certificate for each service through
    ''' GerarCTTFecho. Those rows are then removed from the caller's table, and what remains gets
    ''' the internal day-close report. All parts are merged under the name "FechodoDia".
    ''' </summary>
    Public Shared Function GerarFechoDia(ByRef dados As DataTable, Dia As DateTime, Cliente As clsUtilizadores, Centro As clsMorada) As EtiquetaPDFReturn

        Dim Lista As New List(Of EtiquetaPDFReturn)

        ' A null Empresa_Externa is DBNull, which is not Nothing; its ToString gives "", so such
        ' rows do not count as "cttex". The matching rows are mapped into session entries just
        ' below, with every null column replaced by "", 0 or the current time.
        If dados.Rows.Cast(Of Object).Where(Function(x) If(x("Empresa_Externa"), "").ToString.ToLower = "cttex").Count > 0 Then

            'Tratar dados da CTTEXP

            Dim ListaCTTEXP As List(Of SessaoPicagemCartaPorte) = dados.Rows.Cast(Of Object).Where(Function(x) If(x("Empresa_Externa"), "").ToString.ToLower = "cttex").Select(Function(x) New SessaoPicagemCartaPorte With {.Serie = If(x("Serie") Is DBNull.Value, "", x("Serie")), .Carta_Porte = If(x("Carta_Porte") Is DBNull.Value, 0, x("Carta_Porte")), .Data = If(x("Data") Is DBNull.Value, Now, x("Data")), .Cliente = If(x("Nome_Cliente") Is DBNull.Value, "", x("Nome_Cliente")), .Destinatario = If(x("NomeDestinatario") Is DBNull.Value, "", x("NomeDestinatario")), .Destino = ((If(x("CodigoPostalDestinatario") Is DBNull.Value, "", x("CodigoPostalDestinatario")) & " " & If(x("CidadeDestinatario") Is DBNull.Value, "", x("CidadeDestinatario"))).ToString.TrimEnd), .TotalVolumes = If(x("Total_Pacotes") Is DBNull.Value, 0, x("Total_Pacotes")), .Servico = If(x("Servico") Is DBNull.Value, "", x("Servico")), .CartaPorteExt = If(x("Num_Carta_Porte_Ext") Is DBNull.Value, "", x("Num_Carta_Porte_Ext")), .Peso = If(x("Total_Kgs") Is DBNull.Value, 0, x("Total_Kgs")), .MoradaDestinatario = ((If(x("Morada1Destinatario") Is DBNull.Value, "", x("Morada1Destinatario")) & " " & If(x("Morada2Destinatario") Is DBNull.Value, "", x("Morada2Destinatario"))).ToString.TrimEnd), .PaisDestinatario = If(x("PaisDestinatario") Is DBNull.Value, "", x("PaisDestinatario")), .Observacoes = If(x("Pedido_Documento_Observacoes") Is DBNull.Value, "", x("Pedido_Documento_Observacoes")), .ContraReembolso = If(x("Valor") Is DBNull.Value, 0, x("Valor")), .ServicoExterno = If(x("ServicoExterno") Is DBNull.Value, "", x("ServicoExterno"))}).ToList

            Dim umaSessao As New SessaoPicagem
            With umaSessao
                ' The session id is the user name followed by the current minute, for example a
                ' user "abc" at 14:05 gives "abc" plus "yyyyMMdd" plus "1405". Two calls within
                ' the same minute produce the same id.
                .Sessao = Cliente.Username & Now.ToString("yyyyMMddHHmm")
                .Operador = ""
                .Empresa = "CTTEX"
                .EmpresaNome = "CTT Express"
                .Data = Dia
                .DataImpressao = Dia
                .Filial = ""
                .CartasPorte = ListaCTTEXP
            End With

            ' When no destination centre is passed, a fixed default address is used so the guide
            ' always has recipient fields.
            If Centro Is Nothing Then
                Centro = New clsMorada
                Centro.Nome = "OBR-CO Braga"
                Centro.Morada1 = "Parque Comercial dos Esporões"
                Centro.CodigoPostal = "4705-475"
                Centro.Cidade = "Braga"
                Centro.Pais = "PT"
            End If

            ' The sender block on the guide and certificate comes from the client's own fields; no
            ' country is set.
            Dim DadosCliente As New clsMorada With {.Nome = Cliente.Nome, .Morada1 = Cliente.Morada, .CodigoPostal = Cliente.Codigo_Postal, .Cidade = Cliente.Localidade, .Telefone = Cliente.Telefone, .Email = Cliente.Email}

            ' GerarCTTFecho returns two documents per distinct external service, in service order,
            ' each pair being guide then certificate.
            Lista.AddRange(GerarCTTFecho(umaSessao, DadosCliente, Centro))

            Dim TodasMenosCTTEX As Integer = 0

            ' The index moves on only when the row is kept. Removing a row shifts the next one
            ' into the same index, so consecutive "cttex" rows are all removed. Example: rows
            ' cttex, cttex, other leave just "other" at index 0.
            Do While TodasMenosCTTEX < dados.Rows.Count
                If If(dados.Rows(TodasMenosCTTEX)("Empresa_Externa"), "").ToString.ToLower = "cttex" Then
                    dados.Rows.Remove(dados.Rows(TodasMenosCTTEX))
                Else
                    TodasMenosCTTEX += 1
                End If
            Loop

            ' If every row was "cttex", no internal report is rendered and only the courier
            ' documents are merged.
            If dados.Rows.Count > 0 Then
                Lista.Add(GerarFechoDiaInterno(dados, Dia, Cliente))
            End If

        Else
            Lista.Add(GerarFechoDiaInterno(dados, Dia, Cliente))
        End If

        ' MerdePDF returns a single document unchanged, so with one part the result is not renamed
        ' "FechodoDia".
        Return MerdePDF(Lista, "FechodoDia")


    End Function

    ''' <summary>
    ''' Renders the internal day-close report on A4 for the given day and client. The day is passed
    ''' twice, under the parameter names "data" and "Data1", because the template takes both.
    ''' </summary>
    Private Shared Function GerarFechoDiaInterno(ByRef dados As DataTable, Dia As DateTime, Cliente As clsUtilizadores) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn
            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Report.LocalReport.ReportEmbeddedResource = "TransReports.Fecho_Dia.rdlc"

                'Adiciona Parametros
                Dim ListaParametros As Microsoft.Reporting.WinForms.ReportParameter() = {
                    New Microsoft.Reporting.WinForms.ReportParameter("data", Dia, True),
                    New Microsoft.Reporting.WinForms.ReportParameter("Data1", Dia, True),
                    New Microsoft.Reporting.WinForms.ReportParameter("Cliente_Nome", Cliente.Nome, True),
                    New Microsoft.Reporting.WinForms.ReportParameter("cliente", Cliente.Username, True)
                }
                ' Parameters are set before the data source is attached and before Render. Their
                ' names must match the template's, or SetParameters fails.
                Report.LocalReport.SetParameters(ListaParametros)


                ' This report's dataset is named "Carta_Porte" with a capital P, unlike the label
                ' templates' "Carta_porte".
                Dim dsDados As New ReportDataSource("Carta_Porte", dados)
                Report.LocalReport.DataSources.Add(dsDados)
                Report.LocalReport.Refresh()


                'Mark - Render

                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A4


            End Using

            Return Resultado

        Catch ex As Exception
            Throw New Exception("Erro ao gerar o fecho do dia!" & ex.Message)
        End Try


    End Function

#End Region

    ''' <summary>
    ''' Renders the table as an A4 portrait guide from a single dataset named "Carta_porte".
    ''' </summary>
    Public Shared Function GerarGuiaEsperaLevantamento(ByRef dados As DataTable) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn
            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Report.LocalReport.ReportEmbeddedResource = "TransReports.Guia.rdlc"

                ' External images are enabled so the template may show images referenced by path
                ' or URL rather than stored in the data.
                Report.LocalReport.EnableExternalImages = True

                Dim dsDados As New ReportDataSource("Carta_porte", dados)
                Report.LocalReport.DataSources.Add(dsDados)
                Report.LocalReport.Refresh()

                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A4
                Resultado.Landscape = False

            End Using

            Return Resultado

        Catch ex As Exception
            Throw New Exception("Erro ao gerar guia!" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Renders a courier's pickups for one day as an A4 portrait PDF. The template takes the
    ''' courier name and the day as parameters and reads the list through the dataset "dsRecolhas".
    ''' </summary>
    Public Shared Function GerarGuiaEstafetaRecolhas(Estafeta As String, Dia As Date, Recolhas As List(Of Recolha)) As EtiquetaPDFReturn

        Dim Resultado As New EtiquetaPDFReturn
        Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Report.LocalReport.ReportEmbeddedResource = "TransReports.RecolhasEstafeta.rdlc"

            Dim ParametrosReport As New List(Of Microsoft.Reporting.WinForms.ReportParameter) From {
                New Microsoft.Reporting.WinForms.ReportParameter("Estafeta", Estafeta, True),
                New Microsoft.Reporting.WinForms.ReportParameter("Dia", Dia, True)
                }

            Report.LocalReport.SetParameters(ParametrosReport.ToArray)

            Report.LocalReport.EnableExternalImages = True

            ' A plain List of objects is accepted as a data source; the template fields bind to
            ' its public properties.
            Dim dsDados As New ReportDataSource("dsRecolhas", Recolhas)
            Report.LocalReport.DataSources.Add(dsDados)
            Report.LocalReport.Refresh()

            'Mark - Render
            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            Resultado.File = Convert.ToBase64String(Bytes)
            Resultado.Format = FormatoEtiqueta.A4
            Resultado.Landscape = False

        End Using

        Return Resultado


    End Function

    ''' <summary>
    ''' Renders one courier's cash-on-delivery deliveries for a date as A4, reading the list as
    ''' "Entregas_COD".
    ''' </summary>
    Public Shared Function GerarGuiaEntregasCOD(Estafeta As String, Data As DateTime, ListaEntregasCOD As List(Of clsEstafetasEntregasCOD)) As EtiquetaPDFReturn

        Dim Resultado As New EtiquetaPDFReturn
        Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Report.LocalReport.ReportEmbeddedResource = "TransReports.EntregasCOD.rdlc"

            Dim ParametrosReport As New List(Of Microsoft.Reporting.WinForms.ReportParameter) From {
                New Microsoft.Reporting.WinForms.ReportParameter("Estafeta", Estafeta, True),
                New Microsoft.Reporting.WinForms.ReportParameter("Data", Data, True)
                }

            Report.LocalReport.SetParameters(ParametrosReport.ToArray)

            Report.LocalReport.EnableExternalImages = True

            Dim dsDados As New ReportDataSource("Entregas_COD", ListaEntregasCOD)
            Report.LocalReport.DataSources.Add(dsDados)
            Report.LocalReport.Refresh()

            'Mark - Render
            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            Resultado.File = Convert.ToBase64String(Bytes)
            Resultado.Format = FormatoEtiqueta.A4
            Resultado.Landscape = False

        End Using

        Return Resultado


    End Function

    ''' <summary>
    ''' Same as GerarGuiaEntregasCOD but for every courier: only the date is passed, and the list is
    ''' read as "Entregas_COD_Todos".
    ''' </summary>
    Public Shared Function GerarGuiaEntregasCODTodos(Data As DateTime, ListaEntregasCODTodos As List(Of clsEstafetasEntregasCOD)) As EtiquetaPDFReturn

        Dim Resultado As New EtiquetaPDFReturn
        Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Report.LocalReport.ReportEmbeddedResource = "TransReports.EntregasCODTodos.rdlc"

            Dim ParametrosReport As New List(Of Microsoft.Reporting.WinForms.ReportParameter) From {
                New Microsoft.Reporting.WinForms.ReportParameter("Data", Data, True)
                }

            Report.LocalReport.SetParameters(ParametrosReport.ToArray)

            Report.LocalReport.EnableExternalImages = True

            Dim dsDados As New ReportDataSource("Entregas_COD_Todos", ListaEntregasCODTodos)
            Report.LocalReport.DataSources.Add(dsDados)
            Report.LocalReport.Refresh()

            'Mark - Render
            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            Resultado.File = Convert.ToBase64String(Bytes)
            Resultado.Format = FormatoEtiqueta.A4
            Resultado.Landscape = False

        End Using

        Return Resultado


    End Function

    ''' <summary>
    ''' Variant of GerarGuiaEstafetaRecolhas that takes a DataTable and binds it as "dsDados" to a
    ''' different template; the parameters are the same.
    ''' </summary>
    Public Shared Function GerarGuiaEstafetaRecolhas2(Estafeta As String, Dia As Date, Recolhas As DataTable) As EtiquetaPDFReturn

        Dim Resultado As New EtiquetaPDFReturn
        Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Report.LocalReport.ReportEmbeddedResource = "TransReports.RecolhasEstafeta2.rdlc"

            Dim ParametrosReport As New List(Of Microsoft.Reporting.WinForms.ReportParameter) From {
                New Microsoft.Reporting.WinForms.ReportParameter("Estafeta", Estafeta, True),
                New Microsoft.Reporting.WinForms.ReportParameter("Dia", Dia, True)
                }

            Report.LocalReport.SetParameters(ParametrosReport.ToArray)

            Report.LocalReport.EnableExternalImages = True

            Dim dsDados As New ReportDataSource("dsDados", Recolhas)
            Report.LocalReport.DataSources.Add(dsDados)
            Report.LocalReport.Refresh()

            'Mark - Render
            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            Resultado.File = Convert.ToBase64String(Bytes)
            Resultado.Format = FormatoEtiqueta.A4
            Resultado.Landscape = False

        End Using

        Return Resultado


    End Function

#Region "Logistica"

    ''' <summary>
    ''' Builds a single-label PDF for one packing list: a one-row table with the text and its Code
    ''' 128 PNG is rendered on a 10.16 cm by 4 cm page.
    ''' </summary>
    Public Shared Function GerarEtiquetaEntradaCaixaPDF(Packinglist As String) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn

            Dim dados As New DataTable
            dados.Columns.Add(New DataColumn("BarCode", GetType(String)))
            dados.Columns.Add(New DataColumn("Imagem", GetType(Byte())))

            'Informação Barcode 128
            Dim barcode128 As New iTextSharp.text.pdf.Barcode128
            With barcode128
                .Extended = True
                .Size = 25
                .Baseline = .Size
                .BarHeight = .Size * 2.5
                .N = 5.0F
            End With


            Dim linha As DataRow = dados.NewRow
            linha("BarCode") = Packinglist

            'Barcode Imagem
            Using Stream As New MemoryStream()
                barcode128.Code = Packinglist
                Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                bm.Dispose()
                ' The PNG is taken with GetBuffer and stored in the Byte() column read by the
                ' template's image field.
                linha("Imagem") = Stream.GetBuffer
            End Using

            dados.Rows.Add(linha)

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                ' The label page is 10.16 cm wide and 4 cm high. The result is still reported as
                ' A6 below, which is the format the caller gets back.
                Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>10.16cm</PageWidth> <PageHeight>4cm</PageHeight></DeviceInfo>"

                Report.LocalReport.ReportEmbeddedResource = "TransReports.EtiquetaEntradaCaixas.rdlc"

                Dim dsDados As New ReportDataSource("dsLista", dados)
                Report.LocalReport.DataSources.Add(dsDados)
                Report.LocalReport.Refresh()


                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A6


            End Using

            Return Resultado


        Catch ex As Exception
            Throw New Exception("Erro ao gerar a etiqueta!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Builds one label per box in the list, in list order, each carrying its BarCode text and a
    ''' Code 128 image. All labels are rendered into one PDF of 10.16 cm by 4 cm pages. An empty
    ''' list renders the template with no rows.
    ''' </summary>
    Public Shared Function GerarEtiquetaLogisticaPDF(ByRef dados As List(Of Classes.Logistica.clsCaixa)) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn

            Dim dt As New DataTable
            dt.Columns.Add(New DataColumn("BarCode", GetType(String)))
            dt.Columns.Add(New DataColumn("Imagem", GetType(Byte())))

            'Informação Barcode 128
            Dim barcode128 As New iTextSharp.text.pdf.Barcode128
            With barcode128
                .Extended = True
                .Size = 25
                .Baseline = .Size
                .BarHeight = .Size * 2.5
                .N = 5.0F
            End With

            ' A new table row is made for each box; the Barcode128 object is reused and only its
            ' Code changes.
            For Each t In dados
                Dim linha As DataRow = dt.NewRow
                linha("BarCode") = t.BarCode

                'Barcode Imagem
                Using Stream As New MemoryStream()
                    barcode128.Code = t.BarCode
                    Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                    bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                    bm.Dispose()
                    linha("Imagem") = Stream.GetBuffer
                End Using

                dt.Rows.Add(linha)

            Next

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>10.16cm</PageWidth> <PageHeight>4cm</PageHeight></DeviceInfo>"

                Report.LocalReport.ReportEmbeddedResource = "TransReports.EtiquetaLogistica.rdlc"

                Dim dsDados As New ReportDataSource("dsLista", dt)
                Report.LocalReport.DataSources.Add(dsDados)
                Report.LocalReport.Refresh()


                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A6


            End Using

            Return Resultado


        Catch ex As Exception
            Throw New Exception("Erro ao gerar a etiqueta!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Like GerarEtiquetaLogisticaPDF but reads from a DataTable: CodigoBarras becomes the barcode,
    ''' and client code, article reference and colour are copied as extra label text.
    ''' </summary>
    Public Shared Function GerarEtiquetaLogisticaPackingListPDF(ByRef dados As DataTable) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn

            Dim dt As New DataTable
            dt.Columns.Add(New DataColumn("BarCode", GetType(String)))
            dt.Columns.Add(New DataColumn("Imagem", GetType(Byte())))
            dt.Columns.Add(New DataColumn("Cliente", GetType(String)))
            dt.Columns.Add(New DataColumn("Referencia", GetType(String)))
            dt.Columns.Add(New DataColumn("Cor", GetType(String)))

            'Informação Barcode 128
            Dim barcode128 As New iTextSharp.text.pdf.Barcode128
            With barcode128
                .Extended = True
                .Size = 25
                .Baseline = .Size
                .BarHeight = .Size * 2.5
                .N = 5.0F
            End With

            For Each t As DataRow In dados.Rows
                Dim linha As DataRow = dt.NewRow
                ' The source columns are renamed into the label table: CodigoBarras to BarCode,
                ' CodClienteFinal to Cliente, RefArtigo to Referencia, Cor to Cor.
                linha("BarCode") = t("CodigoBarras")

                'Barcode Imagem
                Using Stream As New MemoryStream()
                    barcode128.Code = t("CodigoBarras")
                    Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                    bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                    bm.Dispose()
                    linha("Imagem") = Stream.GetBuffer
                End Using

                linha("Cliente") = t("CodClienteFinal")
                linha("Referencia") = t("RefArtigo")
                linha("Cor") = t("Cor")

                dt.Rows.Add(linha)

            Next

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>10.16cm</PageWidth> <PageHeight>4cm</PageHeight></DeviceInfo>"

                Report.LocalReport.ReportEmbeddedResource = "TransReports.EtiquetaLogisticaPackingList.rdlc"

                Dim dsDados As New ReportDataSource("dsLista", dt)
                Report.LocalReport.DataSources.Add(dsDados)
                Report.LocalReport.Refresh()


                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A6


            End Using

            Return Resultado


        Catch ex As Exception
            Throw New Exception("Erro ao gerar a etiqueta!" & ex.Message)
        End Try

    End Function

#End Region

#Region "Pedido Expedição"

    ''' <summary>
    ''' Renders a shipping order from a DataSet with at least three tables: table 0 is the header
    ''' (extended with a barcode of Numero), table 1 the details, and the first cell of table 2
    ''' chooses the template. The page is 10.16 cm by 15.24 cm and reported as A6.
    ''' </summary>
    Public Shared Function GerarPedidoExpedicaoReportPDF(ByRef dados As DataSet) As EtiquetaPDFReturn

        Try

            Dim Resultado As New Classes.EtiquetaPDFReturn


            Dim dt As DataTable = dados.Tables(0)
            ' The Imagem column is added to the caller's header table only when missing, so a
            ' repeated call reuses it and overwrites the images.
            If Not dt.Columns.Contains("Imagem") Then dt.Columns.Add(New DataColumn("Imagem", GetType(Byte())))

            'Informação Barcode 128
            Dim barcode128 As New iTextSharp.text.pdf.Barcode128
            With barcode128
                .Extended = True
                .Size = 25
                .Baseline = .Size
                .BarHeight = .Size * 2.5
                .N = 5.0F
            End With

            For Each t As DataRow In dt.Rows
                'Barcode Imagem
                Using Stream As New MemoryStream()
                    ' Each header row's Numero is drawn as Code 128; a null Numero cannot be used
                    ' as barcode text.
                    barcode128.Code = t("Numero")
                    Dim bm = barcode128.CreateDrawingImage(Color.Black, Color.White)
                    bm.Save(Stream, System.Drawing.Imaging.ImageFormat.Png)
                    bm.Dispose()
                    t("Imagem") = Stream.GetBuffer
                End Using

            Next


            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>10.16cm</PageWidth> <PageHeight>15.24cm</PageHeight></DeviceInfo>"

                ' When the first cell of table 2 equals 2 the boxes template is used; any other
                ' value uses the standard one.
                If dados.Tables(2).Rows(0)(0) = 2 Then
                    Report.LocalReport.ReportEmbeddedResource = "TransReports.PedidoExpedicaoCaixas.rdlc"
                Else
                    Report.LocalReport.ReportEmbeddedResource = "TransReports.PedidoExpedicao.rdlc"
                End If


                ' Two datasets are bound: dsHeader takes table 0, now holding the barcode images,
                ' and dsDetails takes table 1 as it was passed in.
                Dim dsDados As New ReportDataSource("dsHeader", dados.Tables(0))
                Report.LocalReport.DataSources.Add(dsDados)
                dsDados = New ReportDataSource("dsDetails", dados.Tables(1))
                Report.LocalReport.DataSources.Add(dsDados)
                Report.LocalReport.Refresh()


                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A6


            End Using

            Return Resultado


        Catch ex As Exception
            Throw New Exception("Erro ao gerar a etiqueta!" & ex.Message)
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Prints a session's acceptance sheet for the company of the session, including only the
    ''' cartas de porte whose external service company matches it.
    ''' </summary>
    Public Shared Function ImprimirSessao(umaSessao As SessaoPicagem) As EtiquetaPDFReturn

        Try

            Dim Resultado As New EtiquetaPDFReturn With {.Nome = "CertificadoAceitacao"}
            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Report.LocalReport.ReportEmbeddedResource = "TransReports.Entregas.rdlc"
                Report.LocalReport.EnableExternalImages = True

                Dim Empresa As String = umaSessao.Empresa.ToLower
                ' The session company "casav" is treated as "casa" before matching, so its entries
                ' are filtered as "casa".
                If Empresa = "casav" Then Empresa = "casa"

                ' Matching is by lowercased ServicoExternoEmpresa against the lowercased session
                ' company. Entries of other companies are left out, and if none match the report
                ' renders with no rows.
                Dim ListaTemp As List(Of SessaoPicagemCartaPorte) = umaSessao.CartasPorte.Where(Function(x) x.ServicoExternoEmpresa.ToLower = Empresa).ToList

                Dim dsDados As New ReportDataSource("dsCP_Pacotes_Cartas_Porte", ListaTemp)
                Report.LocalReport.DataSources.Add(dsDados)

                'Adiciona Parametros
                Dim ListaParametros As New Generic.List(Of Microsoft.Reporting.WinForms.ReportParameter)

                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Empresa", umaSessao.EmpresaNome))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Sessao", umaSessao.Sessao))
                Report.LocalReport.SetParameters(ListaParametros.ToArray)
                Report.LocalReport.Refresh()

                'Mark - Render

                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A4


            End Using

            Return Resultado

        Catch ex As Exception
            Throw New Exception("Erro ao gerar guia!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Renders a claim sheet on A4 entirely from parameters of the carta de porte and its claim. It
    ''' throws at once when either object is missing.
    ''' </summary>
    Public Shared Function ImprimirReclamacao(umaCartaPorte As clsCartas_Porte) As EtiquetaPDFReturn

        Try

            ' This check comes before the report is created, so a missing claim produces this
            ' message with the outer prefix and nothing is rendered.
            If umaCartaPorte Is Nothing OrElse umaCartaPorte.Reclamacao Is Nothing Then Throw New Exception("Não existe reclação!")

            Dim Resultado As New EtiquetaPDFReturn With {.Nome = "Reclamacao"}
            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Report.LocalReport.ReportEmbeddedResource = "TransReports.FichaReclamacao.rdlc"
                Report.LocalReport.EnableExternalImages = True

                'Parameters
                Dim ListaParametros As New List(Of Microsoft.Reporting.WinForms.ReportParameter)

                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Numero", umaCartaPorte.Reclamacao.Numero))
                ' Optional lookups (type, packaging) fall back to "" when absent, because a
                ' missing object has no Descricao to read.
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Tipo", If(umaCartaPorte.Reclamacao.Tipo Is Nothing, "", umaCartaPorte.Reclamacao.Tipo.Descricao)))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Mercadoria", umaCartaPorte.Reclamacao.DescricaoMercadoria))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("TipoEmbalagem", If(umaCartaPorte.Reclamacao.TipoEmbalagem Is Nothing, "", umaCartaPorte.Reclamacao.TipoEmbalagem.Descricao)))
                ' The state is printed by its enum member name, not its number.
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Estado", [Enum].GetName(GetType(Classes.ReclamacaoEstados), umaCartaPorte.Reclamacao.Estado)))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Descricao", umaCartaPorte.Reclamacao.Descricao))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Fecho", umaCartaPorte.Reclamacao.ObservacoesFecho))
                ' The close date is printed as dd-MM-yyyy, or "" while the claim has none.
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("DataFecho", If(umaCartaPorte.Reclamacao.DataFecho Is Nothing, "", umaCartaPorte.Reclamacao.DataFecho.Value.ToString("dd-MM-yyyy"))))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Peso", umaCartaPorte.Total_Kgs))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("PesoDanificado", umaCartaPorte.Reclamacao.PesoDanificado))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("ValorMercadoria", umaCartaPorte.Reclamacao.ValorMercadoria))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("ValorMercadoriaDanificada", umaCartaPorte.Reclamacao.ValorMercadoriaDanificada))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("ValorOperador", umaCartaPorte.Reclamacao.ValorOperador))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("ProcessoOperador", umaCartaPorte.Reclamacao.ProcessoOperador))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("FaturaOperador", umaCartaPorte.Reclamacao.FaturaOperador))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("ValorCliente", umaCartaPorte.Reclamacao.ValorCliente))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("FaturaCliente", umaCartaPorte.Reclamacao.FaturaCliente))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("CPReposicao", umaCartaPorte.Reclamacao.CartaPorteReposicao))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("CPDevolucao", umaCartaPorte.Reclamacao.CartaPorteDevolucao))

                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Data", umaCartaPorte.Reclamacao.Data.Value))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("NomeCliente", umaCartaPorte.NomeCliente))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("CartaPorte", umaCartaPorte.CartaPorte))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("BrarotraPro", umaCartaPorte.BrarotraPro))


                Report.LocalReport.SetParameters(ListaParametros.ToArray)
                Report.LocalReport.Refresh()

                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A4


            End Using

            Return Resultado

        Catch ex As Exception
            Throw New Exception("Erro ao gerar o report!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Splits a session by external service and returns, for each distinct service, a collection
    ''' guide and an acceptance certificate. Services are compared in lowercase, so "ABC" and "abc"
    ''' form one group. The client and contract values passed on are fixed strings.
    ''' </summary>
    Public Shared Function GerarCTTFecho(umaSessao As SessaoPicagem, Origem As clsMorada, Destino As clsMorada) As List(Of EtiquetaPDFReturn)

        Dim Resultado As New List(Of Classes.EtiquetaPDFReturn)

        ' Distinct runs on the lowercased names, so the groups follow the order in which each
        ' service first appears in the session list.
        Dim ListaServicos As List(Of String) = umaSessao.CartasPorte.Select(Function(x) x.ServicoExterno.ToLower).Distinct.ToList

        ListaServicos.ForEach(
            Sub(Servico)

                'Aligeira dados
                Dim SessaoServico As New SessaoPicagem
                With SessaoServico
                    .Sessao = umaSessao.Sessao
                    .Operador = umaSessao.Operador
                    .Empresa = umaSessao.Empresa
                    .EmpresaNome = umaSessao.EmpresaNome
                    .Data = umaSessao.Data
                    .DataImpressao = umaSessao.DataImpressao
                    .Filial = umaSessao.Filial
                    ' Each sub-session copies the header fields and keeps only its own service's
                    ' entries, so each certificate lists one service.
                    .CartasPorte = umaSessao.CartasPorte.Where(Function(x) x.ServicoExterno.ToLower = Servico).ToList
                End With

                ' Volumes and weight are summed over the service's entries. Example: entries with
                ' 2 and 3 volumes and 1.5 and 4 kg pass 5 volumes and 5.5 as the weight string.
                Resultado.Add(GerarGuiaColectora(SessaoServico.Sessao, SessaoServico.CartasPorte.Sum(Function(x) x.TotalVolumes), SessaoServico.CartasPorte.Sum(Function(x) x.Peso), "CTT_CLIENT_ID", "CTT_CONTRACT_ID", Origem, Destino))
                ' The certificate follows its guide, so the final list alternates guide,
                ' certificate, for each service.
                Resultado.Add(GerarCertificadoAceitacao(SessaoServico, "CTT_CLIENT_ID", "CTT_CONTRACT_ID", Origem))


            End Sub)

        Return Resultado

    End Function

    ''' <summary>
    ''' Renders the A4 collection guide from parameters only: session id, totals, client and
    ''' contract codes, and the sender and recipient address blocks. It needs no dataset.
    ''' </summary>
    Private Shared Function GerarGuiaColectora(SessaoPicagem As String, NVolumes As Integer, Peso As String, Cliente As String, Contrato As String, Origem As Classes.clsMorada, Destino As Classes.clsMorada) As EtiquetaPDFReturn

        Try

            Dim Resultado As New EtiquetaPDFReturn With {.Nome = "GuiaColectora"}
            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Report.LocalReport.ReportEmbeddedResource = "TransReports.Carta_Porte_CTTExpresso_GuiaColetora_RecolhaBrarotra.rdlc"
                Report.LocalReport.EnableExternalImages = True

                'Adiciona Parametros
                Dim ListaParametros As New Generic.List(Of Microsoft.Reporting.WinForms.ReportParameter)
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("SessaoPicagem", SessaoPicagem, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("NVolumes", NVolumes, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("PesoTotal", Peso, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("NomeRemetente", Origem.Nome, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("MoradaRemetente", Origem.Morada1, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("CodigoPostalRemetente", Origem.CodigoPostal, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("LocalidadeRemetente", Origem.Cidade, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("TelefoneRemetente", Origem.Telefone, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("EmailRemetente", Origem.Email, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("NomeDestinatario", Destino.Nome, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("MoradaDestinatario", Destino.Morada1, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("CodigoPostalDestinatario", Destino.CodigoPostal, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("LocalidadeDestinatario", Destino.Cidade, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("TelefoneDestinatario", Destino.Telefone, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("EmailDestinatario", Destino.Email, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Cliente", Cliente, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Contrato", Contrato, True))
                Report.LocalReport.SetParameters(ListaParametros.ToArray)

                Report.LocalReport.Refresh()

                'Mark - Render
                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A4


            End Using

            Return Resultado

        Catch ex As Exception
            Throw New Exception("Erro ao gerar guia!" & ex.Message)
        End Try


    End Function

    ''' <summary>
    ''' Renders the acceptance certificate listing the session's entries, with sender, client and
    ''' contract details as parameters, and marks the result for two copies.
    ''' </summary>
    Private Shared Function GerarCertificadoAceitacao(umaSessao As SessaoPicagem, Cliente As String, Contrato As String, Origem As Classes.clsMorada) As EtiquetaPDFReturn

        Try

            ' Copias = 2 is carried in the result so the printing side prints the certificate
            ' twice; the PDF itself holds one copy.
            Dim Resultado As New EtiquetaPDFReturn With {.Nome = "CertificadoAceitacao", .Copias = 2}
            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Using Report As New Microsoft.Reporting.WinForms.ReportViewer

                Report.LocalReport.ReportEmbeddedResource = "TransReports.CTTExpresso_GuiaAceitacao.rdlc"

                Report.LocalReport.EnableExternalImages = True

                ' The session entries are bound directly as "dsCP_Pacotes_Cartas_Porte", the same
                ' dataset name ImprimirSessao uses.
                Dim dsDados As New ReportDataSource("dsCP_Pacotes_Cartas_Porte", umaSessao.CartasPorte)
                Report.LocalReport.DataSources.Add(dsDados)

                'Parameters
                Dim ListaParametros As New List(Of Microsoft.Reporting.WinForms.ReportParameter)

                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Empresa", umaSessao.EmpresaNome))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Sessao", umaSessao.Sessao))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("NomeRemetente", Origem.Nome, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("MoradaRemetente", Origem.Morada1, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("CodigoPostalRemetente", Origem.CodigoPostal, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("LocalidadeRemetente", Origem.Cidade, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("TelefoneRemetente", Origem.Telefone, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("EmailRemetente", Origem.Email, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Cliente", Cliente, True))
                ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Contrato", Contrato, True))

                Report.LocalReport.SetParameters(ListaParametros.ToArray)

                Report.LocalReport.Refresh()

                'Mark - Render

                Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

                Resultado.File = Convert.ToBase64String(Bytes)
                Resultado.Format = FormatoEtiqueta.A4

            End Using

            Return Resultado

        Catch ex As Exception
            Throw New Exception("Erro ao gerar guia!" & ex.Message)
        End Try

    End Function

    ''' <summary>
    ''' Joins several Base64 PDFs into one, in list order. Null or empty input returns Nothing. A
    ''' single entry is returned as the same object, without renaming. Otherwise a new result takes
    ''' the given name and copies Format and Landscape from the first entry only, so a mix of A4 and
    ''' A6 documents is reported with the first one's settings.
    ''' </summary>
    Public Shared Function MerdePDF(Lista As List(Of EtiquetaPDFReturn), Nome As String) As EtiquetaPDFReturn

        If Lista Is Nothing OrElse Lista.Count = 0 Then

            Return Nothing

        ElseIf Lista.Count = 1 Then

            Return Lista(0)

        End If

        Dim Resultado As New EtiquetaPDFReturn
        Dim ListaDeByteArrays As New List(Of Byte())

        'Juntar Bytes Arrays
        Lista.ForEach(
            Sub(Etiqueta)
                ' Each File is decoded from Base64; an entry with an empty or null File would fail
                ' here and abort the merge.
                ListaDeByteArrays.Add(Convert.FromBase64String(Etiqueta.File))
            End Sub)

        Dim Dados As Byte() = concatAndAddContent(ListaDeByteArrays)

        Resultado.File = Convert.ToBase64String(Dados)
        Resultado.Format = Lista(0).Format
        Resultado.Landscape = Lista(0).Landscape
        Resultado.Nome = Nome

        Return Resultado

    End Function

    ''' <summary>
    ''' Appends the pages of each PDF, in list order, into one new document with iTextSharp's
    ''' PdfSmartCopy, which reuses identical resources such as fonts and images instead of copying
    ''' them again. Each reader is disposed after its pages are added.
    ''' </summary>
    Public Shared Function concatAndAddContent(pdfByteContent As List(Of Byte())) As Byte()

        Using docBytes As MemoryStream = New MemoryStream
            Using doc As Document = New Document
                Using pdf As PdfSmartCopy = New PdfSmartCopy(doc, docBytes)
                    'Abre documento final
                    doc.Open()
                    For Each p In pdfByteContent
                        Using reader As PdfReader = New PdfReader(p)
                            pdf.AddDocument(reader)
                        End Using
                    Next
                    ' Closing the document writes the PDF trailer into the stream; reading the
                    ' bytes before this point would give an incomplete file.
                    doc.Close()
                End Using
            End Using
            ' MemoryStream.ToArray still returns the content after the writer has closed the
            ' stream.
            Return docBytes.ToArray
        End Using
    End Function

    ''' <summary>
    ''' Renders a weight table and its additional costs on A4. Agrupar chooses the grouped template;
    ''' otherwise a per-type template is used. Table 0 feeds "dsPesos", and table 1 is bound as
    ''' "dsCustosAdicionais" and also handed to subreports through CarregarCustosAdicionais.
    ''' </summary>
    Public Shared Function ImprimirTabela(dados As DataSet, Tipo As String, Agrupar As Boolean) As EtiquetaPDFReturn

        Dim Resultado As New EtiquetaPDFReturn With {.Nome = "Tabela", .Format = FormatoEtiqueta.A4}

        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Report.LocalReport.ReportEmbeddedResource = If(Agrupar, "TransReports.TabelaGeral.rdlc", "TransReports.TabelaUPS2.rdlc")

            'Parameters
            Dim ListaParametros As New List(Of Microsoft.Reporting.WinForms.ReportParameter) From {
                New Microsoft.Reporting.WinForms.ReportParameter("Tipo", Tipo)
            }

            Report.LocalReport.SetParameters(ListaParametros.ToArray)

            Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"

            Report.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource("dsPesos", dados.Tables(0)))
            Report.LocalReport.DataSources.Add(New Microsoft.Reporting.WinForms.ReportDataSource("dsCustosAdicionais", dados.Tables(1)))
            Report.LocalReport.Refresh()

            ' The handler is attached before Render, which is when subreports are processed, so
            ' each subreport receives the additional-costs data.
            AddHandler Report.LocalReport.SubreportProcessing, AddressOf CarregarCustosAdicionais

            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            Resultado.File = Convert.ToBase64String(Bytes)

        End Using


        Return Resultado

    End Function

    ''' <summary>
    ''' Handles subreport processing: sender is the LocalReport, and its "dsCustosAdicionais" source
    ''' is added to every subreport, whatever the subreport.
    ''' </summary>
    Private Shared Sub CarregarCustosAdicionais(sender As Object, e As Microsoft.Reporting.WinForms.SubreportProcessingEventArgs)
        e.DataSources.Add(CType(sender, Microsoft.Reporting.WinForms.LocalReport).DataSources("dsCustosAdicionais"))
    End Sub

    ''' <summary>
    ''' Renders a record of a user's acceptance of terms and alerts on A4 portrait, passing each
    ''' field of the record as a report parameter; there is no dataset.
    ''' </summary>
    Public Shared Function GerarAceitacaoTermosEAlertas(ByVal umRegisto As UtilizadorTermoEAlerta) As EtiquetaPDFReturn

        Dim Resultado As New Classes.EtiquetaPDFReturn

        Dim StringDeviceInfo As String = "<DeviceInfo> <OutputFormat>PDF</OutputFormat> <PageWidth>21cm</PageWidth> <PageHeight>29.7cm</PageHeight></DeviceInfo>"


        Using Report As New Microsoft.Reporting.WinForms.ReportViewer

            Report.LocalReport.ReportEmbeddedResource = "TransReports.AceitacaoTermosEAlertas.rdlc"

            'Adiciona Parametros
            Dim ListaParametros As New Generic.List(Of Microsoft.Reporting.WinForms.ReportParameter)
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Versao", umRegisto.Versao, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Titulo", umRegisto.Titulo, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Data", umRegisto.Data, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Descricao", umRegisto.Descricao, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("ForcaAceitacao", umRegisto.ForcaAceitacao, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("TextoAceitacao", umRegisto.TextoAceitacao, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("DataAceitacao", umRegisto.DataAceitacao, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Nome", umRegisto.Nome, True))
            ListaParametros.Add(New Microsoft.Reporting.WinForms.ReportParameter("Codigo", umRegisto.Codigo, True))
            Report.LocalReport.SetParameters(ListaParametros.ToArray)


            Report.LocalReport.EnableExternalImages = True

            Report.LocalReport.Refresh()

            'Mark - Render
            Dim Bytes As Byte() = Report.LocalReport.Render("PDF", StringDeviceInfo)

            Resultado.File = Convert.ToBase64String(Bytes)
            Resultado.Format = FormatoEtiqueta.A4
            Resultado.Landscape = False

        End Using

        Return Resultado

    End Function

End Class
