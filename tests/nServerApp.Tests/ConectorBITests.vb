Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Windows.Forms
Imports ServicosExternos
Imports Xunit

''' <summary>timEmpBIConnector: the data sets sent to the BI service's stand-in, behind the check.</summary>
<Collection("Programa")>
Public Class ConectorBITests

    ''' <summary>
    ''' Stores the base URL, with its trailing slash, of a free local port as the BI address. It
    ''' leaves one stock row (material 7, 6 available) and an empty TBL_LOG for the checks, and
    ''' returns the URL for ConectorBI.
    ''' </summary>
    Private Shared Function Preparar() As String
        Dim prefixo = "http://127.0.0.1:" & PortaLivre() & "/"
        Executar("DELETE FROM TBL_CONFIGURACOES_SERVER_APP")
        Executar("INSERT INTO TBL_CONFIGURACOES_SERVER_APP (DS_URL_BI) VALUES ('" & prefixo & "')")
        Executar("DELETE FROM TBL_MATERIAIS_ESTOQUE")
        Executar("INSERT INTO TBL_MATERIAIS_ESTOQUE (CD_EMPRESA, CD_FILIAL, CD_MATERIAL, NR_ESTOQUE_DISPONIVEL) VALUES (1, 1, 7, 6)")
        Executar("DELETE FROM TBL_LOG")
        Return prefixo
    End Function

    ''' <summary>
    ''' One tick after Get_Personalizacao read the company's licence row (id codigoIdLicenca, installation
    ''' 42), or found none for 0; answers the timer's interval once it is back on, or 0.
    ''' </summary>
    Private Shared Function Tick(codigoIdLicenca As Integer) As Integer
        ' The CNPJ is stored encrypted with the program's own Cryptografia, while
        ' Get_Personalizacao receives the plain number below.
        Dim cripto As New Cryptografia, cnpj = cripto.clsCrypto("12345678000190", True)
        Executar("DELETE FROM TBL_EMPRESAS")
        Executar("INSERT INTO TBL_EMPRESAS (DS_EMPRESA, NR_CNPJCPF) VALUES ('EMPRESA', '" & cnpj & "')")
        Executar("DELETE FROM TBL_CONFIGURACOES_PERSONALIZACAO")
        ' With 0 there is no personalization row, which is the no-licence case. Otherwise CD_ID is
        ' the licence id and CD_ID_MIVORIO holds 42 encrypted.
        If codigoIdLicenca <> 0 Then Executar("INSERT INTO TBL_CONFIGURACOES_PERSONALIZACAO (CD_ID, NR_CNPJCPF, CD_ID_MIVORIO) VALUES (" &
                                              codigoIdLicenca & ", '" & cnpj & "', '" & cripto.clsCrypto("42", True) & "')")
        Dim intervalo As Integer
        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Chamar(principal, "Get_Personalizacao", "12345678000190")
                                         ' Disabled before the tick, so the timer turning Enabled
                                         ' again afterwards marks that the handler finished and
                                         ' rescheduled itself.
                                         principal.timEmpBIConnector.Enabled = False
                                         ' Invoke returns as soon as the handler first yields, so
                                         ' the loop below pumps messages until the timer is back
                                         ' on.
                                         Chamar(principal, "timEmpBIConnector_TickAsync", principal.timEmpBIConnector, EventArgs.Empty)
                                         ' 2 s when there is no licence, where nothing should
                                         ' re-enable the timer, and 20 s otherwise. A timer still
                                         ' disabled at the limit yields 0.
                                         Dim limite = Now.AddSeconds(If(codigoIdLicenca = 0, 2, 20))
                                         Do Until principal.timEmpBIConnector.Enabled OrElse Now > limite
                                             Application.DoEvents()
                                             Thread.Sleep(10)
                                         Loop
                                         intervalo = If(principal.timEmpBIConnector.Enabled, principal.timEmpBIConnector.Interval, 0)
                                     End Sub)
        Return intervalo
    End Function

    <Fact>
    Public Sub Tick_EnviaOsConjuntosDeDadosEVoltaEm15Minutos()
        Dim recebidos As Dictionary(Of String, List(Of String)), intervalo As Integer
        ' The listener is bound to the URL that Preparar stored, and Recebidos is read before the
        ' Using block disposes it.
        Using bi As New ConectorBI(Preparar())
            intervalo = Tick(7)
            recebidos = bi.Recebidos
        End Using

        ' 15 * 60000 = 900000 ms, the 15 minutes before the next tick.
        Assert.Equal(15 * 60000, intervalo)
        ' Single() also checks that exactly one "registro" payload arrived.
        Assert.Contains("""licenca"":7", recebidos("registro").Single())
        Assert.Contains("""instalacao"":42", recebidos("registro").Single())
        Assert.Contains("""material"":7", recebidos("estoque").Single())
        Assert.True(recebidos.ContainsKey("vendas") AndAlso recebidos.ContainsKey("pedidos"))
    End Sub

    <Fact>
    Public Sub ServicoForaDoAr_RegistraAFalhaEVoltaEm15Minutos()
        ' No ConectorBI is started, so the stored URL points at a port with no listener.
        Preparar()
        Dim logDev = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LogDev.txt")
        ' Deleting the file first means the Contains check below only sees what this run wrote.
        If File.Exists(logDev) Then File.Delete(logDev)

        Assert.Equal(15 * 60000, Tick(7))
        Assert.Contains("timEmpBIConnector_TickAsync ->", File.ReadAllText(logDev))
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_LOG WHERE DS_DADOS_ATUAIS LIKE 'timEmpBIConnector_TickAsync ->%'")))
    End Sub

    <Fact>
    Public Sub SemLicenca_NadaEEnviado()
        Dim recebidos As Integer
        Using bi As New ConectorBI(Preparar())
            Assert.Equal(0, Tick(0))
            recebidos = bi.Recebidos.Count
        End Using

        Assert.Equal(0, recebidos)
    End Sub

End Class
