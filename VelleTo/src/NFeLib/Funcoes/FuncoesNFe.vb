' Builds, serializes, deserializes and schema-validates NF-e XML, and adds helpers for ICMS
' display values, word wrapping, GZip/Base64 text and the access-key check digit. Documents are
' produced two ways: through XmlSerializer (Serializar, GeraLoteEventoNFe) or by writing markup by
' hand (GeraXMLEventoNFe and the envEvento, enviNFe and nfeProc templates, which are parsed back
' with LoadXml). GerarEventoNFe fills an evento object that GeraXMLEventoNFe or GeraLoteEventoNFe
' then turns into XML. In ValidaXML, Validar, ValidarSchema and the handlers share the shared
' field erro, and each validation resets it before reading the document. The compress and
' decompress pair round-trip UTF-8 text, and both directions read their stream through
' ToByteArray.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento

Namespace NFeLib.Funcoes

    Public Class FuncoesNFe
        ''' <summary>
        ''' Shared culture used by GetIcms with the "N" format, which gives a period as the group
        ''' separator, a comma as the decimal separator and two decimals, so 1234.5 is written as
        ''' "1.234,50".
        ''' </summary>
        Public Shared ptBR As New CultureInfo("pt-BR")

        ''' <summary>
        ''' Serializa um objeto em um documento XML.
        ''' </summary>
        ''' <param name="objectToSerialize">Objeto a ser serializado.</param>
        ''' <param name="strUrl">Namespace apontando para o Schema do XML.</param>
        ''' <returns>XmlDocument</returns>
        ''' <remarks></remarks>
        Public Shared Function Serializar(ByVal objectToSerialize As Object, Optional strUrl As String = Nothing) As XmlDocument

            'Set xsi and xsd namespaces
            Dim xmlnsSerialize As XmlSerializerNamespaces = New XmlSerializerNamespaces()

            ' With no namespace given, the NF-e namespace becomes the unprefixed default.
            ' Supplying only this one entry also stops XmlSerializer from adding its own xsi and
            ' xsd declarations to the root.
            If (strUrl Is Nothing) Then
                strUrl = "http://www.portalfiscal.inf.br/nfe"
            End If

            'Gravamos a string xmlns="http://www.portalfiscal.inf.br/nfe"
            xmlnsSerialize.Add("", strUrl)


            ' The object is written to memory and then loaded again, so the caller gets an
            ' editable XmlDocument instead of text.
            Dim streamPrinc As Stream = New MemoryStream()
            Dim docPrinc As XmlDocument = New XmlDocument()

            ' Default writer settings are used, so the output is UTF-8 and carries an XML
            ' declaration.
            Dim xmlTextWriter As XmlWriter = XmlWriter.Create(streamPrinc)
            ' The serializer is built from the runtime type, so any XmlSerializer-compatible class
            ' can be passed. A Nothing argument fails here with a NullReferenceException.
            Dim xmlSerialize As XmlSerializer = New XmlSerializer(objectToSerialize.GetType())

            'Serializamos o objeto partindo da raiz do XML
            xmlSerialize.Serialize(xmlTextWriter, objectToSerialize, xmlnsSerialize)

            ' Flushing pushes the writer's buffered output into the stream. Without this step,
            ' Load could see a truncated document.
            xmlTextWriter.Flush()
            streamPrinc.Flush()

            ' The stream has to be rewound before Load. Otherwise reading starts at the end and
            ' finds no root element.
            streamPrinc.Position = 0

            docPrinc.Load(streamPrinc)

            Return docPrinc

        End Function

        ''' <summary>
        ''' Deserializa uma string XML, e cria uma instância de objeto.
        ''' </summary>
        ''' <param name="xml">String XML.</param>
        ''' <returns>Retorna Object.</returns>
        ''' <remarks></remarks>
        Public Shared Function DeserializarNFe(Of T As {Class, New})(ByVal xml As String) As T

            Dim docPrinc As XmlDocument = New XmlDocument()

            Dim resultado As T = Nothing

            ' Any parse or type error is rethrown unchanged, so malformed XML reaches the caller
            ' as the serializer's own exception.
            Try
                ' An instance is created only to supply the type to the serializer. It is then
                ' replaced by the deserialized object.
                resultado = Activator.CreateInstance(Of T)()
                Dim str As StringReader = New StringReader(xml)

                Dim xmlSerialize As XmlSerializer = New XmlSerializer(resultado.GetType())
                resultado = DirectCast(xmlSerialize.Deserialize(str), T)

                Return resultado
            Catch ex As Exception
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Maps a numeric code to a response type and returns it as Object: 1 situation query, 2
        ''' event reception, 3 service status, 4 number inutilization, 5 authorization, 6 receipt
        ''' query. Any other code leaves objeto unassigned, so the result is Nothing.
        ''' </summary>
        Public Shared Function DeserializarNFe(ByVal iTipoClasse As Integer, ByVal xml As String)
            Dim objeto

            Select Case iTipoClasse
                Case 1
                    objeto = DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.ConsSitNFe.retConsSitNFe)(xml)
                Case 2
                    objeto = DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.retEnvEvento)(xml)
                Case 3
                    objeto = DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Status.retConsStatServ)(xml)
                Case 4
                    objeto = DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Inutilizacao.infInutRet)(xml)
                Case 5
                    objeto = DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retEnviNFe)(xml)
                Case 6
                    objeto = DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.Autorizacao.retConsReciNFe)(xml)
            End Select

            Return objeto
        End Function

        ''' <summary>
        ''' Reads XmlSerializer list markup into a List(Of T). The text is encoded as ASCII first,
        ''' so any non-ASCII character becomes '?' before parsing. Input of length 0 or 1 returns an
        ''' empty list without parsing.
        ''' </summary>
        Public Shared Function DeserializeStringListT(Of T)(ByVal strTexto As String) As List(Of T)
            Dim mBuff() As Byte = System.Text.ASCIIEncoding.ASCII.GetBytes(strTexto)

            Using ms As New IO.MemoryStream(mBuff)
                ms.Position = 1
                ' The Seek returns the stream to its first byte, so deserialization reads the
                ' whole text whatever Position held before.
                ms.Seek(0, System.IO.SeekOrigin.Begin)
                Dim xml As New System.Xml.Serialization.XmlSerializer(GetType(List(Of T)))

                If strTexto.Length > 1 Then
                    Return xml.Deserialize(ms)
                Else
                    Return New List(Of T)
                End If
            End Using
        End Function

        ''' <summary>
        ''' Writes the evento element by hand, so the order of the calls below is the element order
        ''' of the output. The result is Nothing on any exception, for example when infEvento.CNPJ
        ''' is Nothing and its Length cannot be read.
        ''' </summary>
        Public Shared Function GeraXMLEventoNFe(ByVal eventoRef As LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.evento) As Xml.XmlDocument

            Try
                Dim xmlWriterSettings As New XmlWriterSettings()

                xmlWriterSettings.Indent = True
                ' Indent with empty IndentChars puts each element on its own line with no leading
                ' spaces.
                xmlWriterSettings.IndentChars = ""
                xmlWriterSettings.NewLineOnAttributes = False
                xmlWriterSettings.OmitXmlDeclaration = False
                xmlWriterSettings.Encoding = System.Text.Encoding.UTF8

                Dim strRetorno As Stream = New MemoryStream()

                'Criamos um objeto que irá conter o XML gravado em binario
                Dim docPrinc As XmlDocument = New XmlDocument()

                'Criamos um objeto para conduzir os elementos para o Stream
                Dim xmlTextWriter As XmlWriter = XmlWriter.Create(strRetorno, xmlWriterSettings)

                'Iniciamos o documento
                xmlTextWriter.WriteStartDocument()
                ' The root versao is written as a fixed "1.00", whatever eventoRef.versao holds.
                xmlTextWriter.WriteStartElement("evento", "http://www.portalfiscal.inf.br/nfe")

                xmlTextWriter.WriteAttributeString("versao", "1.00")

                ' The explicit xmlns attribute repeats the namespace passed to WriteStartElement.
                ' The two values must agree for the writer to accept the attribute.
                xmlTextWriter.WriteAttributeString("xmlns", "http://www.portalfiscal.inf.br/nfe")

                '------------------------- infEvento -------------------------
                xmlTextWriter.WriteStartElement("infEvento")
                ' The Id is written as stored, which is the "ID" + type + key + sequence string
                ' that GerarEventoNFe builds.
                xmlTextWriter.WriteAttributeString("Id", eventoRef.infEvento.Id)

                xmlTextWriter.WriteElementString("cOrgao", eventoRef.infEvento.cOrgao)

                xmlTextWriter.WriteElementString("tpAmb", eventoRef.infEvento.tpAmb)

                ' Verificação Cnpj vazio e cpf com dados.
                If eventoRef.infEvento.CNPJ.Length > 0 Then
                    ' A non-empty CNPJ takes precedence. CPF is written only when CNPJ is an empty
                    ' string.
                    xmlTextWriter.WriteElementString("CNPJ", eventoRef.infEvento.CNPJ)
                Else
                    xmlTextWriter.WriteElementString("CPF", eventoRef.infEvento.CPF)
                End If

                xmlTextWriter.WriteElementString("chNFe", eventoRef.infEvento.chNFe)

                xmlTextWriter.WriteElementString("dhEvento", eventoRef.infEvento.dhEvento)

                xmlTextWriter.WriteElementString("tpEvento", eventoRef.infEvento.tpEvento)

                xmlTextWriter.WriteElementString("nSeqEvento", eventoRef.infEvento.nSeqEvento)

                xmlTextWriter.WriteElementString("verEvento", eventoRef.infEvento.verEvento)

                '------------------------- detEvento -------------------------
                xmlTextWriter.WriteStartElement("detEvento")
                xmlTextWriter.WriteAttributeString("versao", eventoRef.infEvento.detEvento.versao)

                xmlTextWriter.WriteElementString("descEvento", eventoRef.infEvento.detEvento.descEvento)

                ' Each optional detEvento field is emitted only when it is not Nothing. Because
                ' GerarEventoNFe clears all four, events built there carry only descEvento. This
                ' writer never outputs cOrgaoAutor, tpAutor, verAplic or chNFeRef.
                If eventoRef.infEvento.detEvento.xCorrecao IsNot Nothing Then
                    xmlTextWriter.WriteElementString("xCorrecao", eventoRef.infEvento.detEvento.xCorrecao)
                End If
                If eventoRef.infEvento.detEvento.xCondUso IsNot Nothing Then
                    xmlTextWriter.WriteElementString("xCondUso", eventoRef.infEvento.detEvento.xCondUso)
                End If

                If eventoRef.infEvento.detEvento.nProt IsNot Nothing Then
                    xmlTextWriter.WriteElementString("nProt", eventoRef.infEvento.detEvento.nProt)
                End If

                If eventoRef.infEvento.detEvento.xJust IsNot Nothing Then
                    xmlTextWriter.WriteElementString("xJust", eventoRef.infEvento.detEvento.xJust)
                End If

                'detEvento
                xmlTextWriter.WriteEndElement()

                'infEvento
                xmlTextWriter.WriteEndElement()

                'evento
                xmlTextWriter.WriteEndElement()

                ' As in Serializar, the writer and stream are flushed and rewound so that Load
                ' reads the complete document.
                xmlTextWriter.Flush()
                strRetorno.Flush()

                strRetorno.Position = 0

                docPrinc.Load(strRetorno)

                xmlTextWriter.Close()
                Return docPrinc
            Catch ex As Exception
                ' Callers must check for Nothing before using the returned document.
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Trata o templante de transmissão, adicionando o empacotamento 
        ''' para envio em lote de um XML com choice 1..50.
        ''' </summary>
        ''' <param name="xmlEventos"></param>
        ''' <param name="numLote"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GerarLoteEventoNFe(ByVal xmlEventos As XmlDocument, ByVal numLote As Integer) As XmlDocument
            ' Wraps an already built event document in an envEvento root with versao "1.00".
            Dim xml As New StringBuilder()

            xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
            xml.Append("<envEvento versao =""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">")
            ' idLote is zero-padded to 15 digits, so 42 becomes "000000000000042". A non-negative
            ' Integer has at most 10 digits, so the result always has exactly 15 characters.
            xml.AppendFormat("<idLote>{0}</idLote>", numLote.ToString("000000000000000"))

            'Vamos empacotar o xml dos eventos
            xml.AppendFormat(xmlEventos.OuterXml)

            xml.Append("</envEvento>")

            Dim docXML As New XmlDocument()

            ' The concatenated text is parsed here, so a malformed fragment raises an XmlException
            ' at this point.
            docXML.LoadXml(xml.ToString())

            Return docXML
        End Function

        ''' <summary>
        ''' Trata o templante de transmissão, adicionando o empacotamento 
        ''' para envio em lote de um XML (choice: 1..50)
        ''' </summary>
        ''' <param name="numLote"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GerarLoteEventoNFe(ByVal numLote As Integer) As XmlDocument
            ' Produces an envEvento holding only idLote. Event elements can then be appended under
            ' its root.
            Dim xml As New StringBuilder()
            xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
            xml.Append("<envEvento versao =""1.00"" xmlns=""http://www.portalfiscal.inf.br/nfe"">")
            xml.AppendFormat("<idLote>{0}</idLote>", numLote.ToString("000000000000000"))
            xml.Append("</envEvento>")

            Dim docXML As New XmlDocument()

            docXML.LoadXml(xml.ToString())

            Return docXML
        End Function

