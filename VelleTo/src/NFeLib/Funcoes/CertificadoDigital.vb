' Loads, chooses and uses X.509 certificates to sign XML documents with XML-DSig, and reads
' details from PFX files. The instance methods Assinar and SelecionarCertificado report their
' outcome through the shared ok and mensagem properties instead of throwing. The static helpers
' build a fresh instance or open the certificate store directly. CertificadoBanco, ValidadeCert
' and CNPJCert each rebuild the PFX path from an untyped company object, which must expose
' cert_pass and cnpj. They decrypt its password with a key read from application settings.
Imports System.IO
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Xml
Imports System.Windows.Forms
Imports System.Security.Cryptography.Xml

Namespace NFeLib.Funcoes
    Public Class CertificadoDigital

        ''' <summary>
        ''' Outcome flag for the last instance call. Assinar and SelecionarCertificado set it to
        ''' True on entry and to False on any failure, so it must be read after each call.
        ''' </summary>
        Public Property ok As Boolean
        ''' <summary>
        ''' Assinar replaces this text on success, but failures in both instance methods append to
        ''' it. On a reused instance, the errors from earlier calls stay in front of later ones.
        ''' </summary>
        Public Property mensagem As String

        Public Sub New()
            Me.ok = False
            Me.mensagem = String.Empty
        End Sub

