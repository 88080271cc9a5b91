' Stand-in for SEFAZ's NF-e 4.00 web services (outside hosts that can't be had here), on 127.0.0.1. SOAP 1.1:
' <prefixo>nfe/NFeAutorizacao4 takes an enviNFe batch and answers retEnviNFe with a receipt (nRec);
' <prefixo>nfe/NFeRetAutorizacao4 takes consReciNFe and answers retConsReciNFe with one protocol per NF-e of
' that batch: 100 and a protocol number when the NF-e's signature checks out against the certificate it
' carries and its access key is the one its data make, 297 (signature) or 502 (key) otherwise.
Imports System.Net
Imports System.Security.Cryptography.Xml
Imports System.Text
Imports System.Xml

Namespace ServicosExternos

    Public Class Sefaz
        Inherits ServicoHttp

        Private Const Nfe As String = "http://www.portalfiscal.inf.br/nfe"
        Private ReadOnly _lotes As New Dictionary(Of String, List(Of XmlElement))

        Public Sub New(prefixo As String)
            Iniciar(prefixo & "nfe/")
        End Sub

        Protected Overrides Sub Atender(contexto As HttpListenerContext)
            Dim pedido As New XmlDocument With {.PreserveWhitespace = True}
            pedido.Load(contexto.Request.InputStream)
            Dim servico = contexto.Request.Url.AbsolutePath.TrimEnd("/"c).Split("/"c).Last()
            ' Any path other than NFeAutorizacao4 is handled as a receipt query in this stub,
            ' while SEFAZ answers each operation only at its own address.
            Dim resposta = If(servico = "NFeAutorizacao4", Autorizar(pedido), Consultar(pedido))
            Responder(contexto, "<?xml version=""1.0"" encoding=""utf-8""?><soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
                                "<nfeResultMsg xmlns=""http://www.portalfiscal.inf.br/nfe/wsdl/" & servico & """>" & resposta & "</nfeResultMsg></soap:Body></soap:Envelope>", "text/xml; charset=utf-8")
        End Sub

        ''' <summary>Keeps the batch's NF-e under a new receipt.</summary>
        Private Function Autorizar(pedido As XmlDocument) As String
            Dim notas = pedido.GetElementsByTagName("NFe", Nfe).Cast(Of XmlElement)().ToList()
            Dim recibo As String
            SyncLock _lotes
                ' Receipts come from an in-memory counter starting at 350000000000001, and the
                ' batches are lost when the process ends.
                recibo = (350000000000000L + _lotes.Count + 1).ToString()
                _lotes(recibo) = notas
            End SyncLock
            Return "<retEnviNFe xmlns=""" & Nfe & """ versao=""4.00""><tpAmb>" & Campo(notas(0), "tpAmb") & "</tpAmb><verAplic>SEFAZ-SUBSTITUTO</verAplic>" &
                   "<cStat>103</cStat><xMotivo>Lote recebido com sucesso</xMotivo><cUF>" & Campo(notas(0), "cUF") & "</cUF><dhRecbto>" & Agora() & "</dhRecbto>" &
                   "<infRec><nRec>" & recibo & "</nRec><tMed>1</tMed></infRec></retEnviNFe>"
        End Function

        ''' <summary>The protocols of the batch with the receipt asked for.</summary>
        Private Function Consultar(pedido As XmlDocument) As String
            Dim recibo = pedido.GetElementsByTagName("nRec", Nfe)(0).InnerText
            Dim tpAmb = pedido.GetElementsByTagName("tpAmb", Nfe)(0).InnerText
            Dim notas As List(Of XmlElement) = Nothing
            SyncLock _lotes
                _lotes.TryGetValue(recibo, notas)
            End SyncLock
            Dim cabecalho = "<retConsReciNFe xmlns=""" & Nfe & """ versao=""4.00""><tpAmb>" & tpAmb & "</tpAmb><verAplic>SEFAZ-SUBSTITUTO</verAplic><nRec>" & recibo & "</nRec>"
            If notas Is Nothing Then Return cabecalho & "<cStat>106</cStat><xMotivo>Lote não localizado</xMotivo></retConsReciNFe>"
            ' This stub always answers a known receipt with 104 and every protocol at once,
            ' whereas SEFAZ can answer 105 while the batch is still being processed.
            Dim texto As New StringBuilder(cabecalho & "<cStat>104</cStat><xMotivo>Lote processado</xMotivo><cUF>" & Campo(notas(0), "cUF") & "</cUF><dhRecbto>" & Agora() & "</dhRecbto>")
            For Each nota In notas
                Dim documento As New XmlDocument With {.PreserveWhitespace = True}
                documento.LoadXml(nota.OuterXml)
                Dim resultado = Situacao(documento)
                texto.Append("<protNFe versao=""4.00""><infProt><tpAmb>" & tpAmb & "</tpAmb><verAplic>SEFAZ-SUBSTITUTO</verAplic><chNFe>" & Chave(documento) & "</chNFe>" &
                             "<dhRecbto>" & Agora() & "</dhRecbto>" & If(resultado.Key = 100, "<nProt>1" & recibo.Substring(1) & "</nProt>", "") &
                             "<digVal>" & documento.GetElementsByTagName("DigestValue", SignedXml.XmlDsigNamespaceUrl)(0).InnerText & "</digVal>" &
                             "<cStat>" & resultado.Key & "</cStat><xMotivo>" & resultado.Value & "</xMotivo></infProt></protNFe>")
            Next
            Return texto.Append("</retConsReciNFe>").ToString()
        End Function

        Private Shared Function Situacao(documento As XmlDocument) As KeyValuePair(Of Integer, String)
            Dim assinatura As New SignedXml(documento)
            assinatura.LoadXml(CType(documento.GetElementsByTagName("Signature", SignedXml.XmlDsigNamespaceUrl)(0), XmlElement))
            ' Only the XML signature, checked against the certificate it carries, and the access
            ' key are checked here; SEFAZ also validates the schema, the certificate's issuer and
            ' the issuer's registration, among other rules.
            If Not assinatura.CheckSignature() Then Return New KeyValuePair(Of Integer, String)(297, "Rejeição: Assinatura difere do calculado")
            Dim nota = documento.DocumentElement
            Dim emissao = Campo(nota, "dhEmi")
            Dim corpo = Campo(nota, "cUF").PadLeft(2, "0"c) & emissao.Substring(2, 2) & emissao.Substring(5, 2) & Campo(nota, "CNPJ") & Campo(nota, "mod") &
                        Campo(nota, "serie").PadLeft(3, "0"c) & Campo(nota, "nNF").PadLeft(9, "0"c) & Campo(nota, "tpEmis") & Campo(nota, "cNF") & Campo(nota, "cDV")
            If Chave(documento) <> corpo OrElse Campo(nota, "cDV") <> DigitoModulo11(corpo.Substring(0, 43)) Then
                Return New KeyValuePair(Of Integer, String)(502, "Rejeição: Erro na Chave de Acesso - Campo Id não corresponde à concatenação dos campos correspondentes")
            End If
            Return New KeyValuePair(Of Integer, String)(100, "Autorizado o uso da NF-e")
        End Function

        Private Shared Function Chave(documento As XmlDocument) As String
            Return CType(documento.GetElementsByTagName("infNFe", Nfe)(0), XmlElement).GetAttribute("Id").Substring(3)
        End Function

        ''' <summary>The first element of that name in the NF-e (emit's CNPJ comes before dest's).</summary>
        Private Shared Function Campo(nota As XmlElement, nome As String) As String
            Return nota.GetElementsByTagName(nome, Nfe)(0).InnerText
        End Function

        Private Shared Function DigitoModulo11(corpo As String) As String
            Dim soma = 0
            For i = 0 To corpo.Length - 1
                soma += CInt(corpo(corpo.Length - 1 - i).ToString()) * (2 + i Mod 8)
            Next
            Return If(soma Mod 11 < 2, "0", CStr(11 - soma Mod 11))
        End Function

        Private Shared Function Agora() As String
            Return Now.ToString("yyyy-MM-dd\THH:mm:sszzz")
        End Function

    End Class

End Namespace
