Imports System.IO
Imports System.Xml
Imports Mivorio.Empresarial.Bibliotecas.Utilitários
Imports Mivorio.Empresarial.BD.Tabelas
Imports Mivorio.Empresarial.Entities
Imports Mivorio.Empresarial.Negocios
Imports Mivorio.Empresarial.Negocios.Cadastros
Imports Mivorio.Empresarial


Partial Public Class NfeInvoiceProcessor
    ''' <summary>
    ''' User code stamped on every log entry written by this class.
    ''' </summary>
    Private _codigoUsuario As Integer
    ''' <summary>
    ''' Log service that receives every failure and warning from the methods below.
    ''' </summary>
    Private _buscaLogServico As BuscaLogServico
    ''' <summary>
    ''' Its Codigo is read in every log call, so it must be assigned before any method here reaches
    ''' a logging path.
    ''' </summary>
    Private _notaFiscal As Mivorio.Empresarial.Entities.Faturamento.NotaFiscal.NotaFiscal
    ''' <summary>
    ''' This form name and the table name below are the first two arguments of every log entry.
    ''' </summary>
    Private Const NOMEFORMULARIO As String = "frm_Notas_Faturamento"
    Private Const NOMETABELA As String = "TBL_NOTAS_FATURAMENTO"
    ''' <summary>
    ''' Event code placed between "ID" and the key in the MDe file name that is read and written
    ''' when Cd_Referencia is 7.
    ''' </summary>
    Private Cod_Evento_NFE As String

    ''' <summary>
    ''' Returns the signed XML text, or Nothing after logging when the source file, certificate, tag
    ''' or Id attribute is missing or signing fails. Diretorio only picks the output subfolder, and
    ''' the input folder is fixed per Cd_Referencia.
    ''' </summary>
    Public Function Assinar(ByVal Nr_ChaveNFE As String, ByVal Cd_Referencia As Integer, ByVal Ds_Nome_Certificado As String, ByVal Diretorio As String) As String

        Dim oX509Cert As Security.Cryptography.X509Certificates.X509Certificate2
        Dim oX509Store As Security.Cryptography.X509Certificates.X509Store
        Dim oX509Certs As Security.Cryptography.X509Certificates.X509Certificate2Collection

        Dim strXML As String
        Dim strTAG As String

        strXML = ""
        strTAG = ""

        ' Tag to sign by Cd_Referencia: 0 infNFe, 1 infCanc, 2 infInut, 3 infCons, and 4, 5 and 7
        ' infEvento. For 3 and for unlisted values no file is read below, strXML stays empty,
        ' LoadXml throws and the failure is logged as malformed XML.
        If Cd_Referencia = 0 Then
            strTAG = "infNFe"
        End If

        If Cd_Referencia = 1 Then
            strTAG = "infCanc"
        End If

        If Cd_Referencia = 2 Then
            strTAG = "infInut"
        End If

        If Cd_Referencia = 3 Then
            strTAG = "infCons"
        End If

        If Cd_Referencia = 4 Then
            strTAG = "infEvento"
        End If

        If Cd_Referencia = 5 Then
            strTAG = "infEvento"
        End If

        If Cd_Referencia = 7 Then
            strTAG = "infEvento"
        End If

        ' Source files sit under the application directory. For example, key K with Cd_Referencia
        ' 0 reads NFe\Geradas\K-nfe.xml, and a missing file is logged and ends the method at once.
        If (Cd_Referencia = 0) Then
            If (Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFe\Geradas\" & Nr_ChaveNFE & "-nfe.xml")) Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}Arquivo XML de Envio a ser Assinado [{Nr_ChaveNFE}-nfe.xml não existe.")
                Return Nothing
            Else
                Dim objReader As StreamReader
                objReader = File.OpenText(My.Application.Info.DirectoryPath & "\NFe\Geradas\" & Nr_ChaveNFE & "-nfe.xml")
                strXML = objReader.ReadToEnd
                objReader.Close()
            End If
        End If

        ' Reference 5 reads the same cancellation file as 1, but the tag chosen above for it is
        ' infEvento.
        If Cd_Referencia = 1 Or Cd_Referencia = 5 Then
            If (Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFe\Canceladas\" & Nr_ChaveNFE & "-ped-can.xml")) Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}Arquivo XML de Cancelamento a ser Assinado [{Nr_ChaveNFE}-ped-can.xml não existe.")
                Return Nothing
            Else
                Dim objReader As StreamReader
                objReader = File.OpenText(My.Application.Info.DirectoryPath & "\NFe\Canceladas\" & Nr_ChaveNFE & "-ped-can.xml")
                strXML = objReader.ReadToEnd
                objReader.Close()
            End If
        End If

        If Cd_Referencia = 2 Then
            If (Not IO.File.Exists(My.Application.Info.DirectoryPath & "\NFe\Inutilizadas\" & Nr_ChaveNFE & "-ped-inu.xml")) Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}Arquivo XML de Inutilização a ser Assinado [{Nr_ChaveNFE}-ped-inu.xml não existe.")
                Return Nothing
            Else
                Dim objReader As StreamReader
                objReader = File.OpenText(My.Application.Info.DirectoryPath & "\NFe\Inutilizadas\" & Nr_ChaveNFE & "-ped-inu.xml")
                strXML = objReader.ReadToEnd
                objReader.Close()
            End If
        End If

        If Cd_Referencia = 4 Then
            ' Correction-letter files carry the fixed prefix ID110110 before the key, both when
            ' read here and when written below.
            If (Not IO.File.Exists(My.Application.Info.DirectoryPath & "\CCe\Geradas\ID110110" & Nr_ChaveNFE & ".xml")) Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}Arquivo XML de Inutilização a ser Assinado [ID110110{Nr_ChaveNFE}.xml não existe.")
                Return Nothing
            Else
                Dim objReader As StreamReader
                objReader = File.OpenText(My.Application.Info.DirectoryPath & "\CCe\Geradas\ID110110" & Nr_ChaveNFE & ".xml")
                strXML = objReader.ReadToEnd
                objReader.Close()
            End If
        End If

        If Cd_Referencia = 7 Then
            If (Not IO.File.Exists(My.Application.Info.DirectoryPath & "\MDe\Geradas\ID" & Cod_Evento_NFE & Nr_ChaveNFE & ".xml")) Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}Arquivo XML de Inutilização a ser Assinado [ID{Nr_ChaveNFE}.xml não existe.]")
                Return Nothing
            Else
                Dim objReader As StreamReader
                objReader = File.OpenText(My.Application.Info.DirectoryPath & "\MDe\Geradas\ID" & Cod_Evento_NFE & Nr_ChaveNFE & ".xml")
                strXML = objReader.ReadToEnd
                objReader.Close()
            End If
        End If

        ' The certificate is found by name or by dialog, then re-read from the store by its exact
        ' subject so that the store's instance supplies the private key.
        Try

            oX509Cert = Busca_X509(Ds_Nome_Certificado)
            Dim cNomeCertificado As String = ""

            If Not IsDBNull(oX509Cert) Then

                cNomeCertificado = oX509Cert.Subject

                Dim X509CertSign As Security.Cryptography.X509Certificates.X509Certificate2

                ' The subject lookup may match several certificates, and only the first is used.
                oX509Store = New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
                oX509Store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)
                oX509Certs = New Security.Cryptography.X509Certificates.X509Certificate2Collection(oX509Store.Certificates)
                Dim oX509CertsSign As New Security.Cryptography.X509Certificates.X509Certificate2Collection(oX509Certs.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, cNomeCertificado, False))

                ' When no certificate matches, the log is written and control falls through to the
                ' final Return Nothing.
                If oX509CertsSign.Count = 0 Then
                    _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: Problemas no certificado digital")
                Else
                    X509CertSign = oX509CertsSign.Item(0)

                    Dim doc As XmlDocument
                    doc = New XmlDocument
                    ' Whitespace-only nodes are dropped on load, so the digest covers the compact
                    ' form, which is also exactly what gets written out.
                    doc.PreserveWhitespace = False

                    Try
                        doc.LoadXml(strXML)

                        ' Exactly one element with the tag is required, because the reference
                        ' below points at a single Id.
                        Dim contaTag As Integer = doc.GetElementsByTagName(strTAG).Count

                        If (contaTag = 0) Then
                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: A Tag [{strTAG.Trim}] para Assinatura do XML não Existe")
                        ElseIf contaTag > 1 Then
                            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: A Tag [{strTAG.Trim}] para Assinatura do XML não é Única.")
                        Else
                            Try
                                Dim SignedXml As Security.Cryptography.Xml.SignedXml
                                SignedXml = New Security.Cryptography.Xml.SignedXml(doc)
                                SignedXml.SigningKey = X509CertSign.PrivateKey

                                Dim Reference As Security.Cryptography.Xml.Reference
                                Reference = New Security.Cryptography.Xml.Reference

                                Dim atributos As XmlAttributeCollection
                                atributos = doc.GetElementsByTagName(strTAG).Item(0).Attributes
                                ' Only an attribute named exactly "Id" is used. If the element has
                                ' none, the loop ends without signing and the method returns
                                ' Nothing with no log entry.
                                For Each atributo As XmlAttribute In atributos
                                    If atributo.Name = "Id" Then
                                        Reference.Uri = "#" & atributo.InnerText

                                        ' The enveloped transform leaves the Signature element out
                                        ' of the digest so that appending it does not break the
                                        ' signature. C14N then canonicalizes the referenced
                                        ' content before hashing.
                                        Dim env As New Security.Cryptography.Xml.XmlDsigEnvelopedSignatureTransform
                                        Reference.AddTransform(env)

                                        Dim c14 As New Security.Cryptography.Xml.XmlDsigC14NTransform
                                        Reference.AddTransform(c14)

                                        SignedXml.AddReference(Reference)

                                        Dim KeyInfo As Security.Cryptography.Xml.KeyInfo
                                        KeyInfo = New Security.Cryptography.Xml.KeyInfo

                                        ' The signing certificate is embedded in KeyInfo so a
                                        ' verifier can check the signature without access to this
                                        ' machine's store.
                                        KeyInfo.AddClause(New Security.Cryptography.Xml.KeyInfoX509Data(X509CertSign))
                                        SignedXml.KeyInfo = KeyInfo

                                        SignedXml.ComputeSignature()

                                        Dim xmlDigitalSignature As XmlElement
                                        xmlDigitalSignature = SignedXml.GetXml()

                                        ' GetXml returns an element owned by another document, so
                                        ' ImportNode is needed. The signature becomes the last
                                        ' child of the root, not of the signed element.
                                        doc.DocumentElement.AppendChild(doc.ImportNode(xmlDigitalSignature, True))

                                        ' The NFe output gets the suffix -nfe_sign.xml, so the
                                        ' unsigned source survives. The other types reuse the
                                        ' source file name, which replaces the source when
                                        ' Diretorio names the source folder.
                                        If Cd_Referencia = 0 Then
                                            Dim ArqNFe As StreamWriter
                                            ArqNFe = File.CreateText(My.Application.Info.DirectoryPath & "\NFe\" & Diretorio & "\" & Nr_ChaveNFE & "-nfe_sign.xml")
                                            ArqNFe.WriteLine(doc.OuterXml)
                                            ArqNFe.Close()
                                        End If

                                        If Cd_Referencia = 1 Or Cd_Referencia = 5 Then
                                            Dim ArqCanc As StreamWriter
                                            ArqCanc = File.CreateText(My.Application.Info.DirectoryPath & "\NFe\" & Diretorio & "\" & Nr_ChaveNFE & "-ped-can.xml")
                                            ArqCanc.WriteLine(doc.OuterXml)
                                            ArqCanc.Close()
                                        End If

                                        If Cd_Referencia = 2 Then
                                            Dim ArqInut As StreamWriter
                                            ArqInut = File.CreateText(My.Application.Info.DirectoryPath & "\NFe\" & Diretorio & "\" & Nr_ChaveNFE & "-ped-inu.xml")
                                            ArqInut.WriteLine(doc.OuterXml)
                                            ArqInut.Close()
                                        End If

                                        If Cd_Referencia = 4 Then
                                            Dim ArqCCe As StreamWriter
                                            ArqCCe = File.CreateText(My.Application.Info.DirectoryPath & "\CCe\" & Diretorio & "\ID110110" & Nr_ChaveNFE & ".xml")
                                            ArqCCe.WriteLine(doc.OuterXml)
                                            ArqCCe.Close()
                                        End If

                                        If Cd_Referencia = 7 Then
                                            Dim ArqMDe As StreamWriter
                                            ArqMDe = File.CreateText(My.Application.Info.DirectoryPath & "\MDe\" & Diretorio & "\ID" & Cod_Evento_NFE & Nr_ChaveNFE & ".xml")
                                            ArqMDe.WriteLine(doc.OuterXml)
                                            ArqMDe.Close()
                                        End If
                                        ' The method returns on the first Id attribute, so the
                                        ' document is signed at most once per call.
                                        Return doc.OuterXml

                                    End If
                                Next
                            Catch ex As Exception
                                ' Errors while building or computing the signature land here. Load
                                ' errors are caught by the next handler and certificate or store
                                ' errors by the outer one.
                                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: Erro: Ao assinar o documento - {ex.Message}")
                            End Try
                        End If
                    Catch ex As Exception
                        _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: Erro: XML mal formado - {ex.Message}")
                    End Try
                End If
            End If
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: Erro: Problema ao acessar o certificado digital - {ex.Message}")
        End Try

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the first certificate with the DigitalSignature key usage whose subject matches the
    ''' name, or the one the user picks. When nothing matches or an exception occurs, it returns an
    ''' empty certificate object, never Nothing.
    ''' </summary>
    Public Function Busca_X509(ByVal Ds_Nome_Certificado As String) As Security.Cryptography.X509Certificates.X509Certificate2

        Dim oX509Cert As Security.Cryptography.X509Certificates.X509Certificate2
        Dim oX509CertsValid As Security.Cryptography.X509Certificates.X509Certificate2Collection
        Dim oX509CertsKeyUsage As Security.Cryptography.X509Certificates.X509Certificate2Collection
        Dim oX509Store As Security.Cryptography.X509Certificates.X509Store

        ' This empty instance is the result on every failure path, including the Catch.
        oX509Cert = New Security.Cryptography.X509Certificates.X509Certificate2

        Try
            oX509Store = New Security.Cryptography.X509Certificates.X509Store("MY", Security.Cryptography.X509Certificates.StoreLocation.CurrentUser)
            oX509Store.Open(Security.Cryptography.X509Certificates.OpenFlags.OpenExistingOnly)

            Dim X509Certs As New Security.Cryptography.X509Certificates.X509Certificate2Collection(oX509Store.Certificates)

            oX509CertsValid = New Security.Cryptography.X509Certificates.X509Certificate2Collection(X509Certs.Find(Security.Cryptography.X509Certificates.X509FindType.FindByTimeValid, DateTime.Now, False))
            ' Only certificates whose key usage includes DigitalSignature are offered or searched.
            oX509CertsKeyUsage = New Security.Cryptography.X509Certificates.X509Certificate2Collection(X509Certs.Find(Security.Cryptography.X509Certificates.X509FindType.FindByKeyUsage, Security.Cryptography.X509Certificates.X509KeyUsageFlags.DigitalSignature, False))

            ' A name of exactly one space opens the selection dialog. Any other value is matched
            ' as a subject distinguished name.
            If Ds_Nome_Certificado = " " Then
                Dim X509CertBusca As New Security.Cryptography.X509Certificates.X509Certificate2Collection(Security.Cryptography.X509Certificates.X509Certificate2UI.SelectFromCollection(oX509CertsKeyUsage, "Certificado(s) Digital(is) disponível(is)", "Selecione o Certificado Digital para uso no aplicativo", Security.Cryptography.X509Certificates.X509SelectionFlag.SingleSelection))
                If X509CertBusca.Count = 0 Then
                    ' Cancelling the dialog resets the certificate to the empty state, which is
                    ' the value returned.
                    oX509Cert.Reset()
                Else
                    oX509Cert = X509CertBusca.Item(0)
                End If
            Else
                Dim X509CertBuscaManual As New Security.Cryptography.X509Certificates.X509Certificate2Collection(oX509CertsKeyUsage.Find(Security.Cryptography.X509Certificates.X509FindType.FindBySubjectDistinguishedName, Ds_Nome_Certificado, False))
                If X509CertBuscaManual.Count = 0 Then
                    oX509Cert.Reset()
                Else
                    oX509Cert = X509CertBuscaManual.Item(0)
                End If
            End If
            ' The store is closed only on this path and stays open when an exception reaches the
            ' Catch.
            oX509Store.Close()

            Return oX509Cert
        Catch ex As Exception
            Return oX509Cert
        End Try
    End Function

    ''' <summary>
    ''' Both dates are cut to whole days before comparison, so the time of day is ignored. Only an
    ''' expired certificate or an exception yields False, and expiry inside thirty days only logs a
    ''' warning.
    ''' </summary>
    Public Function ValidarCertificado(_X509Cert As Security.Cryptography.X509Certificates.X509Certificate2) As Boolean
        Try
            Dim cDataAtual As String
            ' The current date comes from the server through Funcoes, not from the local clock.
            cDataAtual = Format(Funcoes.Busca_DataHora_Servidor(1, False), "dd/MM/yyyy")

            Dim cDataValidade As String
            cDataValidade = Format(_X509Cert.NotAfter.Day, "00") & "/" & Format(_X509Cert.NotAfter.Month, "00") & "/" & Format(_X509Cert.NotAfter.Year, "0000")

            ' The day difference runs from today to the expiry date. A certificate that expires
            ' today gives 0 and is rejected, while one expiring in 10 days gives 10, logs the
            ' under-30-days warning and returns True.
            If DateDiff(DateInterval.Day, CDate(cDataAtual), CDate(cDataValidade)) <= 0 Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}O Certificado Digital Atual Encontra-se Vencido!{vbCrLf}{vbCrLf}A Licença do Certificado Digital deve ser Renovada com o Agente Autorizado.{vbCrLf}{vbCrLf}Data Validade do Certificado: {cDataValidade}{vbCrLf}{vbCrLf}Data Atual: {cDataAtual}")
                Return False
            ElseIf DateDiff(DateInterval.Day, CDate(cDataAtual), CDate(cDataValidade)) < 30 Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {vbCrLf}A Validade do Certificado Digital Expira em Menos de 30 Dias!{vbCrLf}{vbCrLf}Renove a Licença do Certificado Digital com o Agente Autorizado.{vbCrLf}{vbCrLf}Data Validade do Certificado: {cDataValidade}{vbCrLf}{vbCrLf}Data Atual:  {cDataAtual}")
                Return True
            ElseIf DateDiff(DateInterval.Day, CDate(cDataAtual), CDate(cDataValidade)) = 30 Then
                _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}:{vbCrLf}A Validade do Certificado Digital Expira em 30 Dias!{vbCrLf}{vbCrLf}Renove a Licença do Certificado Digital com o Agente Autorizado.{vbCrLf}{vbCrLf}Data Validade do Certificado: {cDataValidade}{vbCrLf}{vbCrLf}Data Atual: {cDataAtual}")
                Return True
            Else
                Return True
            End If
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Builds the access key by zero-padding each numeric part and appending a check digit. cNF and
    ''' DV are also returned through ByRef.
    ''' </summary>
    Public Function ChaveAcesso_NFE_3_10(ByVal Nr_UF As String, ByVal Nr_Ano As String, ByVal Nr_Mes As String, ByVal Nr_CNPJ As String, ByVal Nr_Modelo As String, ByVal Nr_Serie As String, ByVal Nr_Documento As String, ByVal Tipo_Emissao As String, ByRef DV As String, ByRef cNF As String, ByVal CodigoLancamento As Long) As String

        ' Long.Parse throws on empty or non-numeric text. The Catch then logs the error, the
        ' method returns Nothing, and DV keeps the value the caller passed in.
        Try
            Dim NrUF As Long = Long.Parse(Nr_UF)
            Dim NrAno As Long = Long.Parse(Nr_Ano)
            Dim NrMes As Long = Long.Parse(Nr_Mes)
            Dim NrCNPJ As Long = Long.Parse(Nr_CNPJ)
            Dim NrModelo As Long = Long.Parse(Nr_Modelo)
            Dim NrSerie As Long = Long.Parse(Nr_Serie)
            Dim NrDocumento As Long = Long.Parse(Nr_Documento)
            Dim TipoEmissao As Long = Long.Parse(Tipo_Emissao)
            ' cNF is derived from CodigoLancamento with a length argument of 8. It is assigned
            ' only after every parse succeeds, so a parse failure leaves the caller's cNF
            ' unchanged.
            cNF = Funcoes.ObterNumeroCriptografado(CStr(CodigoLancamento), 8)

            Dim cChave As String

            ' Widths are 2 for UF, year and month, 14 for CNPJ, 2 for model, 3 for series and 9
            ' for document number, and the emission type is not padded. For example, month "7",
            ' series "1" and number "123" become 07, 001 and 000000123.
            cChave = $"{NrUF:00}" & $"{NrAno:00}" & $"{NrMes:00}" & $"{NrCNPJ:00000000000000}" & $"{NrModelo:00}" & $"{NrSerie:000}" & $"{NrDocumento:000000000}" & $"{TipoEmissao}" & $"{cNF}"
            ' The check digit is computed over the whole key built so far and appended as its last
            ' character.
            DV = DigitoModulo11(cChave)
            cChave = cChave & DV
            Return cChave
        Catch ex As Exception
            _buscaLogServico.InserirLog(NOMEFORMULARIO, NOMETABELA, _codigoUsuario, _notaFiscal.Codigo, $"{System.Reflection.MethodBase.GetCurrentMethod().Name}: {ex.Message}")
        End Try

        Return Nothing
    End Function

End Class
