' Part of the stand-ins for outside web services: the HTTP listener on 127.0.0.1 that each of them
' runs on. Iniciar listens at the address given and hands every request to the stand-in's Atender;
' Responder writes its answer.
Imports System.Net
Imports System.Text

Namespace ServicosExternos

    Public MustInherit Class ServicoHttp
        Implements IDisposable

        Private ReadOnly _servidor As New HttpListener

        ''' <summary>Listens at endereco; called once the stand-in's own state is set.</summary>
        Protected Sub Iniciar(endereco As String)
            _servidor.Prefixes.Add(endereco)
            _servidor.Start()
            _servidor.BeginGetContext(AddressOf Receber, Nothing)
        End Sub

        Private Sub Receber(resultado As IAsyncResult)
            If Not _servidor.IsListening Then Return
            Dim contexto = _servidor.EndGetContext(resultado)
            _servidor.BeginGetContext(AddressOf Receber, Nothing)
            Atender(contexto)
        End Sub

        Protected MustOverride Sub Atender(contexto As HttpListenerContext)

        ''' <summary>Answers the request with texto in UTF-8, of the content type given.</summary>
        Protected Shared Sub Responder(contexto As HttpListenerContext, texto As String, Optional tipo As String = "application/json")
            Dim corpo = Encoding.UTF8.GetBytes(texto)
            contexto.Response.ContentType = tipo
            contexto.Response.OutputStream.Write(corpo, 0, corpo.Length)
            contexto.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _servidor.Close()
        End Sub

    End Class

End Namespace
