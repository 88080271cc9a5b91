Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Windows.Forms
Imports Mivorio.Empresarial.DBO
Imports Mivorio.Empresarial.Negocios
Imports Ninject
Imports Xunit

''' <summary>timCartaCobrancaAutomatica: the day's collection letters, through a local SMTP receiver, behind the check.</summary>
<Collection("Programa")>
Public Class CartaCobrancaTests

    ''' <summary>The main window behind the check, with the collection-letter service the start would give it.</summary>
    Private Shared Function ComServicoDeCartas() As frm_Principal
        ' PorTrasDaLicenca has already connected the window and run InjetarDependencias and
        ' ResolverDependencias, so the private _InstanciaBancoContexto is set and can be read
        ' here.
        Dim principal = PorTrasDaLicenca()
        ' The service is built from a new connection taken from the window's own BancoContexto,
        ' the shared RepositorioBaseEmpresarial instance, an empty string and the
        ' IEnvioEmailServico that the Ninject kernel in IoC resolves.
        Dim servico = New Mivorio.Empresarial.Negocios.Financeiro.CartaCobranca.CartaCobrancaService(CType(Campo(principal, "_InstanciaBancoContexto"), Mivorio.Empresarial.BD.BancoContexto).ObterNovaConexao(),
                                                                                                RepositorioBaseEmpresarial.ObterInstancia(), "", IoC.Kernel.Get(Of Mivorio.Empresarial.Negocios.Interfaces.IEnvioEmailServico)())
        ' Campo can only read fields, so the private _cartaCobrancaService is written here
        ' directly by reflection before the tick handler uses the window.
        principal.GetType().GetField("_cartaCobrancaService", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(principal, servico)
        Return principal
    End Function

    <Fact>
    Public Sub PrimeiroTickDoDia_EnviaUmaCartaComOsDoisTitulosEPulaQuemNaoTemEmail()
        ' PortaLivre only gives a port that was free a moment ago. The receiver binds it next, and
        ' if another process took it in between, the connect loop below would keep spinning.
        Dim porta = PortaLivre()
        Dim recebido As New StringBuilder
        ' Starts Python's aiosmtpd as a local SMTP receiver on that port. -n skips setuid and -u
        ' keeps stdout unbuffered, so each received message is printed and redirected as it
        ' arrives.
        Dim smtp = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-u -m aiosmtpd -n -l 127.0.0.1:" & porta) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' The callback runs on a pool thread while the test thread reads the builder later, so
        ' every append takes the same lock. At end of stream e.Data is Nothing, which AppendLine
        ' writes as an empty line.
        AddHandler smtp.OutputDataReceived, Sub(s, e)
                                                SyncLock recebido
                                                    recebido.AppendLine(e.Data)
                                                End SyncLock
                                            End Sub
        ' Starts the asynchronous line reading; without it the receiver's output never reaches
        ' recebido.
        smtp.BeginOutputReadLine()
        Try
            ' Tries a TCP connect every 100 ms so the program is not ticked before aiosmtpd is
            ' listening. There is no time limit, so a receiver that never starts blocks the test
            ' here.
            Do
                Try
                    Using cliente As New TcpClient("127.0.0.1", porta)
                    End Using
                    Exit Do
                Catch ex As SocketException
                    Thread.Sleep(100)
                End Try
            Loop
            ' Empties every table the job reads or writes, including the send records and the log,
            ' so each count below comes only from this run.
            For Each tabela In {"TBL_CONFIGURACOES_EMAIL", "TBL_CARTA_COBRANCA_CONFIGURACOES", "TBL_CARTA_COBRANCA_ENVIOS", "TBL_CLIENTES", "TBL_CONTAS_RECEBER", "TBL_LOG"}
                Executar("DELETE FROM " & tabela)
            Next
            Executar("INSERT INTO TBL_CONFIGURACOES_EMAIL (DS_SERVIDOR_SMTP, NR_PORTA_SMTP, DS_REMETENTE) VALUES ('127.0.0.1', " & porta & ", 'cobranca@empresa.test')")
            Executar("INSERT INTO TBL_CARTA_COBRANCA_CONFIGURACOES (NR_DIAS_ATRASO, DS_ASSUNTO, DS_TEXTO) VALUES (1, 'Titulos em atraso', 'Constam em aberto:')")
            ' Client 2 has a NULL e-mail. The test expects it to be skipped and logged, not sent.
            Executar("INSERT INTO TBL_CLIENTES (CD_CLIENTE, DS_NOME, DS_EMAIL) VALUES (1, 'CLIENTE UM', 'um@cliente.test'), (2, 'CLIENTE DOIS', NULL)")
            ' Dates are relative to Today, so the test holds on any day. For client 1, title 11 is
            ' 10 days overdue and title 12 is 5 days overdue, and both should go into the letter.
            ' Title 13 falls due in 5 days and must stay out. Title 21 belongs to client 2, who
            ' has no address.
            Executar("INSERT INTO TBL_CONTAS_RECEBER (CD_ID, CD_CLIENTE, DT_VENCIMENTO, VL_SALDO) VALUES " &
                     "(11, 1, '" & Format(Today.AddDays(-10), "yyyy-MM-dd") & "', 100), (12, 1, '" & Format(Today.AddDays(-5), "yyyy-MM-dd") & "', 50), " &
                     "(13, 1, '" & Format(Today.AddDays(5), "yyyy-MM-dd") & "', 70), (21, 2, '" & Format(Today.AddDays(-3), "yyyy-MM-dd") & "', 30)")

            Call New Dialogos().Executar(Sub()
                                             Dim principal = ComServicoDeCartas()
                                             ' Two ticks on the same day. The first should send
                                             ' and the second should send nothing, which the count
                                             ' of exactly one message below checks.
                                             For tick = 1 To 2
                                                 ' The private handler is invoked by reflection, with
                                                 ' the timer as sender, as the timer itself would
                                                 ' call it.
                                                 Chamar(principal, "timCartaCobrancaAutomatica_Tick", principal.timCartaCobrancaAutomatica, EventArgs.Empty)
                                                 Dim limite = Now.AddSeconds(20)
                                                 ' Waits up to 20 s until the form stores today's day
                                                 ' in _diaAtual, pumping messages meanwhile so that
                                                 ' work posted back to the form's thread can run.
                                                 Do Until CInt(Campo(principal, "_diaAtual")) = Today.Day OrElse Now > limite
                                                     Application.DoEvents()
                                                     Thread.Sleep(10)
                                                 Loop
                                             Next
                                         End Sub)
            ' An extra half second lets the receiver's output for the last message reach recebido
            ' before the process is killed.
            Thread.Sleep(500)
        Finally
            ' Kept in Finally so the receiver never outlives a failed test while still holding its
            ' port.
            smtp.Kill()
            smtp.WaitForExit()
        End Try

        Dim mensagens = recebido.ToString()
        ' Counts the marker the receiver prints for each message by comparing lengths. Removing n
        ' copies of the 15-character marker shortens the text by 15n, so dividing by 15 gives n.
        ' For example, 1 means a single letter in total.
        Assert.Equal(1, (mensagens.Length - mensagens.Replace("MESSAGE FOLLOWS", "").Length) \ "MESSAGE FOLLOWS".Length)
        Assert.Contains("um@cliente.test", mensagens)
        ' The send record lists both overdue titles comma-joined as "11,12", without title 13.
        Assert.Equal("11,12", CStr(Consultar("SELECT DS_TITULOS FROM TBL_CARTA_COBRANCA_ENVIOS WHERE CD_CLIENTE = 1")))
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_CARTA_COBRANCA_ENVIOS")))
        ' The skipped client leaves exactly one log row containing "Cliente 2 sem e-mail".
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_LOG WHERE DS_DADOS_ATUAIS LIKE '%Cliente 2 sem e-mail%'")))
    End Sub

    <Fact>
    Public Sub ServidorDeEmailFora_OErroVaiParaOHistoricoEODiaFicaPorEnviar()
        ' TBL_HISTORICO_ERROS is cleared because this run's error is counted there at the end.
        For Each tabela In {"TBL_CONFIGURACOES_EMAIL", "TBL_CARTA_COBRANCA_CONFIGURACOES", "TBL_CLIENTES", "TBL_CONTAS_RECEBER", "TBL_HISTORICO_ERROS"}
            Executar("DELETE FROM " & tabela)
        Next
        ' A fresh free port where nothing is started, so the connection to the SMTP server fails.
        Executar("INSERT INTO TBL_CONFIGURACOES_EMAIL (DS_SERVIDOR_SMTP, NR_PORTA_SMTP, DS_REMETENTE) VALUES ('127.0.0.1', " & PortaLivre() & ", 'cobranca@empresa.test')")
        Executar("INSERT INTO TBL_CARTA_COBRANCA_CONFIGURACOES (NR_DIAS_ATRASO, DS_ASSUNTO, DS_TEXTO) VALUES (1, 'Titulos em atraso', 'Constam em aberto:')")
        Executar("INSERT INTO TBL_CLIENTES (CD_CLIENTE, DS_NOME, DS_EMAIL) VALUES (1, 'CLIENTE UM', 'um@cliente.test')")
        Executar("INSERT INTO TBL_CONTAS_RECEBER (CD_ID, CD_CLIENTE, DT_VENCIMENTO, VL_SALDO) VALUES (11, 1, '" & Format(Today.AddDays(-10), "yyyy-MM-dd") & "', 100)")
        ' Starts at -1, so asserting 0 later proves the value was really read inside the lambda.
        Dim diaAtual As Integer = -1
        Dim dialogos As New Dialogos

        dialogos.Executar(Sub()
                              Dim principal = ComServicoDeCartas()
                              Chamar(principal, "timCartaCobrancaAutomatica_Tick", principal.timCartaCobrancaAutomatica, EventArgs.Empty)
                              Dim limite = Now.AddSeconds(5)
                              ' A fixed 5 s wait with no early exit, because the outcome expected
                              ' here, _diaAtual staying unset, never signals that it is finished.
                              Do Until Now > limite
                                  Application.DoEvents()
                                  Thread.Sleep(10)
                              Loop
                              ' Read on the form's thread inside the lambda and copied to a
                              ' captured local, for the assertions outside.
                              diaAtual = CInt(Campo(principal, "_diaAtual"))
                          End Sub)

        ' Titulos stays empty, so the failure is expected to show nothing through Dialogos.
        Assert.Empty(dialogos.Titulos)
        ' 0 means the day was not marked as sent, so a later tick will try again.
        Assert.Equal(0, diaAtual)
        Assert.Equal(1, CInt(Consultar("SELECT COUNT(*) FROM TBL_HISTORICO_ERROS WHERE DS_FORM = 'Server App - Carta Cobrança Automática'")))
    End Sub

End Class
