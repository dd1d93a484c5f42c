' Reads an NF-e page loaded in a WinForms HtmlDocument and rebuilds the invoice as header, item,
' lot, party, installment and carrier objects. The constructor walks every table in document
' order, names each one by the legend found under its offset parent, and hands it to a reader that
' fills class-level fields. Several readers depend on values set by earlier tables, such as the
' access key, number, series and date copied into the header, items, lots and installments. Labels
' are looked up through two span helpers that return the span's text or Nothing, and callers
' supply defaults. After the walk, a Simples Nacional pass may rewrite item bases and header
' totals, and NFBaseXml packages the collected objects.
Imports VelleTo.NFeLib.Classes
Imports System.Windows.Forms


Namespace NFeLib.Notas

    ''' <summary>
    ''' All parsing happens inside the constructor, so an instance holds the result of exactly one
    ''' page and NFBaseXml only reads what was gathered.
    ''' </summary>
    Public Class PortalImportHtml

        ''' <summary>
        ''' Regime code taken from the issuer section; when it is "1" after the whole table walk,
        ''' item ICMS bases and the header ICMS totals are recomputed from the items.
        ''' </summary>
        Private EmitenteCrt As String = "0"
        Private DestCnpj As String = "0"
        Private NatOperacao As String = "VENDA"
        ''' <summary>
        ''' Key, number and series start with these defaults and are copied into the header, each
        ''' item, each lot and each installment at the moment those are built, so the tables holding
        ''' them must come earlier in the page.
        ''' </summary>
        Private chaveNfe As String = "0"
        Private numNF As String = "0"
        Private serieNF As String = "1"
        ''' <summary>
        ''' Left at Date.MinValue unless the "Dados da NF-e" table supplies an emission date; it is
        ''' copied into the header and every installment.
        ''' </summary>
        Private dataEmissao As Date
        Private emitente As Emitente
        Private destinatario As Destinatario
        Private transportadora As Transportadora
        Private nfeCab As NFeCab
        ''' <summary>
        ''' Item most recently built by GravarItensNfe; the IPI section later in the walk writes its
        ''' rate and value into whichever item this points to.
        ''' </summary>
        Private nfeItem As NFeItens
        Private boleto As NFeBoletos
        Private loteProduto As NFeProdLotes
        Private lstNfeItens As List(Of NFeItens)
        Private lstBoleto As New List(Of NFeBoletos)
        Private lstLotesProduto As List(Of NFeProdLotes)
        Private lstCampo As New List(Of String)
        ''' <summary>
        ''' Incremented once per product detail table, so items are numbered 1, 2, 3 in page order;
        ''' lots copy the number to link back to their item.
        ''' </summary>
        Private seqItem As Integer = 0
        ''' <summary>
        ''' Set by the transport section and kept across later iterations, so the "Transportador"
        ''' table is read only when this is "1".
        ''' </summary>
        Private modalidadeFrete As String = String.Empty

        ''' <summary>
        ''' Parsing runs immediately, so the document must already be fully loaded when the object
        ''' is created.
        ''' </summary>
        Public Sub New(documentHtml As HtmlDocument)
            LerGravarHtml(documentHtml)
        End Sub


        ''' <summary>
        ''' Packages the references gathered during parsing; calling it before or repeatedly after
        ''' construction returns the same collected state.
        ''' </summary>
        Public Function NFBaseXml() As NFeBase
            Return New NFeBase With {
                    .NFeCab = nfeCab,
                    .NFeItens = Me.lstNfeItens,
                    .NFeProdLotes = Me.lstLotesProduto,
                    .Emitente = Me.emitente,
                    .Destinatario = Me.destinatario,
                    .NFeBoletos = Me.lstBoleto,
                    .Transportadora = Me.transportadora
            }
        End Function


        ''' <summary>
        ''' Returns the text of the first span inside the first td whose HTML contains the
        ''' criterion, or Nothing when no td matches; the return type is Object, which is why
        ''' callers use If(..., default) and ToString.
        ''' </summary>
        Private Function FindElementTableSpan(elementHtml As HtmlElement, criterio As String)
            Dim elementTd As Object
            ' The match is a substring test on raw HTML, so the first cell in document order wins:
            ' "CNPJ" or "Base de Cálculo ICMS" will also hit any earlier cell whose HTML contains
            ' those words.
            If elementHtml.GetElementsByTagName("td").OfType(Of HtmlElement)().ToList().Where(Function(l) (If(l.InnerHtml, "").Contains(criterio))).ToList().Count > 0 Then
                elementTd = elementHtml.GetElementsByTagName("td").OfType(Of HtmlElement)().ToList().Where(Function(l) (If(l.InnerHtml, "").Contains(criterio))).ToList().FirstOrDefault().GetElementsByTagName("span").OfType(Of HtmlElement).FirstOrDefault().InnerText
            Else
                elementTd = Nothing
            End If
            Return elementTd
        End Function

        ''' <summary>
        ''' Reads the first span of a single cell the caller has already chosen by its label, unlike
        ''' FindElementTableSpan, which searches a whole table.
        ''' </summary>
        Private Function FindElementTdSpan(elementHtml As HtmlElement)
            Dim elementTd = elementHtml.GetElementsByTagName("span").OfType(Of HtmlElement).FirstOrDefault().InnerText
            Return elementTd
        End Function

        ''' <summary>
        ''' Resets every collection and party object, then dispatches each table by its section
        ''' name; the order of the If blocks inside the loop does not matter, but the order of
        ''' tables in the page does.
        ''' </summary>
        Private Sub LerGravarHtml(documentHtml As HtmlDocument)
            Dim dadosGerais As HtmlElement
            Dim strCampo = String.Empty
            emitente = New Emitente
            destinatario = New Destinatario
            nfeCab = New NFeCab
            lstNfeItens = New List(Of NFeItens)
            lstLotesProduto = New List(Of NFeProdLotes)
            lstBoleto = New List(Of NFeBoletos)
            ' Stays Nothing unless a "Dados do Transporte" section is found, so consumers of
            ' NFBaseXml can see a missing carrier as Nothing.
            transportadora = Nothing
            Dim ElemntProduto As HtmlElement = Nothing
            Dim ElemntDadosProduto As HtmlElement = Nothing
            Dim lstElement = documentHtml.GetElementsByTagName("TABLE")
            ' GetElementsByTagName returns nested tables too, so a table inside another is visited
            ' after its outer table and may be dispatched again under the same section name.
            For Each dadosGerais In documentHtml.GetElementsByTagName("TABLE")
                ' The legend is searched under the table's offset parent, the positioned ancestor
                ' that usually wraps the whole section, not under the table itself.
                Dim documentLegendHtml = dadosGerais.OffsetParent.GetElementsByTagName("legend").OfType(Of HtmlElement)().FirstOrDefault()
                If documentLegendHtml IsNot Nothing Then
                    ' When no legend is found, strCampo keeps the previous table's section name,
                    ' so a legend-less table is treated as part of the section before it.
                    strCampo = If(String.IsNullOrEmpty(documentLegendHtml.InnerText), String.Empty, documentLegendHtml.InnerText.Trim())
                End If

                ' Some sections are matched with Contains and others with exact equality; "ICMS"
                ' must be compared exactly because many other legends contain that word.
                If strCampo.Contains("Dados Gerais") Then

                    chaveNfe = FindElementTableSpan(dadosGerais, "Chave de Acesso").ToString()
                End If


                If strCampo.Contains("Dados da NF-e") Then

                    ' If keeps the earlier value when the label is missing, so the series stays
                    ' "1" and the number stays "0" for a page without those cells.
                    serieNF = If(FindElementTableSpan(dadosGerais, "Série"), serieNF).ToString()
                    numNF = If(FindElementTableSpan(dadosGerais, "Número"), numNF).ToString()
                    ' Parsed with the current culture, so day/month order follows the machine's
                    ' settings. A missing label keeps the date read before.
                    dataEmissao = Convert.ToDateTime(If(FindElementTableSpan(dadosGerais, "Data de Emissão"), dataEmissao))

                End If

                ' The header copies chaveNfe, numNF, serieNF and dataEmissao at this point, so
                ' values that appear after the ICMS totals table are never copied into it.
                If strCampo = "ICMS" Then
                    GravarCabNfe(dadosGerais)
                End If

                'Pega o Primeiro Produto Da Lista
                If dadosGerais.GetElementsByTagName("td").OfType(Of HtmlElement).ToList().Where(Function(l) (l.GetAttribute("className") = "fixo-prod-serv-numero" AndAlso l.GetElementsByTagName("span").OfType(Of HtmlElement).ToList().Count > 0)).ToList().Count > 0 Then
                    ' Overwritten by every table that has a numbered product cell with a span, so
                    ' it holds the most recent product row when the matching detail table arrives;
                    ' each row must come before its details.
                    ElemntProduto = dadosGerais
                End If


                ' A table qualifies as product detail when some descendant holds both a "Código do
                ' Produto" label and a legend; each qualifying table creates a new item from the
                ' latest product row.
                If dadosGerais.GetElementsByTagName("*").OfType(Of HtmlElement).ToList().Where(Function(l) (l.GetElementsByTagName("label").OfType(Of HtmlElement).ToList().Where(Function(x) (x.InnerText = "Código do Produto")).ToList().Count > 0 AndAlso l.GetElementsByTagName("legend").OfType(Of HtmlElement).ToList().Count > 0)).ToList().Count > 0 Then
                    ElemntDadosProduto = dadosGerais
                    'Coloca o Parametro da GravarItensNfe  Element Produto, elemnt complemento do Produto.
                    GravarItensNfe(ElemntProduto, ElemntDadosProduto)
                End If

                'Pega o Percentual do IPI
                If strCampo.Contains("Imposto Sobre Produtos Industrializados") Then
                    For Each elemIpi As HtmlElement In dadosGerais.GetElementsByTagName("td")
                        If elemIpi.InnerHtml IsNot Nothing Then
                            If elemIpi.InnerHtml.Contains("<LABEL>Alíquota</LABEL><") Then
                                ' Removing dots strips thousands separators before a
                                ' current-culture parse, for example "1.234,56" becomes "1234,56",
                                ' which a comma-decimal culture reads as 1234.56.
                                nfeItem.IpiAliquota = Convert.ToDecimal(If(FindElementTdSpan(elemIpi), "0").ToString().Replace(".", ""))
                            End If
                            If elemIpi.InnerHtml.Contains("<LABEL>Valor IPI</LABEL>") Then
                                nfeItem.IpiValor = Convert.ToDecimal(If(FindElementTdSpan(elemIpi), "0").ToString().Replace(".", ""))
                            End If
                        End If

                    Next
                End If

                If strCampo = "Dados do Destinatário" Then
                    GravarDadosDestinatario(dadosGerais)
                End If

                If strCampo = "Dados do Emitente" Then
                    GravarDadosEmitente(dadosGerais)
                End If

                ' Each table dispatched under "Duplicatas" produces one installment, numbered
                ' after those already collected.
                If strCampo = "Duplicatas" AndAlso dadosGerais IsNot Nothing Then
                    GravarCobrancaDuplicata(dadosGerais)
                End If

                If strCampo = "Dados do Transporte" AndAlso dadosGerais IsNot Nothing Then
                    transportadora = New Transportadora
                    ' The integer default 0 becomes "0" after ToString, so a missing label skips
                    ' the carrier details below.
                    modalidadeFrete = If(FindElementTableSpan(dadosGerais, "Modalidade do Frete"), 0).ToString()
                End If

                ' Only modality "1" fills the carrier; for other values a transport section leaves
                ' an empty Transportadora object.
                If modalidadeFrete = "1" Then
                    If strCampo = "Transportador" AndAlso dadosGerais IsNot Nothing Then
                        'modalidade 0 Significa Destinatario, ja foi pego na Propriedade    destinatario
                        transportadora.CnpjCpf = If(FindElementTableSpan(dadosGerais, "CNPJ"), "0").ToString()
                        transportadora.Nome = FindElementTableSpan(dadosGerais, "Razão Social / Nome").ToString().ToUpper()
                        transportadora.Endereco = If(FindElementTableSpan(dadosGerais, "Endereço Completo"), String.Empty).ToString.ToUpper
                        transportadora.IE = If(FindElementTableSpan(dadosGerais, "Inscrição Estadual"), String.Empty).ToString.ToUpper
                        transportadora.NomeCidade = If(FindElementTableSpan(dadosGerais, "Município"), "").ToString.ToUpper
                        ' A missing state label falls back to the literal "GO", whereas the other
                        ' carrier fields fall back to empty strings or "0".
                        transportadora.UF = If(FindElementTableSpan(dadosGerais, "UF"), "GO").ToString.ToUpper
                    End If
                End If

            Next

            ' Runs after the walk so every item and the issuer's regime code are already known,
            ' whatever order the sections had in the page.
            If EmitenteCrt = "1" Then
                'Calculo do ICMS Simples Nacional Limite de Sotao Global
                lstNfeItens.ForEach(Function(l) InlineAssignHelper(l.ValorBCIcms, l.ValorProd))

                ' Header totals are replaced by sums over the items, overriding what GravarCabNfe
                ' read from the page; ICMS sums the per-item values read in GravarItensNfe.
                nfeCab.ValorBCIcms = lstNfeItens.Sum(Function(l) l.ValorBCIcms)
                nfeCab.ValorIcms = lstNfeItens.Sum(Function(l) l.ValorIcms)
                lstNfeItens.ForEach(Function(l) InlineAssignHelper(l.ModBCIcms, "1"))
            End If

        End Sub

        ''' <summary>
        ''' Reads the totals table; each label uses FindElementTableSpan's substring search, so the
        ''' first cell in page order containing the text supplies the value.
        ''' </summary>
        Private Sub GravarCabNfe(elementHtml As HtmlElement)
            nfeCab.ChaveNFe = chaveNfe
            nfeCab.NumNF = numNF
            nfeCab.DataEmissao = dataEmissao
            nfeCab.SerieNF = serieNF

            ' Because "Base de Cálculo ICMS" is also contained in "Base de Cálculo ICMS ST", this
            ' line depends on the plain ICMS base cell coming first in the table.
            nfeCab.ValorBCIcms = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Base de Cálculo ICMS"), "0").ToString().Replace(".", ""))
            nfeCab.ValorIcms = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor do ICMS"), "0").ToString().Replace(".", ""))
            nfeCab.ValorBCSubstTrib = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Base de Cálculo ICMS ST"), "0").ToString().Replace(".", ""))
            nfeCab.ValorIcmsSubstTrib = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor ICMS Substituição"), "0").ToString().Replace(".", ""))
            nfeCab.ValorProd = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor Total dos Produtos"), "0").ToString().Replace(".", ""))
            nfeCab.ValorFrete = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor do Frete"), "0").ToString().Replace(".", ""))
            nfeCab.ValorSeguro = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor do Seguro"), "0").ToString().Replace(".", ""))
            nfeCab.ValorOutro = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Outras Despesas Acessórias"), "0").ToString().Replace(".", ""))
            nfeCab.ValorIpi = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor Total do IPI"), "0").ToString().Replace(".", ""))
            nfeCab.TotalNF = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor Total da NFe"), "0").ToString().Replace(".", ""))
            nfeCab.ValorDesconto = Convert.ToDecimal(If(FindElementTableSpan(elementHtml, "Valor Total dos Descontos"), "0").ToString().Replace(".", ""))

        End Sub

        ''' <summary>
        ''' Builds one item from a product row (description, quantity, unit, value by cell class)
        ''' and its detail table (codes, ICMS, lots), then adds it to the item list.
        ''' </summary>
        Private Sub GravarItensNfe(elementProduto As HtmlElement, elementDadosProduto As HtmlElement)
            Dim elementTableProduto As HtmlElement
            Dim elementTableIcms As HtmlElement
            Dim lstElementQtdLoteProduto As List(Of HtmlElement)
            nfeItem = New NFeItens
            nfeItem.ChaveNFE = chaveNfe
            nfeItem.NumNF = numNF
            seqItem += 1
            nfeItem.SeqItem = seqItem
            ' Cells are located by their className; the description is the first td carrying
            ' "fixo-prod-serv-descricao".
            nfeItem.DescrProdFornec = elementProduto.GetElementsByTagName("td").OfType(Of HtmlElement).ToList().Where(Function(l) l.GetAttribute("className") = "fixo-prod-serv-descricao").FirstOrDefault().InnerText
            ' Quantity is parsed after dot removal like the money values, so "1.500,0000" becomes
            ' 1500 under a comma-decimal culture.
            nfeItem.QtdComer = Convert.ToDecimal(elementProduto.GetElementsByTagName("td").OfType(Of HtmlElement).ToList().Where(Function(l) l.GetAttribute("className") = "fixo-prod-serv-qtd").FirstOrDefault().InnerText.Replace(".", ""))
            nfeItem.UniComer = elementProduto.GetElementsByTagName("td").OfType(Of HtmlElement).ToList().Where(Function(l) l.GetAttribute("className") = "fixo-prod-serv-uc").FirstOrDefault().InnerText
            nfeItem.ValorProd = Convert.ToDecimal(elementProduto.GetElementsByTagName("td").OfType(Of HtmlElement).ToList().Where(Function(l) l.GetAttribute("className") = "fixo-prod-serv-vb").FirstOrDefault().InnerText.Replace(".", ""))
            elementTableProduto = Nothing
            elementTableIcms = Nothing
            lstElementQtdLoteProduto = New List(Of HtmlElement)
            Dim contGetElementsTable = 0
            ' Visits every table inside the detail block, nested ones included, so outer wrappers
            ' are seen before the inner tables that hold the actual cells.
            For Each elementFilho As HtmlElement In elementDadosProduto.GetElementsByTagName("TABLE")
                contGetElementsTable += 1
                ' Counts descendants holding both the lot-quantity label and a legend; a nonzero
                ' count marks a wrapper around a whole lot section rather than the lot's own
                ' table.
                Dim lstContLabelDadosProd = elementFilho.GetElementsByTagName("*").OfType(Of HtmlElement).ToList().Where(Function(l) (l.GetElementsByTagName("label").OfType(Of HtmlElement).ToList().Where(Function(x) (x.InnerText = "Quantidade de produtos no lote")).ToList().Count > 0 AndAlso l.GetElementsByTagName("legend").OfType(Of HtmlElement).ToList().Count > 0)).ToList().Count

                If elementFilho.InnerHtml.Contains("<LABEL>Código do Produto</LABEL>") Then
                    ' The last table containing the product-code label wins, so the innermost
                    ' match, visited after its outer wrappers, is the one read below.
                    elementTableProduto = elementFilho
                End If

                '<LABEL>Origem da Mercadoria</LABEL>
                If elementFilho.InnerHtml.Contains("<LABEL>Tributação do ICMS</LABEL>") OrElse elementFilho.InnerHtml.Contains("<LABEL>Origem da Mercadoria</LABEL>") Then
                    ' Either label marks the ICMS table; as above, the last match in visit order
                    ' is kept.
                    elementTableIcms = elementFilho
                End If

                ' Only tables that contain the quantity label but no wrapping legend are kept, so
                ' each lot is collected from its own table and not again from an enclosing one.
                If elementFilho.InnerHtml.Contains("<LABEL>Quantidade de produtos no lote</LABEL>") AndAlso lstContLabelDadosProd = 0 Then
                    lstElementQtdLoteProduto.Add(elementFilho)
                End If

                ' Scans every cell of every visited table for the EAN label; the last one found
                ' sets the barcode.
                For Each elemBarra As HtmlElement In elementFilho.GetElementsByTagName("td")
                    If elemBarra.InnerHtml IsNot Nothing Then
                        If elemBarra.InnerHtml.Contains("<LABEL>Código EAN Comercial</LABEL>") Then
                            nfeItem.CodBarra = If(FindElementTdSpan(elemBarra), "0").ToString()
                        End If
                    End If

                Next


            Next

            ' Product codes, NCM, CFOP and per-item discount, other expenses, freight and
            ' insurance are read only when the product-code table was found.
            If elementTableProduto IsNot Nothing Then
                nfeItem.CodProdFornec = If(FindElementTableSpan(elementTableProduto, "Código do Produto"), "0").ToString()
                nfeItem.CodNCM = FindElementTableSpan(elementTableProduto, "Código NCM").ToString()
                nfeItem.CFOP = If(FindElementTableSpan(elementTableProduto, "CFOP"), "0").ToString()
                nfeItem.ValorDesconto = Convert.ToDecimal(If(FindElementTableSpan(elementTableProduto, "Valor do Desconto"), 0).ToString().Replace(".", ""))
                nfeItem.ValorOutro = Convert.ToDecimal(If(FindElementTableSpan(elementTableProduto, "Outras Despesas Acessórias"), 0).ToString().Replace(".", ""))
                nfeItem.ValorFrete = Convert.ToDecimal(If(FindElementTableSpan(elementTableProduto, "Valor Total do Frete"), 0).ToString().Replace(".", ""))
                nfeItem.ValorSeguro = Convert.ToDecimal(If(FindElementTableSpan(elementTableProduto, "Valor do Seguro"), 0).ToString().Replace(".", ""))

            End If

            ' Cells are tested one by one; each label string includes its closing tag, so
            ' "<LABEL>Valor</LABEL>" matches only a cell whose label text is exactly "Valor".
            If elementTableIcms IsNot Nothing Then

                For Each elemIcms As HtmlElement In elementTableIcms.GetElementsByTagName("td")
                    If elemIcms.InnerHtml IsNot Nothing Then
                        ' The normal ICMS tax label and the Simples Nacional operation code both
                        ' fill CST, with "00" when the cell has no text.
                        If elemIcms.InnerHtml.Contains("<LABEL>Tributação do ICMS</LABEL>") Then
                            nfeItem.CST = If(FindElementTdSpan(elemIcms), "00").ToString()
                            '''' Linha Calcula o CST Simples Nacional

                        ElseIf elemIcms.InnerHtml.Contains("<LABEL>Código de Situação da Operação ? Simples Nacional</LABEL>") Then
                            nfeItem.CST = If(FindElementTdSpan(elemIcms), "00").ToString()
                        End If

                        'Base Valor ICMS

                        If elemIcms.InnerHtml.Contains("<LABEL>Base de Cálculo do ICMS Normal</LABEL>") Then
                            ' The normal-regime base label is checked first; the plain "Base de
                            ' Cálculo" label is the fallback used by other ICMS layouts.
                            nfeItem.ValorBCIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        ElseIf elemIcms.InnerHtml.Contains("<LABEL>Base de Cálculo</LABEL>") Then

                            nfeItem.ValorBCIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        End If

                        'Aliquota ICMS

                        If elemIcms.InnerHtml.Contains("<LABEL>Alíquota do ICMS Normal</LABEL>") Then
                            nfeItem.AliquotaIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        ElseIf elemIcms.InnerHtml.Contains("<LABEL>Alíquota</LABEL>") Then

                            nfeItem.AliquotaIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))
                            '''Calculo do ICMS Simples nacional
                        ElseIf elemIcms.InnerHtml.Contains("<LABEL>Alíquota aplicável de cálculo do crédito </LABEL>") Then
                            nfeItem.AliquotaIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        End If

                        'Valor ICMS Icms

                        If elemIcms.InnerHtml.Contains("<LABEL>Valor do ICMS Normal</LABEL>") Then
                            ' Three labels feed the ICMS value: normal regime, plain "Valor", and
                            ' the Simples Nacional credit value, tried in that order within a
                            ' cell.
                            nfeItem.ValorIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))
                        ElseIf elemIcms.InnerHtml.Contains("<LABEL>Valor</LABEL>") Then

                            nfeItem.ValorIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))
                            '''Calculo de ICMS nfeItem.Simples Nacional
                        ElseIf elemIcms.InnerHtml.Contains("<LABEL>Valor de crédito do ICMS</LABEL>") Then
                            nfeItem.ValorIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))
                        End If

                        If elemIcms.InnerHtml.Contains("<LABEL>Percentual Redução de BC do ICMS Normal</LABEL>") Then
                            nfeItem.PercRedBCIcms = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        End If


                        'Tags Base e Valor e Aliquota do Icms ST

                        If elemIcms.InnerHtml.Contains("<LABEL>Base de Cálculo do ICMS ST</LABEL>") Then
                            nfeItem.ValorBCSubstTrib = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        End If


                        If elemIcms.InnerHtml.Contains("<LABEL>Alíquota do ICMS ST</LABEL>") Then
                            nfeItem.AliquotaIcmsSubstTrib = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))

                        End If
                        If elemIcms.InnerHtml.Contains("<LABEL>Valor do ICMS ST</LABEL>") Then
                            nfeItem.ValorIcmsSubstTrib = Convert.ToDecimal(If(FindElementTdSpan(elemIcms), "0").ToString().Replace(".", ""))
                        End If
                    End If
                Next
                ' Set whenever an ICMS table exists, independent of which labels it contained.
                nfeItem.ModBCIcms = "1"
            End If

            'Pegando dados do Lote Do produto
            If Not lstElementQtdLoteProduto Is Nothing Then
                ' Each kept lot table becomes one lot record carrying the item's sequence, barcode
                ' and supplier code, which must already be set above.
                For Each elementQtdLoteProduto As HtmlElement In lstElementQtdLoteProduto
                    loteProduto = New NFeProdLotes
                    loteProduto.SeqItem = nfeItem.SeqItem
                    loteProduto.ChaveNFe = chaveNfe
                    loteProduto.CodBarra = nfeItem.CodBarra
                    loteProduto.CodProdFornec = nfeItem.CodProdFornec
                    loteProduto.NumNF = numNF
                    For Each elemLoteProduto As HtmlElement In elementQtdLoteProduto.GetElementsByTagName("td")
                        Dim elemStringUpperCase = If(elemLoteProduto.InnerHtml, String.Empty)

                        If elemStringUpperCase.Contains("<LABEL>Nro. do Lote</LABEL>") Then
                            loteProduto.NumLote = FindElementTdSpan(elemLoteProduto).ToString()
                        End If

                        If elemStringUpperCase.Contains("<LABEL>Quantidade de produtos no lote</LABEL>") Then
                            ' The lot quantity is parsed as Double after dot removal and then
                            ' rounded to Integer by CInt, so "1.000,000" gives 1000 under a
                            ' comma-decimal culture.
                            loteProduto.QuantLote = CInt(Convert.ToDouble(FindElementTdSpan(elemLoteProduto).ToString().Replace(".", "")))
                        End If

                        If elemStringUpperCase.Contains("<LABEL>Data de fabricação</LABEL>") Then
                            ' Manufacture and expiry dates are parsed with the current culture,
                            ' like the emission date.
                            loteProduto.DataFabr = Convert.ToDateTime(FindElementTdSpan(elemLoteProduto))
                        End If
                        If elemStringUpperCase.Contains("<LABEL>Data de validade</LABEL>") Then
                            loteProduto.DataValidade = Convert.ToDateTime(FindElementTdSpan(elemLoteProduto))
                        End If

                        If elemStringUpperCase.Contains("<LABEL>Preço Máximo Consumidor</LABEL>") Then
                            loteProduto.PrecoMaximo = Convert.ToDecimal(FindElementTdSpan(elemLoteProduto).ToString().Replace(".", ""))
                        End If
                    Next
                    lstLotesProduto.Add(loteProduto)
                Next
            End If

            ' The item is added only after its lots, so lot sequence numbers always refer to this
            ' item.
            lstNfeItens.Add(nfeItem)
        End Sub

        ''' <summary>
        ''' Fills the recipient from its section; the CNPJ label is looked up twice, once for the
        ''' field and once for the party object.
        ''' </summary>
        Private Sub GravarDadosDestinatario(elementHtml As HtmlElement)
            destinatario.Nome = If(FindElementTableSpan(elementHtml, "Nome / Razão Social"), String.Empty).ToString()
            DestCnpj = If(FindElementTableSpan(elementHtml, "CNPJ"), "0").ToString()
            destinatario.CnpjCpf = If(FindElementTableSpan(elementHtml, "CNPJ"), "0").ToString()
            destinatario.Endereco = If(FindElementTableSpan(elementHtml, "Endereço"), String.Empty).ToString()
            destinatario.Bairro = If(FindElementTableSpan(elementHtml, "Bairro / Distrito"), String.Empty).ToString()
            ' Hyphens are removed from the postal code, so "74000-000" becomes "74000000".
            destinatario.CEP = If(FindElementTableSpan(elementHtml, "CEP"), String.Empty).ToString().Replace("-", "")

            ' The municipality cell is expected as "code - name"; split on the hyphen, "5208707 -
            ' GOIANIA" gives code "5208707" and name "GOIANIA".
            Dim stringSplit = If(FindElementTableSpan(elementHtml, "Município"), String.Empty).ToString().Split("-")

            ' A name that itself contains a hyphen yields more than two parts, so the code becomes
            ' 0 and the city name is left untouched.
            If stringSplit.Count = 2 Then
                destinatario.CodCidade = stringSplit(0).Trim()
                destinatario.NomeCidade = stringSplit(1).Trim()
            Else
                destinatario.CodCidade = 0
            End If

            destinatario.CodPais = 1058
            destinatario.IE = If(FindElementTableSpan(elementHtml, "Inscrição Estadual"), String.Empty).ToString()
            ' Parentheses and hyphens are removed but spaces are kept, so "(62) 3333-4444" becomes
            ' "62 33334444".
            destinatario.TelFixo = If(FindElementTableSpan(elementHtml, "Telefone"), String.Empty).ToString().Replace("(", "").Replace(")", "").Replace("-", "")
        End Sub

        ''' <summary>
        ''' Same reading as the recipient section, plus the regime code that controls the post-walk
        ''' recomputation in LerGravarHtml.
        ''' </summary>
        Private Sub GravarDadosEmitente(ByVal elementHtml As HtmlElement)
            emitente.Nome = If(FindElementTableSpan(elementHtml, "Nome / Razão Social"), String.Empty).ToString()
            emitente.CnpjCpf = If(FindElementTableSpan(elementHtml, "CNPJ"), "0").ToString()
            emitente.Endereco = If(FindElementTableSpan(elementHtml, "Endereço"), String.Empty).ToString()
            emitente.Bairro = If(FindElementTableSpan(elementHtml, "Bairro / Distrito"), String.Empty).ToString()
            emitente.CEP = If(FindElementTableSpan(elementHtml, "CEP"), "0").ToString().Replace("-", "")

            Dim stringSplit = If(FindElementTableSpan(elementHtml, "Município"), String.Empty).ToString().Split("-")

            If stringSplit.Count = 2 Then
                emitente.CodCidade = stringSplit(0).Trim()
                emitente.NomeCidade = stringSplit(1).Trim()
            Else
                emitente.CodCidade = 0
            End If

            emitente.CodPais = 1058
            emitente.IE = Convert.ToString(If(FindElementTableSpan(elementHtml, "Inscrição Estadual"), "0").ToString())
            emitente.TelFixo = If(If(FindElementTableSpan(elementHtml, "Telefone"), String.Empty).ToString().Replace("(", "").Replace(")", "").Replace("-", ""), String.Empty)
            ' Defaults to "0" when absent, which leaves the item and header values as read from
            ' the page.
            EmitenteCrt = If(FindElementTableSpan(elementHtml, "Código de Regime Tributário"), "0").ToString()
        End Sub

        ''' <summary>
        ''' Reads one installment from a table by span position: the second span is the due date and
        ''' the third the value; other spans are ignored.
        ''' </summary>
        Private Sub GravarCobrancaDuplicata(ByVal elementHtml As HtmlElement)
            Dim contDiv = 0
            Dim ValorParcela As Decimal = Nothing
            Dim dataVencimento As Date = New DateTime(1900, 1, 1)
            Dim numParcela As Integer
            ' With no descendants the table is skipped and no installment is added.
            If elementHtml.GetElementsByTagName("*").OfType(Of HtmlElement).ToList().Count > 0 Then
                For Each element As HtmlElement In elementHtml.GetElementsByTagName("span")
                    contDiv += 1

                    ' With fewer than three spans the installment keeps its defaults, 1900-01-01
                    ' as due date and 0 as value.
                    If contDiv = 2 Then
                        dataVencimento = Convert.ToDateTime(element.InnerText)
                    End If
                    If contDiv = 3 Then
                        ValorParcela = Convert.ToDecimal(element.InnerText.Replace(".", ""))
                    End If
                Next
                ' The parcel number is one above the highest already stored, so installments read
                ' in page order are numbered 1, 2, 3 regardless of what the page shows.
                numParcela = If(lstBoleto.Count > 0, lstBoleto.Max(Function(l) l.NumParcela + 1), 1)
                boleto = New NFeBoletos
                boleto.ChaveNFe = chaveNfe
                boleto.DataEmissao = dataEmissao
                boleto.Valor = ValorParcela
                boleto.Vencimento = dataVencimento
                boleto.NumParcela = numParcela
                lstBoleto.Add(boleto)
            End If

        End Sub

        ''' <summary>
        ''' Assigns and returns the value so an assignment can be written inside a Function lambda;
        ''' passing a property ByRef makes VB write the new value back to it.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
            target = value
            Return value
        End Function
    End Class

End Namespace
