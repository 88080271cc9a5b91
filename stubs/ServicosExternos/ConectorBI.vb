' Stand-in for the BI connector service (an outside web service that can't be had here), on
' 127.0.0.1: POST <prefixo>bi/registro registers an installation, POST <prefixo>bi/dados/<conjunto>
' receives a data set; it keeps every body it receives under the last part of its path.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace ServicosExternos

    Public Class ConectorBI
        Inherits ServicoHttp

        Public ReadOnly Property Recebidos As New Dictionary(Of String, List(Of String))

        Public Sub New(prefixo As String)
            Iniciar(prefixo & "bi/")
        End Sub

        Protected Overrides Sub Atender(contexto As HttpListenerContext)
            Dim nome = contexto.Request.Url.AbsolutePath.TrimEnd("/"c).Split("/"c).Last()
            Using leitor As New StreamReader(contexto.Request.InputStream, Encoding.UTF8)
                SyncLock Recebidos
                    If Not Recebidos.ContainsKey(nome) Then Recebidos(nome) = New List(Of String)
                    Recebidos(nome).Add(leitor.ReadToEnd())
                End SyncLock
            End Using
            Responder(contexto, "{""ok"":true}")
        End Sub

    End Class

End Namespace