#Region "XML de envio de Lote"

        ''' <summary>
        ''' Trata o templante de transmissão, adicionando a assinatura
        ''' da NFe.
        ''' </summary>
        ''' <param name="versao"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Shared Function GerarTagNFeProc(ByVal versao As String) As XmlDocument
            ' Produces an empty nfeProc root with the given versao. The xsi and ds prefixes are
            ' both bound to the XMLSchema-instance URI. versao is inserted unescaped, so a quote
            ' character in it breaks LoadXml.
            Dim xml As New StringBuilder()
            xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
            xml.Append("<nfeProc xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" ")
            xml.Append("xmlns:ds=""http://www.w3.org/2001/XMLSchema-instance"" ")
            xml.AppendFormat("xmlns=""http://www.portalfiscal.inf.br/nfe"" versao=""{0}"">", versao)
            xml.Append("</nfeProc>")
            Dim texto As String = xml.ToString()

            Dim docXML As New XmlDocument()

            docXML.LoadXml(xml.ToString())

            Return docXML
        End Function

        ''' <summary>
        ''' Trata o templante de transmissão, adicionando o empacotamento 
        ''' para envio assíncrono de um XML.
        ''' </summary>
        ''' <param name="versao"></param>
        ''' <param name="numLote"></param>
        Public Shared Function GerarLoteEnvioNFe(ByVal numLote As Integer, ByVal versao As String) As XmlDocument
            ' Produces an enviNFe root with the given versao and a 15-digit idLote. indSinc is
            ' fixed at 0, the asynchronous submission the summary describes.
            Dim xml As New StringBuilder()
            xml.Append("<?xml version=""1.0"" encoding=""utf-8""?>")
            xml.AppendFormat("<enviNFe versao =""{0}"" xmlns=""http://www.portalfiscal.inf.br/nfe"">", versao)
            xml.AppendFormat("<idLote>{0}</idLote>", numLote.ToString("000000000000000"))
            xml.Append("<indSinc>0</indSinc>")
            xml.Append("</enviNFe>")

            Dim docXML As New XmlDocument()

            docXML.LoadXml(xml.ToString())

            Return docXML
        End Function

#End Region

        ''' <summary>
        ''' Gera o XML do lote de envio a partir de um objeto evento da NF-e.
        ''' </summary>
        ''' <param name="evento">Evento a ser empacotado</param>
        ''' <param name="numLote">Número do lote</param>
        ''' <param name="versao">Versão do layout</param>
        ''' <returns></returns>
        Public Shared Function GeraLoteEventoNFe(ByVal evento As LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.evento, ByVal numLote As Integer, ByVal versao As String) As XmlDocument
            ' Passing Nothing lets Serializar use the default NF-e namespace for envEvento.
            Dim docXML As XmlDocument = Serializar(New LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.envEvento() With {
                .evento = evento,
                .idLote = numLote.ToString("000000000000000"),
                .versao = versao
            }, Nothing)

            ' The child is located by its name "evento" and given an explicit xmlns with the same
            ' default namespace. If no such child exists, the indexer returns Nothing and this
            ' line throws.
            docXML.DocumentElement("evento").SetAttribute("xmlns", "http://www.portalfiscal.inf.br/nfe")

            Return docXML
        End Function

        ''' <summary>
        ''' Cria um objeto evento da NF-e
        ''' </summary>
        ''' <param name="versao">Versão do layout da NF-e</param>
        ''' <param name="tipoAmbiente">Tipo de ambiente de envio</param>
        ''' <param name="chaveNFe">Chave de acesso da NF-e</param>
        ''' <param name="cnpjEmpresa">CNPJ da empresa que estiver cancelando a NF-e</param>
        ''' <returns></returns>
        Public Shared Function GerarEventoNFe(versao As String, tipoAmbiente As String, seqEvento As String, chaveNFe As String, codigoUF As String, cnpjEmpresa As String, descricaoEvento As String, tipoEvento As TipoEvento, Optional chaveNFeRef As String = "", Optional sDataHoraNF As String = "") As LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.evento
            ' The enum's numeric value, as text, is used both inside the Id and as tpEvento.
            Dim sTipoEvento As String = CInt(tipoEvento).ToString()

            Dim evento As New LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.evento()

            evento.infEvento = New LinearEstruturaXML.NFE.BaseNF.Servicos.RecepcaoEvento.infEventoEnv
            evento.infEvento.nSeqEvento = seqEvento
            evento.versao = versao

            ' Id is "ID" followed by the type code, the key and the sequence padded to two digits.
            ' For type code T, key K and seqEvento "1" this gives "ID" & T & K & "01". A sequence
            ' of "10" stays "10", and a Nothing sequence throws in PadLeft.
            evento.infEvento.Id = "ID" & sTipoEvento & chaveNFe & evento.infEvento.nSeqEvento.PadLeft(2, "0"c)
            evento.infEvento.cOrgao = codigoUF

            evento.infEvento.tpAmb = tipoAmbiente
            evento.infEvento.CNPJ = cnpjEmpresa
            evento.infEvento.chNFe = chaveNFe
            ' When no date is given, local time is used with its UTC offset appended by zzz, for
            ' example ending in "-03:00".
            If sDataHoraNF = "" Then
                evento.infEvento.dhEvento = DateTime.Now.ToString("yyyy-MM-ddTHH:mm:sszzz")
            Else
                evento.infEvento.dhEvento = sDataHoraNF
            End If

            evento.infEvento.tpEvento = sTipoEvento
            evento.infEvento.verEvento = versao
            ' This line assumes that a new infEventoEnv already holds a detEvento; otherwise it
            ' throws.
            evento.infEvento.detEvento.versao = versao
            evento.infEvento.detEvento.descEvento = descricaoEvento

            CriarArquivoLog("Tipo de evento: " & tipoEvento.ToString(), "", "", False, False, False)

            ' For a plain cancellation, the substitution fields are cleared so that they are not
            ' carried in the object.
            If tipoEvento = TipoEvento.CancelamentoNFe Then
                evento.infEvento.detEvento.descEvento = descricaoEvento

                evento.infEvento.detEvento.cOrgaoAutor = Nothing
                evento.infEvento.detEvento.tpAutor = Nothing
                evento.infEvento.detEvento.verAplic = Nothing
                evento.infEvento.detEvento.chNFeRef = Nothing
            End If

            ' A substitution cancellation overrides descricaoEvento with fixed text. It also sets
            ' the author UF, author type 1, the value from RetVersaoDLL and the referenced key
            ' from chaveNFeRef.
            If tipoEvento = TipoEvento.CancelamentoSubst Then
                evento.infEvento.detEvento.descEvento = "Cancelamento por substituicao"

                evento.infEvento.detEvento.cOrgaoAutor = codigoUF
                evento.infEvento.detEvento.tpAutor = 1
                evento.infEvento.detEvento.verAplic = RetVersaoDLL()
                evento.infEvento.detEvento.chNFeRef = chaveNFeRef
            End If

            ' The optional text fields are cleared whatever the event type. A caller that needs
            ' xCorrecao, xCondUso, nProt or xJust must set them on the returned object.
            evento.infEvento.detEvento.xCorrecao = Nothing
            evento.infEvento.detEvento.xCondUso = Nothing
            evento.infEvento.detEvento.nProt = Nothing
            evento.infEvento.detEvento.xJust = Nothing
            evento.infEvento.detEvento.xCorrecao = Nothing
            evento.infEvento.detEvento.xCondUso = Nothing

            Return evento

        End Function

        ''' <summary>
        ''' Calcula o Modulo 11 de uma chave de NFe.
        ''' </summary>
        ''' <param name="chaveNFe"></param>
        ''' <returns></returns>
        Public Shared Function Modulo11(ByVal chaveNFe As String) As Integer
            ' Expects exactly the 43 key digits that precede the check digit. Any other length
            ' throws, and a non-digit character makes Convert.ToInt32 throw a FormatException.
            If chaveNFe.Length <> 43 Then
                Throw New Exception("Chave inválida, não é possível calcular o digito verificador")
            End If

            ' Each character of this string is the weight for the digit at the same position of
            ' chaveNFe.
            Dim key As String = "4329876543298765432987654329876543298765432"

            Dim total As Integer = 0

            For i As Integer = 0 To chaveNFe.Length - 1
                Dim n1 As Integer = Convert.ToInt32(chaveNFe.Chars(i).ToString())
                Dim n2 As Integer = Convert.ToInt32(key.Chars(i).ToString())

                total += n2 * n1
            Next

            ' Worked examples: a total of 97 leaves remainder 9, giving check digit 2. A total of
            ' 100 leaves remainder 1, so 11 - 1 = 10, which maps to 0. A remainder of 0 gives 11,
            ' which also maps to 0.
            Dim resto As Integer = total Mod 11
            Dim digitoVerificador As Integer = 11 - resto

            If digitoVerificador = 0 OrElse digitoVerificador > 9 Then
                Return 0
            Else
                Return digitoVerificador
            End If
        End Function

        ''' <summary>
        ''' True signals an error, meaning the schema file is absent, and the message is set in that
        ''' case. False means the file exists. AppPathINI is concatenated directly, so it must
        ''' already end with a path separator.
        ''' </summary>
        Public Shared Function ValidarPathSchemaNFe(ByRef outMsg As String) As Boolean
            Dim PathSchemaNFe As String = Directory.GetCurrentDirectory()
            If Not File.Exists(AppPathINI & "SchemaNFe\nfe_v3.10.xsd") Then
                outMsg = "Arquivo de configuração da NFe nfe_v3.10.xsd inexistente !!! Comunicar ao responsável técnico."
                Return True
            Else
                outMsg = String.Empty
                Return False
            End If
        End Function

        ''' <summary>
        ''' Fills the ByRef strings from the first non-Nothing ICMS group, checked in the order
        ''' written. cst is orig followed by CST or CSOSN, so orig "0" and CST "00" give "000".
        ''' Outputs that the chosen group does not set keep the caller's values. If no group
        ''' matches, nothing changes.
        ''' </summary>
        Public Shared Sub GetIcms(crt As String, detItem As LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes.det, ByRef cst As String, ByRef baseIcms As String, ByRef valorIcms As String, ByRef aliquotaIcms As String, ByRef baseIcmsSt As String, ByRef valorIcmsSt As String)
            Dim icms As LinearEstruturaXML.NFE.BaseNF.Informacoes.Detalhes.Tributacao.ICMS = detItem.imposto.ICMS
            ' CRT "1" reads only the CSOSN groups and returns early. For these groups only cst is
            ' set, and no amounts are filled.
            If crt = "1" Then
                If icms.ICMSSN101 IsNot Nothing Then
                    cst = icms.ICMSSN101.orig & icms.ICMSSN101.CSOSN
                ElseIf icms.ICMSSN102 IsNot Nothing Then
                    cst = icms.ICMSSN102.orig & icms.ICMSSN102.CSOSN
                ElseIf icms.ICMSSN201 IsNot Nothing Then
                    cst = icms.ICMSSN201.orig & icms.ICMSSN201.CSOSN
                ElseIf icms.ICMSSN202 IsNot Nothing Then
                    cst = icms.ICMSSN202.orig & icms.ICMSSN202.CSOSN
                ElseIf icms.ICMSSN500 IsNot Nothing Then
                    cst = icms.ICMSSN500.orig & icms.ICMSSN500.CSOSN
                ElseIf icms.ICMSSN900 IsNot Nothing Then
                    cst = icms.ICMSSN900.orig & icms.ICMSSN900.CSOSN
                End If
                Return
            End If
            If icms.ICMS00 IsNot Nothing Then
                cst = icms.ICMS00.orig & icms.ICMS00.CST
                ' Each value goes through CDec and is then formatted in pt-BR, for example 100
                ' becomes "100,00".
                baseIcms = CDec(icms.ICMS00.vBC).ToString("N", ptBR)
                valorIcms = CDec(icms.ICMS00.vICMS).ToString("N", ptBR)
                aliquotaIcms = CDec(icms.ICMS00.pICMS).ToString("N", ptBR)
            ElseIf icms.ICMS10 IsNot Nothing Then
                cst = icms.ICMS10.orig & icms.ICMS10.CST
                baseIcms = CDec(icms.ICMS10.vBC).ToString("N", ptBR)
                valorIcms = CDec(icms.ICMS10.vICMS).ToString("N", ptBR)
                aliquotaIcms = CDec(icms.ICMS10.pICMS).ToString("N", ptBR)
                baseIcmsSt = CDec(icms.ICMS10.vBCST).ToString("N", ptBR)
                valorIcmsSt = CDec(icms.ICMS10.vICMSST).ToString("N", ptBR)
            ElseIf icms.ICMS20 IsNot Nothing Then
                cst = icms.ICMS20.orig & icms.ICMS20.CST
                baseIcms = CDec(icms.ICMS20.vBC).ToString("N", ptBR)
                valorIcms = CDec(icms.ICMS20.vICMS).ToString("N", ptBR)
                aliquotaIcms = CDec(icms.ICMS20.pICMS).ToString("N", ptBR)
            ElseIf icms.ICMS30 IsNot Nothing Then
                Dim icms30 = icms.ICMS30
                cst = icms.ICMS30.orig & icms.ICMS30.CST
                ' ICMS30 has no own-operation base or value, so only the ST outputs are filled.
                baseIcmsSt = CDec(icms.ICMS30.vBCST).ToString("N", ptBR)
                valorIcmsSt = CDec(icms.ICMS30.vICMSST).ToString("N", ptBR)
            ElseIf icms.ICMS40 IsNot Nothing Then
                ' ICMS40 and ICMS60 set only cst.
                cst = icms.ICMS40.orig & icms.ICMS40.CST
            ElseIf icms.ICMS51 IsNot Nothing Then
                cst = icms.ICMS51.orig & icms.ICMS51.CST
                ' In ICMS51 these values may be absent; an absent one reads as 0.
                baseIcms = CDec(icms.ICMS51.vBC).ToString("N", ptBR)
                valorIcms = CDec(icms.ICMS51.vICMS).ToString("N", ptBR)
                aliquotaIcms = CDec(icms.ICMS51.pICMS).ToString("N", ptBR)
            ElseIf icms.ICMS60 IsNot Nothing Then
                cst = icms.ICMS60.orig & icms.ICMS60.CST
            ElseIf icms.ICMS70 IsNot Nothing Then
                cst = icms.ICMS70.orig & icms.ICMS70.CST
                baseIcms = CDec(icms.ICMS70.vBC).ToString("N", ptBR)
                valorIcms = CDec(icms.ICMS70.vICMS).ToString("N", ptBR)
                aliquotaIcms = CDec(icms.ICMS70.pICMS).ToString("N", ptBR)
                baseIcmsSt = CDec(icms.ICMS70.vBCST).ToString("N", ptBR)
                valorIcmsSt = CDec(icms.ICMS70.vICMSST).ToString("N", ptBR)
            ElseIf icms.ICMS90 IsNot Nothing Then
                cst = icms.ICMS90.orig & icms.ICMS90.CST
                ' ICMS90 values may be absent as well, and read as 0.
                baseIcms = CDec(icms.ICMS90.vBC).ToString("N", ptBR)
                valorIcms = CDec(icms.ICMS90.vICMS).ToString("N", ptBR)
                aliquotaIcms = CDec(icms.ICMS90.pICMS).ToString("N", ptBR)
                baseIcmsSt = CDec(icms.ICMS90.vBCST).ToString("N", ptBR)
                valorIcmsSt = CDec(icms.ICMS90.vICMSST).ToString("N", ptBR)
            End If
        End Sub

        ''' <summary>
        ''' Wraps text at word boundaries. temp counts word characters only, not spaces. Example
        ''' with tamanhoLinha 10 and "abcd efgh ij": lengths 4 and 8 stay on the line, and "ij"
        ''' reaches exactly 10, so it is followed by a line break and the count resets. A word that
        ''' would exceed the limit starts a new line instead, and its length is not carried into the
        ''' new count.
        ''' </summary>
        Public Shared Function QuebrarString(strTexto As String, tamanhoLinha As Integer) As String
            Dim words As List(Of String) = strTexto.Split(" "c).ToList
            Dim impresso As String = String.Empty
            Dim temp As String = String.Empty
            For Each word As String In words
                temp += word
                If temp.Length < tamanhoLinha Then
                    impresso += word & " "
                ElseIf temp.Length = tamanhoLinha Then
                    impresso += word & " " & Environment.NewLine
                    temp = String.Empty
                ElseIf temp.Length > tamanhoLinha Then
                    impresso += Environment.NewLine + word.Trim + " "
                    temp = String.Empty
                End If
            Next
            Return impresso
        End Function


        ''' <summary>
        ''' Retorna o descompacta um string GZIP convertida para Base64.
        ''' </summary>
        ''' <param name="textBase64"></param>
        ''' <returns></returns>
        Public Shared Function DecompressGZip(textBase64 As String) As String
            ' Input that is not valid Base64 throws a FormatException before any decompression
            ' takes place.
            Dim input As Byte() = Convert.FromBase64String(textBase64)

            Using inputStream As New MemoryStream()
                'Coloca o Stream do arquivo
                inputStream.Write(input, 0, input.Length)

                ' leaveOpen is True, so disposing the GZipStream leaves the MemoryStream for the
                ' outer Using to dispose.
                Using gzStream As New GZipStream(inputStream, CompressionMode.Decompress, True)
                    ' The compressed bytes were just written, so the stream is rewound for the
                    ' decompressor to read from the start.
                    inputStream.Position = 0

                    Dim mBufferSaida As Byte() = ToByteArray(gzStream)

                    ' The decompressed bytes are decoded as UTF-8, matching what CompresGZip
                    ' encodes.
                    Return Encoding.UTF8.GetString(mBufferSaida)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Retorna o descompacta um array de bytes GZIP convertido.
        ''' </summary>
        ''' <param name="bytes"></param>
        ''' <returns></returns>
        Public Shared Function DecompressGZip(bytes As Byte()) As String
            ' Same as the Base64 overload, but it takes the raw compressed bytes.
            Using inputStream As New MemoryStream()
                'Coloca o Stream do arquivo
                inputStream.Write(bytes, 0, bytes.Length)

                Using gzStream As New GZipStream(inputStream, CompressionMode.Decompress, True)
                    inputStream.Position = 0

                    Dim mBufferSaida As Byte() = ToByteArray(gzStream)

                    Return Encoding.UTF8.GetString(mBufferSaida)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Compacta uma string no padrão GZIP, retornando uma string convertida para Base64.
        ''' </summary>
        ''' <param name="texto"></param>
        ''' <returns></returns>
        Public Shared Function CompresGZip(texto As String) As String
            Dim mBuffer As Byte() = Encoding.UTF8.GetBytes(texto)
            Dim mArrayCompresso As Byte()

            Using mStream As New MemoryStream
                ' The GZip footer is written only when this inner Using disposes the stream.
                ' leaveOpen True keeps mStream usable for the read that follows.
                Using gzStream = New GZipStream(mStream, CompressionMode.Compress, True)
                    gzStream.Write(mBuffer, 0, mBuffer.Length)
                End Using

                mStream.Position = 0
                mArrayCompresso = ToByteArray(mStream)
            End Using

            ' The Base64 output is what DecompressGZip(String) expects, so the two round-trip the
            ' text.
            Return Convert.ToBase64String(mArrayCompresso)
        End Function

        ''' <summary>
        ''' Retorna um Array de Bytes a partir de um Stream.
        ''' </summary>
        ''' <param name="stream"></param>
        ''' <returns></returns>
        Private Shared Function ToByteArray(stream As Stream) As Byte()
            Dim totalbytes = New Integer()
            Dim ms As New List(Of Byte)()

            ' The upper bound 1024 * 128 - 1 gives a buffer of 131072 bytes, that is, 128 KiB.
            Dim Buffer(1024 * 128 - 1) As Byte
            Dim lidos As Integer

            'Enquanto houver dados a serem lidos, le blocos de 128 Kbytes
            While InlineAssignHelper(lidos, stream.Read(Buffer, 0, Buffer.Length)) > 0
                totalbytes += lidos

                ' Only the lidos bytes filled by this Read are copied. The rest of the buffer
                ' still holds data from earlier reads.
                For i As Integer = 0 To lidos - 1
                    ms.Add(Buffer(i))
                Next
            End While

            'Retorna o Array de bytes
            Return ms.ToArray()
        End Function

        ''' <summary>
        ''' Stores value in target and also returns it, so the While condition in ToByteArray can
        ''' save the read count and test it in one expression.
        ''' </summary>
        Private Shared Function InlineAssignHelper(Of T)(ByRef target As T, value As T) As T
            target = value
            Return value
        End Function

    End Class

    ''' <summary>
    ''' Validates XmlDocument instances against XSD files and reports problems as text. The shared
    ''' erro field carries messages between the validation methods and the event handlers.
    ''' </summary>
    Public Class ValidaXML

        ' Declaração de variáveis de classe
        Private Shared erro As String
        Private Shared Resultado As String
        ''' <summary>
        ''' Resolved once when the class is initialized, from the current directory at that moment.
        ''' Later changes of the directory do not affect it.
        ''' </summary>
        Private Shared ReadOnly pathSchemaNFe As String = Directory.GetCurrentDirectory() & "\XsdV.3.10\nfe_v3.10.xsd"

        ' Realiza a validação de um Schema e retorna um resultado, passando como parâmetro: o documento (XML) e o caminho do schema
        Public Shared Function Validar(ByVal documento As XmlDocument, ByVal pathSchema As String, Optional ByVal bPafECF As Boolean = False) As String
            Dim Resultado As String = String.Empty

            Dim strDocXML As Stream = New MemoryStream()
            Try
                ' The document is saved before the Nothing check, so a Nothing document throws
                ' here and ends in the outer Catch.
                documento.Save(strDocXML)
                strDocXML.Flush()
                strDocXML.Position = 0
                ' Local do esquema
                erro = String.Empty
                If Not File.Exists(pathSchema) Then
                    CriarArquivoLog("Pasta Schema " & pathSchema & " não encontrada.", "", "", False, False, False)

                    Return Nothing
                End If

                If documento IsNot Nothing Then
                    ' Realiza a validação do esquema. Para isso, cria-se um objeto "XmlReaderSettings" que especifica o tipo da validação (Schema) 
                    ' e contém os schemas necessários para a validação
                    Dim reader1 As New StreamReader(strDocXML)

                    Dim xmlTextReader1 As New XmlTextReader(reader1)

                    Dim settings As XmlReaderSettings = New XmlReaderSettings()

                    settings.ValidationType = ValidationType.Schema

                    ' With bPafECF True, no NF-e schema is added, although pathSchema must still
                    ' exist.
                    If Not bPafECF Then
                        settings.Schemas.Add("http://www.portalfiscal.inf.br/nfe", pathSchema)
                    End If

                    Dim reader As XmlReader = XmlReader.Create(xmlTextReader1, settings)

                    AddHandler settings.ValidationEventHandler, AddressOf ValidationCallBack

                    Try
                        ' O laço a seguir valida o esquema do documento através do método "Read" do objeto "XmlReader". Se não existir arquivo
                        ' de schema, retorna uma exceção. Caso contrário, nenhuma alteração de mensagem será realizada
                        While reader.Read()
                        End While
                    Catch ex As Exception
                        erro = ex.Message
                    End Try

                    ' Fecha o objeto "XmlReader"
                    reader.Close()

                    If Not String.IsNullOrEmpty(erro) Then
                        Resultado &= erro
                    End If
                Else
                    Resultado = "Documento XML inválido."
                End If

                Return (Resultado)
            Catch ex As Exception
                CriarArquivoLog("Falha ao validar Schema: " & ex.Message, "", "", False, False, False)

                Resultado = ""
                Return (Resultado)
            End Try
        End Function

        ' Utilizada para validar um esquema do documento
        Private Shared Sub ValidationCallBack(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
            ' Passa mensagem para a variável
            erro = e.Exception.Message
            ' Each callback replaces erro, so only the last reported problem survives. The line
            ' number follows the message with no separator, as in "...Linha 12".
            erro &= ("Linha " & e.Exception.LineNumber)
        End Sub

        ''' <summary>
        ''' No handler is attached, so the first schema violation throws out of Read and its message
        ''' is returned. An empty string means the document is valid. A missing or unreadable schema
        ''' ends in the outer Catch, and its message is returned followed by CrLf.
        ''' </summary>
        Public Shared Function ValidarSchema(ByVal doc As System.Xml.XmlDocument, ByVal caminhoDoSchema As String) As String
            Dim documento As System.Xml.XmlReader = Nothing

            Try
                'Cria XmlReaderSettings com configurações para validação.
                Dim settings As New System.Xml.XmlReaderSettings()
                settings.ValidationType = ValidationType.Schema
                Dim strDoc As String = doc.OuterXml

                ' The document is re-read from its OuterXml, encoded as UTF-8, rather than from
                ' the XmlDocument itself.
                Dim streamPrinc As New System.IO.MemoryStream(System.Text.Encoding.UTF8.GetBytes(doc.OuterXml))

                Dim schemaSet As New System.Xml.Schema.XmlSchemaSet()
                settings.Schemas = schemaSet

                schemaSet.Add("http://www.portalfiscal.inf.br/nfe", caminhoDoSchema)

                'Criamos o objeto XmlReader com as configurações apontadas.
                documento = System.Xml.XmlReader.Create(streamPrinc, settings)

                erro = ""

                Try
                    'Realiza a validação com o método Read() do XmlReader, que dispara uma exception, caso o XML seja inválido com relação ao XSD do arquivo.
                    While (documento.Read())

                    End While
                Catch ex As Exception
                    erro = ex.Message
                    Return erro
                End Try

                documento.Close()

            Catch ex As Exception
                If documento IsNot Nothing Then
                    documento.Close()
                End If
                erro = ex.Message & vbCrLf
                Return erro
            End Try

            Return erro
        End Function

        Private Shared Sub reader_ValidationEventHandler(ByVal sender As Object, ByVal e As System.Xml.Schema.ValidationEventArgs)
            ' Appends one line per problem in the form "Linha: n Coluna: m Erro: message", each
            ' followed by CR LF.
            erro += ("Linha: " & e.Exception.LineNumber & " Coluna: " & e.Exception.LinePosition & " Erro: " & e.Exception.Message & vbCr) & vbLf
        End Sub

        ''' <summary>
        ''' Same True-means-error convention as FuncoesNFe.ValidarPathSchemaNFe, but this one checks
        ''' the fixed pathSchemaNFe.
        ''' </summary>
        Public Shared Function ValidarPathSchemaNFe(ByRef outMsg As String) As Boolean
            If Not File.Exists(pathSchemaNFe) Then
                outMsg = "Arquivo de configuração da NFe nfe_v3.10.xsd inexistente !!! Comunicar ao responsável técnico."
                Return True
            Else
                outMsg = String.Empty
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns True with the messages when validation fails. Validar returns Nothing when the
        ''' schema file is absent, so the schema must exist, which ValidarPathSchemaNFe can confirm,
        ''' before this is called.
        ''' </summary>
        Public Shared Function ValidarShemaNFe(xmlNFe As XmlDocument, ByRef outMsg As String) As Boolean
            Dim Mensagem As String = String.Empty
            Mensagem = Validar(xmlNFe, pathSchemaNFe, False)
            If Mensagem.Length > 0 Then
                outMsg = Mensagem
                Return True
            Else
                outMsg = String.Empty
                Return False
            End If
        End Function

    End Class

End Namespace
