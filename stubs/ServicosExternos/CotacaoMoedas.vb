' Stand-in for the currency quotes service (an outside web service that can't be had here), on
' 127.0.0.1: GET <prefixo>cotacoes/ answers the quotes it holds (Cotacoes) as a JSON object from
' currency code to value, after Atraso milliseconds; it counts the requests it answers.
Imports System.Globalization
Imports System.Net

Namespace ServicosExternos

    Public Class CotacaoMoedas
        Inherits ServicoHttp

        Public ReadOnly Property Cotacoes As New Dictionary(Of String, Decimal)
        Public Property Atraso As Integer
        Public Property Pedidos As Integer

        Public Sub New(prefixo As String)
            Iniciar(prefixo & "cotacoes/")
        End Sub

        Protected Overrides Sub Atender(contexto As HttpListenerContext)
            Pedidos += 1
            Threading.Thread.Sleep(Atraso)
            Responder(contexto, "{" & String.Join(",", Cotacoes.Select(Function(c) """" & c.Key & """:" & c.Value.ToString(CultureInfo.InvariantCulture))) & "}")
        End Sub

    End Class

End Namespace
