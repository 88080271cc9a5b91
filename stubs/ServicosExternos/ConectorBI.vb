' Stand-in for the BI connector service (an outside web service that can't be had here), on
' 127.0.0.1: POST <prefixo>bi/registro registers an installation, POST <prefixo>bi/dados/<conjunto>
' receives a data set; it keeps every body it receives under the last part of its path.
Imports System.IO
Imports System.Net
Imports System.Text

Namespace ServicosExternos

    Public Class ConectorBI
        Implements IDisposable

        Private ReadOnly _servidor As New HttpListener

        Public ReadOnly Property Recebidos As New Dictionary(Of String, List(Of String))

        Public Sub New(prefixo As String)
            _servidor.Prefixes.Add(prefixo & "bi/")
            _servidor.Start()
            _servidor.BeginGetContext(AddressOf Atender, Nothing)
        End Sub

        Private Sub Atender(resultado As IAsyncResult)
            If Not _servidor.IsListening Then Return
            Dim contexto = _servidor.EndGetContext(resultado)
            _servidor.BeginGetContext(AddressOf Atender, Nothing)
            Dim nome = contexto.Request.Url.AbsolutePath.TrimEnd("/"c).Split("/"c).Last()
            Using leitor As New StreamReader(contexto.Request.InputStream, Encoding.UTF8)
                SyncLock Recebidos
                    If Not Recebidos.ContainsKey(nome) Then Recebidos(nome) = New List(Of String)
                    Recebidos(nome).Add(leitor.ReadToEnd())
                End SyncLock
            End Using
            Dim corpo = Encoding.UTF8.GetBytes("{""ok"":true}")
            contexto.Response.ContentType = "application/json"
            contexto.Response.OutputStream.Write(corpo, 0, corpo.Length)
            contexto.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _servidor.Close()
        End Sub

    End Class

End Namespace
