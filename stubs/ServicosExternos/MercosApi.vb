' Stand-in for the Mercos API (an outside web service that can't be had here), on 127.0.0.1: every
' call must carry the ApplicationToken and CompanyToken it was given (otherwise 401). POST
' <prefixo>mercos/<recurso> keeps the JSON it receives under that resource; GET answers the JSON
' array the stand-in holds for it (Disponiveis), "[]" when none.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace ServicosExternos

    Public Class MercosApi
        Inherits ServicoHttp
        Private ReadOnly _chaveAplicacao As String
        Private ReadOnly _chaveEmpresa As String

        Public ReadOnly Property Recebidos As New Dictionary(Of String, List(Of String))
        Public ReadOnly Property Disponiveis As New Dictionary(Of String, String)

        Public Sub New(prefixo As String, chaveAplicacao As String, chaveEmpresa As String)
            _chaveAplicacao = chaveAplicacao
            _chaveEmpresa = chaveEmpresa
            Iniciar(prefixo & "mercos/")
        End Sub

        Protected Overrides Sub Atender(contexto As HttpListenerContext)
            Dim recurso = contexto.Request.Url.AbsolutePath.Split("/"c).Last()
            Dim resposta = "[]"
            If contexto.Request.Headers("ApplicationToken") <> _chaveAplicacao OrElse contexto.Request.Headers("CompanyToken") <> _chaveEmpresa Then
                contexto.Response.StatusCode = 401
                resposta = "{""erro"":""token inválido""}"
            ElseIf contexto.Request.HttpMethod = "POST" Then
                Using leitor As New StreamReader(contexto.Request.InputStream, Encoding.UTF8)
                    SyncLock Recebidos
                        If Not Recebidos.ContainsKey(recurso) Then Recebidos(recurso) = New List(Of String)
                        Recebidos(recurso).Add(leitor.ReadToEnd())
                    End SyncLock
                End Using
                contexto.Response.StatusCode = 201
            ElseIf Disponiveis.ContainsKey(recurso) Then
                resposta = Disponiveis(recurso)
            End If
            Responder(contexto, resposta)
        End Sub

    End Class

End Namespace
