' Turns an authorized electronic invoice XML with an nfeProc root into the objects that NFeBase
' bundles. Both constructors pass an XDocument to LerGravarXml. It strips default namespace
' declarations so the unprefixed XPath paths match, reads header values into fields, builds
' tag-to-property maps by reflection, then calls the Gravar* routines that fill the header, items,
' lots, installments, parties and transport. Those routines share instance state: header fields
' read first are copied into each record, and the item being built sits in registroNoDet while its
' lots are filled. NFBaseXml collects the result; the shared ValidarXml* functions only check
' structure.
Imports System.Text.RegularExpressions
Imports System.Xml.Linq
Imports System.Xml.XPath

Namespace NFeLib.Notas
Public Class NFeImportXml
    ''' <summary>
    ''' Header values start as "0" (serie as "1") and keep those values when their tag is absent;
    ''' the default chaveNfe of "0" is shorter than 44 characters, so it falls through to the Id
    ''' fallback in LerGravarXml.
    ''' </summary>
    Private chaveNfe As String = "0"
    Private numNF As String = "0"
    Private serie As String = "1"
    Private cnpjEmitente As String = "0"
    Private modFrete As String = "0"
    Private emitenteCrt As String = "0"
    Private destCnpjCpf As String = "0"
    Private natOperacao As String = String.Empty
    Private dataEmissao As Date
    ''' <summary>
    ''' Counter for cobr/dup entries; it is never reset, so installments are numbered 1, 2, 3 in
    ''' document order for the one document an instance reads.
    ''' </summary>
    Private numParcela As Integer = 0
    Private infAdicionais As String = String.Empty

    ''' <summary>
    ''' Result objects; each stays Nothing until its Gravar* routine completes without an
    ''' XmlException.
    ''' </summary>
    Private emitente As Classes.Emitente
    Private destinatario As Classes.Destinatario
    Private nfeCab As NFeCab
    ''' <summary>
    ''' Item record currently being filled; GravarItensNfe creates it, GravarItensNoDet writes into
    ''' it and GravarLotesProduto reads from it, so for each det they must run in that order.
    ''' </summary>
    Private registroNoDet As NFeItens
    Private registroLoteProduto As NFeProdLotes
    Private transporte As NFeTransporte
    Private transportadora As Classes.Transportadora
    Private lstNfeItens As List(Of NFeItens)
    Private lstLotesProduto As List(Of NFeProdLotes)
    Private lstBoleto As List(Of NFeBoletos)
    ''' <summary>
    ''' Each map goes from an XML tag local name to a property name of the matching class, built by
    ''' FieldsClass; they are empty until LerGravarXml fills them, and every Gravar* routine depends
    ''' on them.
    ''' </summary>
    Private dicFieldsNfCab As Dictionary(Of String, String)
    Private dicFieldsNfItens As Dictionary(Of String, String)
    Private dicFieldsLotesProd As Dictionary(Of String, String)
    Private dicFieldsBoleto As Dictionary(Of String, String)
    Private dicFieldsEmit As Dictionary(Of String, String)
    Private dicFieldsDest As Dictionary(Of String, String)
    Private dicFieldsTransporte As Dictionary(Of String, String)
    Private dicFieldsTransportadora As Dictionary(Of String, String)

    ''' <summary>
    ''' Returns True only when the file has at least one det, emit, dest, ide/nNF and
    ''' protNFe/infProt/chNFe under an nfeProc root, so an NFe without the protocol wrapper yields
    ''' False. Only XmlException becomes False; errors such as a missing file reach the caller.
    ''' </summary>
    Public Shared Function ValidarXmlNFe(ByVal pathXml As String) As Boolean
        Try
            Dim parsedDoc As XDocument
            Dim xmlDoc As XDocument
            Dim xmlDocS As String

            'Carrega o arquivo XML e remove o namespace.
            xmlDoc = XDocument.Load(pathXml)
            ' Removing the xmlns="..." text leaves the elements in no namespace; without it the
            ' prefix-free XPath below would match nothing and every count would be zero.
            xmlDocS = Regex.Replace(xmlDoc.ToString(), "xmlns="".+""", String.Empty)
            parsedDoc = XDocument.Parse(xmlDocS)
            Dim countDet As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/det"))
            Dim countEmit As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit"))
            Dim countDest As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest"))
            Dim countNF As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/nNF"))
            Dim countchnf As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/protNFe/infProt/chNFe"))
            ' A single zero count is enough to make the result False.
            Return (If(countDet = 0 OrElse countEmit = 0 OrElse countDest = 0 OrElse countNF = 0 OrElse countchnf = 0, False, True))
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the same checks as the path overload on an XmlDocument that is already loaded; its
    ''' OuterXml is reparsed into an XDocument so the same regex and XPath logic apply.
    ''' </summary>
    Public Shared Function ValidarXmlNFe(ByVal xmlDoc As Xml.XmlDocument) As Boolean
        Try
            Dim parsedDoc As XDocument
            Dim XmlDocS As String

            parsedDoc = XDocument.Parse(xmlDoc.OuterXml)

            'Carrega o arquivo XML e remove o namespace.
            XmlDocS = Regex.Replace(parsedDoc.ToString(), "xmlns="".+""", String.Empty)
            parsedDoc = XDocument.Parse(XmlDocS)

            Dim countDet As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/det"))
            Dim countEmit As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit"))
            Dim countDest As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest"))
            Dim countNF As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/nNF"))
            Dim countchnf As Integer = Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/protNFe/infProt/chNFe"))
            Return (If(countDet = 0 OrElse countEmit = 0 OrElse countDest = 0 OrElse countNF = 0 OrElse countchnf = 0, False, True))
        Catch ex As Xml.XmlException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks only that the string is well-formed XML; invoice structure is not examined.
    ''' </summary>
    Public Shared Function ValidarXml(ByVal strXml As String) As Boolean
        Try
            XDocument.Parse(strXml)
            Return True
        Catch ex As Xml.XmlException
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the file and fills the instance; a malformed document is absorbed here, leaving fields
    ''' at their defaults, so NFBaseXml may return members that are Nothing.
    ''' </summary>
    Sub New(ByVal pathXml As String)
        Try
            LerGravarXml(XDocument.Load(pathXml))
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Same as the path constructor, starting from an XmlDocument reparsed through its OuterXml.
    ''' </summary>
    Sub New(ByVal doc As Xml.XmlDocument)
        Try
            LerGravarXml(XDocument.Parse(doc.OuterXml))
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Collects the parsed parts into one NFeBase; the lists are the same instances this object
    ''' built, and parts whose tags were absent stay Nothing.
    ''' </summary>
    Public Function NFBaseXml() As NFeBase
        Return New NFeBase With {.NFeCab = nfeCab, .NFeItens = lstNfeItens, .NFeProdLotes = lstLotesProduto, .Emitente = emitente,
            .Destinatario = destinatario, .NFeBoletos = lstBoleto, .Transportadora = transportadora, .Transporte = transporte}
    End Function

    ''' <summary>
    ''' Runs the import in a fixed order: namespace removal, header values, field maps, then
    ''' emitente, destinatário, totals, items, installments, carrier, transport, and finally the CRT
    ''' adjustment. Only XmlException is caught here; other failures, such as bad conversions,
    ''' propagate out of the constructor.
    ''' </summary>
    Private Sub LerGravarXml(ByVal XmlDocument As XDocument)
        Try
            Dim parsedDoc As XDocument
            Dim XmlDocS As String

            'Carrega o arquivo XML e remove o namespace.
            XmlDocS = Regex.Replace(XmlDocument.ToString(), "xmlns="".+""", String.Empty)
            parsedDoc = XDocument.Parse(XmlDocS)
            ' These queries are lazy; each Count or loop below evaluates them again against
            ' parsedDoc.
            Dim xmlListItens = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/det")
            Dim xmlTotalNfe = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/total/ICMSTot")
            Dim xmlTransportadora = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/transp/transporta")
            Dim xmlTransportadoraVol = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/transp/vol")
            Dim xmlTransportadoraVeiculos = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/transp/veicTransp")
            Dim xmlCobrancaFatura = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/cobr/dup")
            Dim xmlEmitente = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit")
            Dim xmlDestinatario = parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest")

            'Pegando a chave do Arquivo xml.        
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/protNFe/infProt/chNFe")) > 0 Then
                ' FirstOrDefault keeps only the first chNFe when there are several.
                chaveNfe = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/protNFe/infProt/chNFe")).Value
            End If
            'Validando chave nula
            If chaveNfe.Length < 44 Then
                Dim strchave As String = Linq.Enumerable.FirstOrDefault(Xml.Linq.Extensions.Attributes(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe"), "Id")).Value
                strchave = strchave.Remove(0, 3)
                chaveNfe = strchave
            End If
            'Pegando Numero da Nf
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/nNF")) > 0 Then
                numNF = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/nNF")).Value
            End If
            'Pegando serie da Nf
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/serie")) > 0 Then
                serie = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/serie")).Value
            End If
            'Pegando dataemisao da Nf
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/dEmi")) > 0 Then
                ' Convert.ToDateTime parses dEmi with the current culture's date rules.
                dataEmissao = Convert.ToDateTime(Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/dEmi")).Value)
            ElseIf (Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/dhEmi")) > 0) Then
                    ' dhEmi is converted to Date and only its date part is kept, which drops the
                    ' time of day.
                    dataEmissao = CDate(Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/dhEmi")).Value).Date
            Else
                ' With neither dEmi nor dhEmi present, the current day is used as the issue date.
                dataEmissao = Date.Today
            End If
            'Pegando CNPJ Emitente
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit/CNPJ")) > 0 Then
                cnpjEmitente = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit/CNPJ")).Value
            End If
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/transp/modFrete")) > 0 Then
                modFrete = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/transp/modFrete")).Value
            End If
            'Pegando os campos de informações adicionais
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/infAdic/infCpl")) > 0 Then
                infAdicionais = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/infAdic/infCpl")).Value
            End If
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/natOp")) > 0 Then
                natOperacao = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/ide/natOp")).Value
            End If

            'Percorrendo os Fields
            dicFieldsNfCab = FieldsClass(Of NFeCab)(New NFeCab)
            dicFieldsNfItens = FieldsClass(Of NFeItens)(New NFeItens)
            dicFieldsLotesProd = FieldsClass(Of NFeProdLotes)(New NFeProdLotes)
            dicFieldsBoleto = FieldsClass(Of NFeBoletos)(New NFeBoletos)
            dicFieldsEmit = FieldsClass(Of Classes.Emitente)(New Classes.Emitente)
            dicFieldsDest = FieldsClass(Of Classes.Destinatario)(New Classes.Destinatario)
            dicFieldsTransporte = FieldsClass(Of NFeTransporte)(New NFeTransporte)
            dicFieldsTransportadora = FieldsClass(Of Classes.Transportadora)(New Classes.Transportadora)

            'Gravando dados do emitente
            If Convert.ToInt32(Linq.Enumerable.Count(xmlEmitente)) > 0 Then
                ' CRT is read from under emit. If it is not found there, emitenteCrt stays
                ' "0" and the recompute below is skipped.
                If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit/CRT")) > 0 Then
                    emitenteCrt = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/emit/CRT")).Value
                End If
                GravarDadosEmitente(xmlEmitente)
            End If

            'Gravando dados do destinatário
            If Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest/CNPJ")) > 0 Then
                destCnpjCpf = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest/CNPJ")).Value
            ElseIf (Linq.Enumerable.Count(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest/CPF")) > 0) Then
                destCnpjCpf = Linq.Enumerable.FirstOrDefault(parsedDoc.XPathSelectElements("nfeProc/NFe/infNFe/dest/CPF")).Value
            End If

            'Gravando dados do destinatário
            If Convert.ToInt32(Linq.Enumerable.Count(xmlDestinatario)) > 0 Then
                GravarDadosDestinatario(xmlDestinatario)
            End If

            'Gravando Totais da Nfe
            If Linq.Enumerable.Count(xmlTotalNfe) > 0 Then GravarCabNfe(xmlTotalNfe)

            'Gravando Itens da Nfe
            If Linq.Enumerable.Count(Xml.Linq.Extensions.Elements(xmlListItens)) > 0 Then
                lstNfeItens = New List(Of NFeItens)
                lstLotesProduto = New List(Of NFeProdLotes)
                For Each itens In xmlListItens
                    ' The nItem attribute of each det, parsed as Int32, becomes the item's
                    ' SeqItem.
                    Dim idDet As Integer = Convert.ToInt32(Linq.Enumerable.FirstOrDefault(itens.Attributes("nItem")).Value)
                    ' Each det is passed as a string and reparsed, so GravarItensNfe can query it
                    ' with paths relative to det.
                    GravarItensNfe(itens.ToString, idDet)
                Next
            End If

            ' Each dup becomes one NFeBoletos, numbered by numParcela in order of appearance.
            If Linq.Enumerable.Count(xmlCobrancaFatura) > 0 Then
                lstBoleto = New List(Of NFeBoletos)
                For Each item As Xml.Linq.XElement In xmlCobrancaFatura
                    GravarCobrancaDuplicata(item.ToString)
                Next
            End If

            'Gravando Transportadora
            If Linq.Enumerable.Count(xmlTransportadora) > 0 Then
                GravarDadosTransportadora(xmlTransportadora)
            Else
                transportadora = Nothing
            End If

            'Gravando Transportes
            If Linq.Enumerable.Count(xmlTransportadora) > 0 OrElse Linq.Enumerable.Count(xmlTransportadoraVol) > 0 Then
                GravarDadosTransportes(xmlTransportadoraVol, xmlTransportadoraVeiculos)
            Else
                transporte = Nothing
            End If

            ' For CRT "1" each item's ICMS base is set to its product value, and the header base
            ' and ICMS totals are recomputed as sums over the items; for example, two items with
            ' ValorProd 100 and 50 give nfeCab.ValorBCIcms 150. This needs lstNfeItens and nfeCab
            ' to have been built above.
            If emitenteCrt = "1" Then
                lstNfeItens.ForEach(Sub(l) l.ValorBCIcms = l.ValorProd)
                nfeCab.ValorBCIcms = Linq.Enumerable.Sum(lstNfeItens, Function(l) l.ValorBCIcms)
                nfeCab.ValorIcms = Linq.Enumerable.Sum(lstNfeItens, Function(l) l.ValorIcms)
                lstNfeItens.ForEach(Sub(l) l.ModBCIcms = "1")
            End If

        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Starts a header with the key, number, series, issue date and additional info already read,
    ''' then maps each ICMSTot child through dicFieldsNfCab; unmapped tags are ignored.
    ''' </summary>
    Private Sub GravarCabNfe(ByVal xElement As IEnumerable(Of XElement))
        Try
            Dim nfeCab As New NFeCab With {
                .ChaveNFe = chaveNfe,
                .NumNF = numNF,
                .SerieNF = serie,
                .DataEmissao = dataEmissao,
                .InfAdicionais = infAdicionais
                }

            For Each node As XElement In Xml.Linq.Extensions.Elements(xElement)
                If dicFieldsNfCab.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(NFeCab).GetProperty(dicFieldsNfCab(node.Name.LocalName))
                    info.SetValue(nfeCab, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next
            ' The header is stored in the field only after all totals are set.
            Me.nfeCab = nfeCab
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds one NFeItens from a det fragment and appends it to lstNfeItens: product fields first,
    ''' then lots from prod/med, then ICMS and IPI fields.
    ''' </summary>
    Private Sub GravarItensNfe(ByVal parseDet As String, ByVal idDet As Integer)
        Try
            Dim codBarra As String = String.Empty

            'Pegando pedaco da tag det do xml
            Dim parsedDet = XElement.Parse(parseDet)

            Dim xProd = parsedDet.XPathSelectElements("prod")
            Dim xMed = parsedDet.XPathSelectElements("prod/med")
            Dim xIcmsTot = parsedDet.XPathSelectElements("imposto/ICMS")
            ' Elements on imposto/IPI/IPITrib yields the IPI fields themselves, such as CST, vBC,
            ' pIPI and vIPI.
            Dim xIpi = Xml.Linq.Extensions.Elements(parsedDet.XPathSelectElements("imposto/IPI/IPITrib"))

            registroNoDet = New NFeItens With {.ChaveNFE = chaveNfe, .NumNF = numNF, .SeqItem = idDet}
            ' Product fields must be set before the lots, because GravarLotesProduto copies
            ' CodProdFornec, CodBarra and SeqItem from registroNoDet.
            GravarItensNoDet(Xml.Linq.Extensions.Elements(xProd))

            ' Each med element yields one lot record, so a det with two med entries produces two
            ' NFeProdLotes sharing one SeqItem.
            For Each info As XElement In xMed
                registroLoteProduto = New NFeProdLotes
                GravarLotesProduto(info.Elements)
                lstLotesProduto.Add(registroLoteProduto)
            Next

            ' ICMS holds a group element whose name varies by tax situation, for example ICMS00 or
            ' ICMSSN101; iterating the children of ICMS reaches that group, and the group's own
            ' children carry the actual fields.
            For Each icmsTot As XElement In Xml.Linq.Extensions.Elements(xIcmsTot)
                Dim DocXml = Xml.Linq.XElement.Parse(icmsTot.ToString)
                GravarItensNoDet(icmsTot.Elements)
            Next

            For Each info As XElement In xIpi
                ' IPI tags are looked up with an "IPI" prefix, so IPITrib/CST maps through the key
                ' "IPICST" and does not overwrite the item's ICMS CST.
                If dicFieldsNfItens.ContainsKey("IPI" + info.Name.LocalName) Then
                    Dim property_info As Reflection.PropertyInfo = GetType(NFeItens).GetProperty(dicFieldsNfItens("IPI" + info.Name.LocalName))
                    property_info.SetValue(registroNoDet, GetTypeValueXml(property_info.PropertyType, info.Value), Nothing)
                End If
            Next

            lstNfeItens.Add(registroNoDet)
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Copies each element's value into registroNoDet through dicFieldsNfItens, converting with
    ''' GetTypeValueXml; unmapped tags are skipped.
    ''' </summary>
    Private Sub GravarItensNoDet(ByVal lstElement As IEnumerable(Of XElement))
        Try
            For Each node As XElement In lstElement
                Dim keyField As String = String.Empty
                ' Simples Nacional tags are folded onto the regular ICMS keys: CSOSN fills the
                ' same property as CST, pCredSN the same as pICMS, and vCredICMSSN the same as
                ' vICMS. Elements are applied in order, so a later tag mapped to the same property
                ' overwrites an earlier one.
                Select Case node.Name.LocalName
                    Case "CSOSN"
                        keyField = "CST"
                    Case "pCredSN"
                        keyField = "pICMS"
                    Case "vCredICMSSN"
                        keyField = "vICMS"
                    Case Else
                        keyField = node.Name.LocalName
                End Select
                If dicFieldsNfItens.ContainsKey(keyField) Then
                    Dim info As Reflection.PropertyInfo = GetType(NFeItens).GetProperty(dicFieldsNfItens(keyField))
                    info.SetValue(registroNoDet, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Fills registroLoteProduto from the children of one med element and ties it to the current
    ''' item.
    ''' </summary>
    Private Sub GravarLotesProduto(ByVal lstElement As IEnumerable(Of XElement))
        Try
            For Each node As XElement In lstElement
                Dim itemValue As Object
                If node.Name.LocalName = "qLote" Then
                    ' qLote becomes an Integer: "." is swapped for "," and Convert.ToDecimal
                    ' parses with the current culture, so under a comma-decimal culture "12.000"
                    ' gives 12; CInt rounds halves to even, so 10.5 gives 10.
                    itemValue = CInt(Convert.ToDecimal(node.Value.Replace(".", ",")))
                Else
                    itemValue = node.Value
                End If
                If dicFieldsLotesProd.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(NFeProdLotes).GetProperty(dicFieldsLotesProd(node.Name.LocalName))
                    info.SetValue(registroLoteProduto, GetTypeValueXml(info.PropertyType, itemValue.ToString), Nothing)
                    ' These link fields are assigned only when at least one child matched a mapped
                    ' tag, and CodProduto is reset to 0 each time.
                    registroLoteProduto.CodProdFornec = registroNoDet.CodProdFornec
                    registroLoteProduto.CodBarra = registroNoDet.CodBarra
                    registroLoteProduto.ChaveNFe = chaveNfe
                    registroLoteProduto.NumNF = numNF
                    registroLoteProduto.CodProduto = 0
                    registroLoteProduto.SeqItem = registroNoDet.SeqItem
                End If
            Next
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Maps the direct emit children and then the enderEmit children onto one new Emitente, which
    ''' replaces the emitente field only if no XmlException occurs.
    ''' </summary>
    Private Sub GravarDadosEmitente(ByVal lstElement As IEnumerable(Of XElement))
        Try
            Dim Cnpj As String = String.Empty
            ' Comparing Name with a plain string works because the namespace was removed earlier,
            ' leaving names in no namespace.
            Dim ender = Linq.Enumerable.Where(Xml.Linq.Extensions.Elements(lstElement), Function(cri) cri.Name = "enderEmit")
            Dim emitente = New Classes.Emitente

            For Each node As XElement In Xml.Linq.Extensions.Elements(lstElement)
                If dicFieldsEmit.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(Classes.Emitente).GetProperty(dicFieldsEmit(node.Name.LocalName))
                    info.SetValue(emitente, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next

            For Each node As XElement In Xml.Linq.Extensions.Elements(ender)
                If dicFieldsEmit.ContainsKey(node.Name.LocalName) Then
                    ' Address properties are resolved on Classes.Pessoa but set on the Emitente
                    ' instance, so each mapped address name must exist on Pessoa.
                    Dim info As Reflection.PropertyInfo = GetType(Classes.Pessoa).GetProperty(dicFieldsEmit(node.Name.LocalName))
                    info.SetValue(emitente, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next
            Me.emitente = emitente
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' Uses the same two-pass mapping as the emitente, over dest and enderDest, then applies the
    ''' CNPJ or CPF read in LerGravarXml.
    ''' </summary>
    Private Sub GravarDadosDestinatario(ByVal lstElement As IEnumerable(Of XElement))
        Try
            Dim ender = Linq.Enumerable.Where(Xml.Linq.Extensions.Elements(lstElement), Function(cri) cri.Name = "enderDest")

            Dim dest = New Classes.Destinatario
            For Each node As XElement In Xml.Linq.Extensions.Elements(lstElement)
                If dicFieldsDest.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(Classes.Destinatario).GetProperty(dicFieldsDest(node.Name.LocalName))
                    info.SetValue(dest, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next

            For Each node As XElement In Xml.Linq.Extensions.Elements(ender)
                If dicFieldsDest.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(Classes.Destinatario).GetProperty(dicFieldsDest(node.Name.LocalName))
                    info.SetValue(dest, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next
            ' Replaces any CNPJ/CPF the mapping may have set with the value chosen earlier, where
            ' CNPJ is preferred over CPF.
            dest.CnpjCpf = destCnpjCpf
            destinatario = dest
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Adds one installment to lstBoleto from a dup fragment, carrying the note key and issue date.
    ''' </summary>
    Private Sub GravarCobrancaDuplicata(ByVal ParseCobrDup As String)
        Try
            ' Incremented before parsing, so the first dup becomes installment 1.
            numParcela += 1
            Dim parsedDoc = XElement.Parse(ParseCobrDup)
            Dim nfbol As New NFeBoletos With {.ChaveNFe = chaveNfe, .DataEmissao = dataEmissao}
            For Each node As XElement In parsedDoc.Elements
                If dicFieldsBoleto.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(NFeBoletos).GetProperty(dicFieldsBoleto(node.Name.LocalName))
                    info.SetValue(nfbol, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                    ' NumParcela is set only when at least one dup child is mapped.
                    nfbol.NumParcela = numParcela
                End If
            Next
            lstBoleto.Add(nfbol)
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Builds the transport record from the vol children, with ModFrete taken from the header value
    ''' read earlier.
    ''' </summary>
    Private Sub GravarDadosTransportes(ByVal lstVol As IEnumerable(Of XElement), ByVal lstVeic As IEnumerable(Of XElement))
        Try
            Dim placa = String.Empty
            Dim uf = String.Empty

            If (Linq.Enumerable.Count(Linq.Enumerable.Where(Xml.Linq.Extensions.Elements(lstVeic), Function(cri) cri.Name = "placa")) > 0) Then
                placa = Linq.Enumerable.FirstOrDefault(Linq.Enumerable.Where(Xml.Linq.Extensions.Elements(lstVeic), Function(cri) cri.Name = "placa")).Value
            Else
                placa = String.Empty
            End If

            If (Linq.Enumerable.Count(Linq.Enumerable.Where(Xml.Linq.Extensions.Elements(lstVeic), Function(cri) cri.Name = "UF")) > 0) Then
                uf = Linq.Enumerable.FirstOrDefault(Linq.Enumerable.Where(Xml.Linq.Extensions.Elements(lstVeic), Function(cri) cri.Name = "UF")).Value
            Else
                uf = String.Empty
            End If

            Dim trp = New NFeTransporte With {.ModFrete = modFrete}
            For Each node As XElement In Xml.Linq.Extensions.Elements(lstVol)
                If dicFieldsTransporte.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(NFeTransporte).GetProperty(dicFieldsTransporte(node.Name.LocalName))
                    info.SetValue(trp, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next
            transporte = trp
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Fills a Transportadora from the transporta children; xEnder is assigned to Endereco directly
    ''' and the other tags go through dicFieldsTransportadora.
    ''' </summary>
    Private Sub GravarDadosTransportadora(ByVal lstTransp As IEnumerable(Of XElement))
        Try
            Dim transp = New Classes.Transportadora
            For Each node As XElement In Xml.Linq.Extensions.Elements(lstTransp)
                If node.Name.LocalName = "xEnder" Then
                    transp.Endereco = node.Value
                ElseIf dicFieldsTransportadora.ContainsKey(node.Name.LocalName) Then
                    Dim info As Reflection.PropertyInfo = GetType(Classes.Transportadora).GetProperty(dicFieldsTransportadora(node.Name.LocalName))
                    info.SetValue(transp, GetTypeValueXml(info.PropertyType, node.Value), Nothing)
                End If
            Next
            transportadora = transp
        Catch ex As Xml.XmlException
            Dim msg As String = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Converts a tag's text to the target property type. Date, Decimal, Short, Integer and Long
    ''' are converted, and any other type gets the raw string, so a mapped property of another type
    ''' must accept a String in SetValue.
    ''' </summary>
    Private Function GetTypeValueXml(ByVal type As Type, ByVal value As String) As Object
        If (type Is GetType(Date)) Then
            Return CDate(value)
        ElseIf (type Is GetType(Decimal)) Then
            ' Decimal text uses "." in the XML; it is swapped for "," before CDec, which parses
            ' with the current culture, so "1234.56" gives 1234.56 under a comma-decimal culture.
            Return CDec(value.Replace(".", ","))
        ElseIf (type Is GetType(Short)) Then
            Return CShort(value)
        ElseIf (type Is GetType(Integer)) Then
            Return CInt(value)
        ElseIf (type Is GetType(Int64)) Then
            Return CLng(value)
        Else
            Return value
        End If
    End Function

    ''' <summary>
    ''' Builds a map from each field's FieldNFe, used as the XML tag name, to its FieldName, used as
    ''' the property name, and skips fields whose FieldNFe is empty. Dictionary.Add throws
    ''' ArgumentException if two fields share one FieldNFe.
    ''' </summary>
    Private Function FieldsClass(Of T)(ByVal obj As T) As Dictionary(Of String, String)
        Dim dicReturn As New Dictionary(Of String, String)
        Dim classField As List(Of AcessoDados.Field) = AcessoDados.Field.GetFields(Of T)(obj)
        For Each item As AcessoDados.Field In classField.Where(Function(l) l.FieldNFe.Length > 0).ToList
            dicReturn.Add(item.FieldNFe, item.FieldName)
        Next
        Return dicReturn
    End Function

End Class
End Namespace
