' Stand-in for the tax and accounting integration partner (an outside web service that can't be
' had here): on 127.0.0.1, POST <prefixo>integracao/documentos keeps each document it receives, and
' GET on the same path answers the documents received, as a JSON array in arrival order.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace ServicosExternos

    Public Class IntegracaoTributaria
        Inherits ServicoHttp
        Private ReadOnly _recebidos As New List(Of String)

        Public Sub New(prefixo As String)
            Iniciar(prefixo & "integracao/documentos/")
        End Sub

        Public ReadOnly Property Recebidos As List(Of String)
            Get
                SyncLock _recebidos
                    Return _recebidos.ToList()
                End SyncLock
            End Get
        End Property

        Protected Overrides Sub Atender(contexto As HttpListenerContext)
            Dim resposta As String
            If contexto.Request.HttpMethod = "POST" Then
                Using leitor As New StreamReader(contexto.Request.InputStream, Encoding.UTF8)
                    SyncLock _recebidos
                        _recebidos.Add(leitor.ReadToEnd())
                    End SyncLock
                End Using
                contexto.Response.StatusCode = 201
                resposta = "{""recebido"":true}"
            Else
                resposta = "[" & String.Join(",", Recebidos) & "]"
            End If
            Responder(contexto, resposta)
        End Sub

    End Class

    ''' <summary>
    ''' Runs the stand-ins at the prefix given (default http://127.0.0.1:8091/) until Enter; the Mercos
    ''' API takes the application and company keys given after it.
    ''' </summary>
    Public Module Programa
        Public Sub Main(argumentos As String())
            Dim prefixo = If(argumentos.Length > 0, argumentos(0), "http://127.0.0.1:8091/")
            Using integracao As New IntegracaoTributaria(prefixo),
                  mercos As New MercosApi(prefixo, If(argumentos.Length > 1, argumentos(1), ""), If(argumentos.Length > 2, argumentos(2), "")),
                  bi As New ConectorBI(prefixo),
                  cotacoes As New CotacaoMoedas(prefixo),
                  sefaz As New Sefaz(prefixo)
                Console.WriteLine("Integração tributária em " & prefixo & "integracao/documentos/, Mercos em " & prefixo & "mercos/, BI em " & prefixo & "bi/, SEFAZ em " & prefixo & "nfe/")
                Console.ReadLine()
            End Using
        End Sub
    End Module

End Namespace