#Region "Métodos para seleção de certificado, assinatura e gravação dos XML"

        '*****************************************************************************
        'Rotínas para o uso com certificados digitaìs
        '*****************************************************************************
        'Rotina para a assinatura digital dos arquivos XML
        '*****************************************************************************
        Public Function Assinar(docXML As XmlDocument, pUri As String, pCertificado As X509Certificate2, ByRef AssinaturaDig As XmlElement, Optional bAssinarPAF As Boolean = False) As XmlDocument
            ' Stays Nothing unless signing gets as far as GetXml, and it is handed back through
            ' AssinaturaDig even when ok ends False.
            Dim eleAssinatura As XmlElement = Nothing
            Dim X509Certificado As X509Certificate2 = pCertificado
            Dim xDoc As XmlDocument = New XmlDocument()
            Dim xmlAssinado As SignedXml
            Dim reference As Reference

            ok = True
            Try

                '==========================================================
                '= lê o arquivo XML
                '==========================================================
                xDoc.PreserveWhitespace = False
                ' xDoc now refers to the caller's own document object. The signature is appended
                ' to it and its declaration removed in place, and the return value is that same
                ' object.
                xDoc = docXML

                '==========================================================
                '= define o objeto Signed XML
                '==========================================================
                xmlAssinado = New SignedXml(xDoc)
                ' The certificate must carry an accessible private key; otherwise signing fails
                ' and the failure lands in the Catch.
                xmlAssinado.SigningKey = X509Certificado.PrivateKey

                '==========================================================
                '= adiciona a referência ao ID que se deseja assinar
                '==========================================================
                reference = New Reference()

                ' pUri is a tag name, not a URI: only the first element with that name is
                ' inspected. If none exists, Item(0) is Nothing and the resulting exception makes
                ' the method return with ok False.
                Dim attributeCollection As XmlAttributeCollection = xDoc.GetElementsByTagName(pUri).Item(0).Attributes

                ' In normal mode the reference points at the element's Id attribute. For example,
                ' Id="X1" gives the Uri "#X1", and if several attributes match, the last one wins.
                If Not bAssinarPAF Then
                    For Each att As XmlAttribute In attributeCollection
                        If att.Name = "Id" Then
                            reference.Uri = "#" & att.InnerText
                        End If
                    Next
                Else
                    ' An empty Uri references the whole document, so in this mode the digest
                    ' covers everything rather than one element.
                    reference.Uri = ""
                End If


                '==========================================================
                '= define os conjunto de transformadas que deverão ser
                '= utilizados, no caso o ENVELOPED e o CANONICALIZATION
                '==========================================================
                Dim env As XmlDsigEnvelopedSignatureTransform = New XmlDsigEnvelopedSignatureTransform()
                ' The enveloped transform leaves the Signature element out of the digest, which
                ' lets the signature sit inside the signed content without invalidating itself.
                reference.AddTransform(env)
                Dim c14 As XmlDsigC14NTransform = New XmlDsigC14NTransform()
                ' Canonicalization normalizes the XML before hashing, so formatting differences
                ' that C14N ignores do not change the digest.
                reference.AddTransform(c14)


                '==========================================================
                '= adiciona a referêcia aos objeto que esta sendo assinado
                '==========================================================
                xmlAssinado.AddReference(reference)

                '==========================================================
                '= adiciona a chave publica
                '==========================================================
                Dim keyInfo As KeyInfo = New KeyInfo()
                ' Embeds the certificate in KeyInfo so a verifier can take the public key from the
                ' signature itself.
                keyInfo.AddClause(New KeyInfoX509Data(X509Certificado))
                xmlAssinado.KeyInfo = keyInfo


                '==========================================================
                '= calcula a assinatura
                '==========================================================
                xmlAssinado.ComputeSignature()

                '==========================================================
                '= recupera representação do valor XML da assinatura digital
                'e Adiciona uma assinatura digital ao documento XML
                ' fornecido.
                '==========================================================
                eleAssinatura = xmlAssinado.GetXml()
                ' The signature goes under the document's root element, not under the element
                ' named by pUri. It must be imported because GetXml returns a node owned by
                ' another document.
                xDoc.DocumentElement.AppendChild(xDoc.ImportNode(eleAssinatura, True))

                '==========================================================
                'removendo a declaração XML
                '==========================================================
                If TypeOf xDoc.FirstChild Is XmlDeclaration Then
                    ' The declaration is dropped only after signing, so the returned document
                    ' begins directly with its root element.
                    xDoc.RemoveChild(xDoc.FirstChild)
                End If

                Me.mensagem = "Certificado Digital adicionado com sucesso."
            Catch ex As Exception
                ' Appends rather than replaces, so any earlier text in mensagem stays in front of
                ' this error.
                Me.mensagem += "Falha detectada ao efetuar assinatura digital, detalhes: " & ex.Message
                ok = False
            End Try
            ' Set after the Try in both outcomes, so the ByRef output is always written, possibly
            ' with Nothing.
            AssinaturaDig = eleAssinatura
            Return xDoc
        End Function

        '*****************************************************************
        'Rotina para a seleção do certificado digital
        '*****************************************************************
        Public Function SelecionarCertificado(CerSerie As String) As X509Certificate2
            ' On a failed lookup this empty certificate is reset and returned as is, not Nothing.
            ' Callers must check ok instead of testing for Nothing.
            Dim oX509Certificado As New X509Certificate2
            Dim oStore As X509Store
            Dim oStoreCollection As X509Certificate2Collection
            Dim oCertificadosValidos As X509Certificate2Collection
            Dim CERTIFICADO As X509Certificate2Collection = Nothing

            ok = True

            Try
                '==========================================================
                '= cria objeto store que estará acessando os objetos
                '= armazenados como certificados digitais
                '==========================================================
                oStore = New X509Store("MY", StoreLocation.CurrentUser)
                '==========================================================
                '= abre o acesso ao store no modo de leitura
                '==========================================================
                oStore.Open(OpenFlags.OpenExistingOnly)
                '================================================
                '= seleciona apenas os certificados validos
                '================================================
                oCertificadosValidos = oStore.Certificates.Find(X509FindType.FindByTimeValid, DateTime.Now, True)
                '========================================================================================
                '= seleciona apenas os certificados que pode ser usados para assinar digitalmente e 
                'não nega repudio
                '=========================================================================================
                oStoreCollection = oCertificadosValidos.Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, True)

                ' An empty serial opens the interactive Windows selection dialog, while a
                ' non-empty serial searches without any user interaction.
                If String.IsNullOrEmpty(CerSerie) Then
                    '===============================================================================
                    '= lista os certificados que estã no storry
                    '= ainda podem ser filtrador escolhendos os CN desejados
                    '===============================================================================
                    CERTIFICADO = X509Certificate2UI.SelectFromCollection(oStoreCollection, "Certificados Digitais", "Selecione o Certificado Digital para uso no aplicativo", X509SelectionFlag.SingleSelection)
                    ' Cancelling the dialog yields an empty collection, which is treated the same
                    ' as a failure.
                    If CERTIFICADO.Count = 0 Then
                        oX509Certificado.Reset()
                        Me.mensagem += "Nenhum certificado digital foi selecionado ou o certificado selecionado está com problemas."
                        ok = False
                    Else
                        oX509Certificado = CERTIFICADO(0)
                    End If
                Else
                    ' The serial is matched only against certificates that passed both filters, so
                    ' an expired certificate or one without DigitalSignature usage is reported as
                    ' not found even if its serial matches.
                    CERTIFICADO = oStoreCollection.Find(X509FindType.FindBySerialNumber, CerSerie, True)
                    If CERTIFICADO.Count = 0 Then
                        oX509Certificado.Reset()
                        Me.mensagem += "Certificado digital não encontrado"
                        ok = False
                    Else
                        oX509Certificado = CERTIFICADO(0)
                    End If
                End If

                ' The store is closed only on the normal path; an exception skips this line.
                oStore.Close()
            Catch ex As Exception
                ' The exception text itself is dropped, so only this fixed message reaches
                ' mensagem.
                Me.mensagem += "Falha detectada ao verificar o certificado"
                ok = False
            End Try

            Return oX509Certificado
        End Function

        ''' <summary>
        ''' Wraps SelecionarCertificado and turns its outcome into a Nothing-or-certificate result
        ''' plus a message. Every failure, including an empty serial where the user cancels the
        ''' dialog, produces the same "not found" text.
        ''' </summary>
        Public Shared Function BuscaCertificado(ByRef msg As String, serieCertificado As String) As X509Certificate2
            Try
                Dim CertificadoDigital As New VelleTo.NFeLib.Funcoes.CertificadoDigital
                Dim oCert As X509Certificate2 = CertificadoDigital.SelecionarCertificado(serieCertificado)

                If Not CertificadoDigital.ok Then
                    msg = "Certificado Digital configurado no Sistema não encontrado!!!"
                    Return Nothing
                End If

                ' Second expiry check after the store's own time filter. It parses the expiration
                ' string with the current culture and rejects certificates whose date is not in
                ' the future.
                If CDate(oCert.GetExpirationDateString()) <= DateTime.Now Then
                    msg = "Certificado Digital expirado!!! Data Certificado " & Format(oCert.GetEffectiveDateString(), "dd/MM/yyyy") & " validade " & Format(oCert.GetExpirationDateString(), "dd/MM/yyyy")
                    Return Nothing
                Else
                    msg = String.Empty
                    Return oCert
                End If

            Catch ex As Exception
                ' Unexpected errors clear the message, so a Nothing return with an empty msg means
                ' an exception occurred rather than a missing or expired certificate.
                msg = String.Empty
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Unlike the other overload, this one does no expiry check or ok test. When no certificate
        ''' matches, it returns the reset, empty certificate from SelecionarCertificado rather than
        ''' Nothing.
        ''' </summary>
        Public Shared Function BuscaCertificado(ByRef serieCertificado As String) As X509Certificate2
            Try
                Dim CertificadoDigital As New VelleTo.NFeLib.Funcoes.CertificadoDigital
                Dim oCert As X509Certificate2 = CertificadoDigital.SelecionarCertificado(serieCertificado)

                Return oCert
            Catch ex As Exception
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Listas os certificados no computador.
        ''' </summary>
        ''' <returns>X509Certificate2Collection</returns>
        Public Shared Function ListaCertificado() As X509Certificate2Collection
            Dim X509Cert As New X509Certificate2
            ' The store is opened outside the Try, so a failure to open propagates to the caller,
            ' while the Finally guarantees Close once it is open.
            Dim oStore As X509Store = New X509Store("MY", StoreLocation.CurrentUser)

            '==========================================================
            '= abre o acesso ao store no modo de leitura
            '==========================================================
            oStore.Open(OpenFlags.OpenExistingOnly)

            '================================================
            '= seleciona apenas os certificados validos
            '================================================
            Try
                ' Same two filters as SelecionarCertificado: valid now, and key usage including
                ' DigitalSignature.
                Return oStore.Certificates.Find(X509FindType.FindByTimeValid, Date.Now, True).Find(X509FindType.FindByKeyUsage, X509KeyUsageFlags.DigitalSignature, True)
            Finally
                oStore.Close()
            End Try
        End Function


        ''' <summary>
        ''' Loads the company's certificate from a PFX file instead of the Windows store. Failures
        ''' are logged and return Nothing, and the expiry check runs only when validarCertificado is
        ''' True.
        ''' </summary>
        Public Shared Function CertificadoBanco(clsEmp As Object, strPath As String, Optional validarCertificado As Boolean = False) As X509Certificate2
            Dim sPathFIle As String = Nothing

            Try
                Dim sPass As String = Crypto.Decrypt(clsEmp.cert_pass, My.Settings.ChaveCertificado)
                ' The file name uses the first 8 characters of cnpj. For example, cnpj
                ' "12345678000199" gives strPath\file12345678.pfx, and if that file is missing,
                ' the generic strPath\file.pfx is used.
                sPathFIle = strPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx"
                If Not File.Exists(sPathFIle) Then sPathFIle = strPath & "\file.pfx"

                ' A wrong password or an unreadable file throws here and is handled by the Catch
                ' below.
                Dim ocerti As New X509Certificate2(sPathFIle, sPass, X509KeyStorageFlags.UserKeySet)

                If validarCertificado Then
                    ' Passing the already-resolved path makes ValidadeCert open the same file
                    ' again to read its expiry, rather than recomputing the path from AppPath.
                    Dim validad As String = CertificadoDigital.ValidadeCert(clsEmp, sPathFIle)
                    ' If ValidadeCert failed and returned "", or its text is not a date, the
                    ' expiry check is skipped and the certificate is still returned.
                    If Not String.IsNullOrEmpty(validad) And IsDate(validad) Then
                        If CDate(validad) < Date.Now() Then
                            GeraLog("VelleTo", "Certificado Digital expirado, data: " & validad, "CertificadoBanco", "CertificadoDigital", False, False, False, False)
                            Return Nothing
                        End If
                    End If
                End If

                Return ocerti

            Catch ex As Exception
                GeraLog("VelleTo", "Erro ao acessar o cerficado via arquivo... " & vbNewLine & ex.Message & vbNewLine & ex.StackTrace & vbNewLine & "Path file =" & sPathFIle, "CerfiticadoDigital", "CertificadoBanco", False, True, False, False)
                Return Nothing
            End Try

        End Function

        ''' <summary>
        ''' Returns the certificate's NotAfter date as text, converted with the current culture, or
        ''' "" on any error after logging it.
        ''' </summary>
        Public Shared Function ValidadeCert(clsEmp As Object, Optional strPathFile As String = "") As String

            Try
                Dim sPass As String = Crypto.Decrypt(clsEmp.cert_pass, My.Settings.ChaveCertificado)
                Dim strPathFilePfx As String

                ' With no path given, it applies the same naming rule as CertificadoBanco but
                ' rooted at AppPath instead of a caller-supplied folder.
                If Trim(strPathFile) = "" Then

                    strPathFilePfx = AppPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx"
                    If Not File.Exists(strPathFilePfx) Then strPathFilePfx = AppPath & "\file.pfx"
                Else
                    strPathFilePfx = strPathFile
                End If

                Dim x509cert As New X509Certificate2(strPathFilePfx, sPass, X509KeyStorageFlags.UserKeySet)
                Return x509cert.NotAfter

            Catch ex As Exception
                CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                Return ""
            End Try

        End Function

        ''' <summary>
        ''' Reads the company's PFX from AppPath using the same naming rule, and scans its
        ''' extensions for the identifier bytes that follow a fixed marker, decoding them as a
        ''' 14-character string.
        ''' </summary>
        Public Shared Function CNPJCert(ByRef clsEmp As Object) As String
            Try
                Dim sPass As String = Crypto.Decrypt(clsEmp.cert_pass, My.Settings.ChaveCertificado)
                Dim strPathFilePfx As String = AppPath & "\file" & Mid(clsEmp.cnpj, 1, 8) & ".pfx"
                If Not File.Exists(strPathFilePfx) Then strPathFilePfx = AppPath & "\file.pfx"

                Dim x509cert As New X509Certificate2(strPathFilePfx, sPass, X509KeyStorageFlags.UserKeySet)

                Dim cnpj As String = String.Empty
                Dim ext As X509ExtensionEnumerator = x509cert.Extensions.GetEnumerator()

                ' Stops at the first extension that yields a non-empty value. If no extension
                ' contains the marker, cnpj stays "".
                While ext.MoveNext()
                    ' The extension's raw bytes as space-separated hex pairs, on one line.
                    Dim data As String = BitConverter.ToString(ext.Current.RawData).Replace("-", " ")

                    Dim linhas As String() = data.Split(New Char() {vbLf, vbCr}, StringSplitOptions.RemoveEmptyEntries)

                    For i = 0 To linhas.Length - 1
                        ' The otherName 2.16.76.1.3.3 starts with its OID (06 05 60 4C 01 03 03).
                        If linhas(i).Contains("06 05 60 4C 01 03 03 ") Then
                            ' After the OID come the [0] tag and length and the value's own tag
                            ' and length; those four pairs are skipped and the next 14 become the
                            ' bytes, so fewer pairs throws and the method returns "".
                            Dim bytes As String() = linhas(i).Substring(linhas(i).IndexOf("06 05 60 4C 01 03 03 ") + 21).Split(" "c)
                            Dim cnpjbase As Byte() = New Byte(13) {}

                            For j As Integer = 0 To cnpjbase.Length - 1
                                ' Reads pairs 4 through 17 of the remainder, each parsed as
                                ' base-16 into one byte.
                                cnpjbase(j) = Convert.ToByte(bytes(j + 4), 16)
                            Next

                            cnpj = System.Text.Encoding.UTF8.GetString(cnpjbase)
                            Exit For
                        End If
                    Next

                    If Not String.IsNullOrEmpty(cnpj) Then
                        Exit While
                    End If
                End While

                ' Compared in lowercase, so any casing of this decoded text is replaced by the
                ' password/certificate error message.
                If LCase(cnpj) = "invalid key" Then
                    Return "Não foi possível Acessar o Certificado. A Senha do Certificado ou o Certificado estão Incorretos. Verifique"
                End If

                Return cnpj
            Catch ex As Exception
                CriarArquivoLog("Erro: " & ex.Message & " / " & ex.StackTrace, "", "", False, False, False)
                ' Any failure, including a bad password or too few pairs after the marker, is
                ' logged and yields "".
                Return ""
            End Try
        End Function

#End Region

    End Class
End Namespace
