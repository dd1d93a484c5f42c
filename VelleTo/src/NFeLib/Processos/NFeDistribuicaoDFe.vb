' Fetches, in batches, the fiscal documents the distribution service holds for a company and turns
' each one into a resConsDest entry in RetornoSefaz. EnviarSefaz validates the input and then
' calls ProcEnvioSefaz. That method builds one distDFeInt request starting after ultimoNSUCons and
' sends it repeatedly, rewriting ultNSU in the same XmlDocument after each reply so that the next
' call continues from the last NSU returned. Each compressed document is unpacked and mapped,
' either by deserializing a resNFe summary or by reading fields out of a full nfeProc.
' UltimoNSURetSefaz keeps the last NSU seen so that a later query can resume from it.
Imports System.Xml
Imports LinearEstruturaXML.NFE.BaseNF
Imports VelleTo.NFeLib.Funcoes
Imports VelleTo.NFeLib.WebService
Namespace NFeLib.Processos

    Public Class NFeDistribuicaoDFe
        Inherits BaseEnvioSefaz(Of List(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.resConsDest))


        ''' <summary>
        ''' This is the starting NSU for the first request, and it must convert with CLng; otherwise
        ''' the run ends with the conversion message in GetErros.
        ''' </summary>
        Private ultimoNSUCons As String = "0"
        Private cnpjEmpresa As String = String.Empty
        Private codUFEmpresa As String = String.Empty

        ''' <summary>
        ''' It is set only by ProcEnvioSefaz, which resets it to "0" and then updates it from each
        ''' reply whose cStat is "138".
        ''' </summary>
        Private m_UltimoNSURetSefaz As String


        Sub New(ultimoNSUCons As String, cnpjEmpresa As String, codUFEmpresa As String)
            MyBase.New()
            Me.ultimoNSUCons = ultimoNSUCons
            Me.cnpjEmpresa = cnpjEmpresa
            Me.codUFEmpresa = codUFEmpresa

            MyBase.RetornoSefaz = Nothing
            MyBase.GetErros = String.Empty
        End Sub
        ''' <summary>
        ''' Este campo é preechido pelo programa, apos o retorno sefaz,
        ''' Retornar o numero do ultimo NSU (NumeroSequencialUnicoDF) retornado pela Sefaz
        ''' </summary>
        Public Property UltimoNSURetSefaz() As String
            Get
                Return m_UltimoNSURetSefaz
            End Get
            Set(value As String)
                m_UltimoNSURetSefaz = value
            End Set
        End Property

        Public Overrides Sub EnviarSefaz()
            Try
                Dim erros As String = String.Empty
                ' A True result from ValidaDados means its text holds errors, so nothing is sent.
                If (ValidaDados(erros)) Then
                    MyBase.GetErros = erros
                    Return
                End If

                System.Windows.Forms.Application.DoEvents()
                ProcEnvioSefaz()

            Catch ex As Exception
                MyBase.GetErros = ex.Message
            End Try
        End Sub

        Private Sub ProcEnvioSefaz()
            Try

                ' A fresh list is created on every run, so repeated calls on one instance do not
                ' accumulate entries.
                MyBase.RetornoSefaz = New List(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.resConsDest)
                Dim retDistORetNFeInt As LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.retDistDFeInt = Nothing
                ' This value seeds the loop condition so that the first request is always sent.
                Dim Cstat = "138"
                UltimoNSURetSefaz = "0"

                ' The starting NSU is sent as 15 zero-padded digits; for example, "123" becomes
                ' "000000000000123".
                Dim xmlDoc As XmlDocument = FuncoesNFe.Serializar(New LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.distDFeInt() With {.versao = ConfigServico.Versao, .tpAmb = ConfigServico.TpAmb, .cUFAutor = codUFEmpresa, .CNPJ = cnpjEmpresa, .distNSU = New LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.distNSU() With {.ultNSU = Format(CLng(ultimoNSUCons), "000000000000000")}}, Nothing)
                Dim ns As New XmlNamespaceManager(xmlDoc.NameTable)
                ns.AddNamespace("n", "http://www.portalfiscal.inf.br/nfe")

                Dim cont As Integer = 0
                ' The web service class is chosen by the type name in ConfigServico.IWebService
                ' and must take (ConfigServico, CertDigital) in its constructor; a name that does
                ' not resolve makes this line throw into the catch below.
                Dim ws As IWebService = Activator.CreateInstance(Type.GetType(ConfigServico.IWebService), ConfigServico, CertDigital)
                ws.Timeout = If(ConfigServico.TimeoutWS = 0, 20000, ConfigServico.TimeoutWS)
                ' The loop repeats while the reply's cStat is "138". Any other code ends it, and a
                ' Nothing reply is forced to "0" so the loop stops as well.
                While Cstat = "138"
                    cont = cont + 1
                    Application.DoEvents()
                    retDistORetNFeInt = ws.NFeDistribuicaoDFe(xmlDoc)
                    If retDistORetNFeInt IsNot Nothing Then
                        Cstat = retDistORetNFeInt.cStat
                        If retDistORetNFeInt.cStat = "138" Then
                            UltimoNSURetSefaz = retDistORetNFeInt.ultNSU
                            ' This moves the request forward, so the next pass asks for documents
                            ' after the last NSU just returned.
                            xmlDoc.SelectSingleNode("n:distDFeInt/n:distNSU/n:ultNSU", ns).InnerText = UltimoNSURetSefaz.PadLeft(15)
                            'Carrega seção de documentos XML
                            For Each doc In retDistORetNFeInt.loteDistDFeInt.docZip
                                Dim docNFe As New XmlDocument
                                docNFe.LoadXml(FuncoesNFe.DecompressGZip(doc.Value))
                                docNFe.DocumentElement.RemoveAllAttributes()
                                ' Documents whose schema name contains neither "resNFe" nor
                                ' "procNFe" are skipped.
                                If doc.schema.Contains("resNFe") Then
                                    Dim resNFe As LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.resNFe = Nothing

                                    ' A summary document deserializes directly, so only NSU, the
                                    ' display date and cSitConf are filled in here.
                                    resNFe = FuncoesNFe.DeserializarNFe(Of LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.resNFe)(docNFe.OuterXml)
                                    resNFe.NSU = doc.NSU
                                    resNFe.dEmi = Format(resNFe.dhRecbto, "dd/MM/yyyy")
                                    resNFe.cSitConf = String.Empty
                                    MyBase.RetornoSefaz.Add(resNFe)

                                ElseIf doc.schema.Contains("procNFe") Then
                                    Dim ns2 As New XmlNamespaceManager(docNFe.NameTable)
                                    ns2.AddNamespace("n", "http://www.portalfiscal.inf.br/nfe")
                                    ' A full processed invoice has no summary, so one is built by
                                    ' XPath from its protocol, emitter and totals nodes, with
                                    ' cSitNFe fixed at "1". A node that is absent makes InnerText
                                    ' throw, which ends the run in the catch.
                                    Dim resNFe As New LinearEstruturaXML.NFE.BaseNF.Servicos.DistribuicaoDFe.resNFe
                                    resNFe.chNFe = docNFe.SelectSingleNode("n:nfeProc/n:protNFe/n:infProt/n:chNFe", ns2).InnerText
                                    resNFe.CNPJ = docNFe.SelectSingleNode("n:nfeProc/n:NFe/n:infNFe/n:emit/n:CNPJ", ns2).InnerText
                                    resNFe.cSitConf = String.Empty
                                    resNFe.cSitNFe = "1"
                                    resNFe.dEmi = Format(CDate(docNFe.SelectSingleNode("n:nfeProc/n:protNFe/n:infProt/n:dhRecbto", ns2).InnerText), "dd/MM/yyyy")
                                    resNFe.dhRecbto = CDate(docNFe.SelectSingleNode("n:nfeProc/n:protNFe/n:infProt/n:dhRecbto", ns2).InnerText)
                                    resNFe.digVal = docNFe.SelectSingleNode("n:nfeProc/n:protNFe/n:infProt/n:digVal", ns2).InnerText
                                    resNFe.IE = If(docNFe.SelectSingleNode("n:nfeProc/n:NFe/n:infNFe/n:emit/n:IE", ns2).InnerText, String.Empty)
                                    resNFe.NSU = doc.NSU
                                    resNFe.tpNF = docNFe.SelectSingleNode("n:nfeProc/n:NFe/n:infNFe/n:ide/n:tpNF", ns2).InnerText
                                    ' The XML writes vNF with a dot decimal separator in any
                                    ' culture, for example "1500.75".
                                    resNFe.vNF = Decimal.Parse(docNFe.SelectSingleNode("n:nfeProc/n:NFe/n:infNFe/n:total/n:ICMSTot/n:vNF", ns2).InnerText, Globalization.CultureInfo.InvariantCulture)
                                    resNFe.xNome = docNFe.SelectSingleNode("n:nfeProc/n:NFe/n:infNFe/n:emit/n:xNome", ns2).InnerText
                                    MyBase.RetornoSefaz.Add(resNFe)
                                End If
                            Next
                        End If
                        ' A "656" reply ends the loop, and its xMotivo becomes the error text.
                        If Cstat = "656" Then
                            MyBase.GetErros = retDistORetNFeInt.xMotivo
                        End If

                    Else
                        Cstat = "0"
                    End If
                End While
                ' The service's errors are appended rather than assigned, so a "656" message set
                ' above is kept in front of them.
                MyBase.GetErros &= ws.GetErros

            Catch ex As Exception
                MyBase.GetErros = ex.Message
            End Try
        End Sub

    End Class

End Namespace
