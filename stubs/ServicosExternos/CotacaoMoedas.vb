' Stand-in for the currency quotes service (an outside web service that can't be had here), on
' 127.0.0.1: GET <prefixo>cotacoes/ answers the quotes it holds (Cotacoes) as a JSON object from
' currency code to value, after Atraso milliseconds; it counts the requests it answers.
Imports System.Globalization
Imports System.Net
Imports System.Text

Namespace ServicosExternos

    Public Class CotacaoMoedas
        Implements IDisposable

        Private ReadOnly _servidor As New HttpListener

        Public ReadOnly Property Cotacoes As New Dictionary(Of String, Decimal)
        Public Property Atraso As Integer
        Public Property Pedidos As Integer

        Public Sub New(prefixo As String)
            _servidor.Prefixes.Add(prefixo & "cotacoes/")
            _servidor.Start()
            _servidor.BeginGetContext(AddressOf Atender, Nothing)
        End Sub

        Private Sub Atender(resultado As IAsyncResult)
            If Not _servidor.IsListening Then Return
            Dim contexto = _servidor.EndGetContext(resultado)
            _servidor.BeginGetContext(AddressOf Atender, Nothing)
            Pedidos += 1
            Threading.Thread.Sleep(Atraso)
            Dim corpo = Encoding.UTF8.GetBytes("{" & String.Join(",", Cotacoes.Select(Function(c) """" & c.Key & """:" & c.Value.ToString(CultureInfo.InvariantCulture))) & "}")
            contexto.Response.ContentType = "application/json"
            contexto.Response.OutputStream.Write(corpo, 0, corpo.Length)
            contexto.Response.Close()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _servidor.Close()
        End Sub

    End Class

End Namespace
