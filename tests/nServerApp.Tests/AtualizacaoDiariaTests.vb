Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Xunit

''' <summary>The daily jobs of tim_Atualizacao, behind the licence check, with their hours set.</summary>
<Collection("Programa")>
Public Class AtualizacaoDiariaTests

    ''' <summary>
    ''' The backup folder sits beside the test binaries, and the first test deletes and recreates
    ''' it, so every file found there after the ticks comes from that run.
    ''' </summary>
    Private Shared ReadOnly PastaBackup As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "backup")

    ''' <summary>
    ''' Sets a non-public instance field by reflection; GetField gives Nothing for a name that
    ''' doesn't match, so a misspelled field ends in a NullReferenceException instead of being
    ''' silently skipped.
    ''' </summary>
    Private Shared Sub Definir(principal As frm_Principal, campo As String, valor As Object)
        principal.GetType().GetField(campo, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).SetValue(principal, valor)
    End Sub

    ''' <summary>One tick of tim_Atualizacao, waiting until each job it started has recorded its run.</summary>
    Private Shared Sub Tick(principal As frm_Principal, ParamArray datas As String())
        ' Snapshots each named date in the order given, so the wait loop can compare the i-th name
        ' with antes(i).
        Dim antes = datas.Select(Function(nome) CDate(Campo(principal, nome))).ToList()
        Chamar(principal, "tim_Atualizacao_Tick", principal.tim_Atualizacao, EventArgs.Empty)
        Dim limite = Now.AddSeconds(30)
        ' Waits at most 30 seconds until every named date differs from its snapshot; with no
        ' names, All over an empty sequence is True and the loop ends at once, and a timeout ends
        ' it without failing, leaving the asserts to catch it.
        Do Until Now > limite OrElse datas.Select(Function(nome, i) CDate(Campo(principal, nome)) <> antes(i)).All(Function(mudou) mudou)
            ' DoEvents lets queued window messages run while this thread waits, and the short
            ' sleep keeps the loop from spinning.
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Three jobs due this hour run once on the first tick and not again on the second; Bayer, due
    ''' next hour, does not run.
    ''' </summary>
    <Fact>
    Public Sub TickNaHora_RodaCadaTrabalhoUmaVezEONaoChegadoNao()
        If Directory.Exists(PastaBackup) Then Directory.Delete(PastaBackup, True)
        Directory.CreateDirectory(PastaBackup)
        Executar("DELETE FROM TBL_CONFIGURACOES_PADRAO_SISTEMA")
        Executar("INSERT INTO TBL_CONFIGURACOES_PADRAO_SISTEMA (DS_DIRETORIO_BACKUP) VALUES ('" & PastaBackup & "')")
        Executar("DELETE FROM TBL_MATERIAIS_ESTOQUE")
        ' Two stock rows, 6 and 3, are what the BASF count after the first tick expects to find
        ' copied, giving 2.
        Executar("INSERT INTO TBL_MATERIAIS_ESTOQUE (CD_EMPRESA, CD_FILIAL, CD_MATERIAL, NR_ESTOQUE_DISPONIVEL) VALUES (1, 1, 7, 6), (1, 1, 8, 3)")
        Executar("DELETE FROM TMP_BASF_PRODUCTSTOCK")
        Executar("DELETE FROM TBL_HISTORICO_ERROS")
        Executar("INSERT INTO TBL_HISTORICO_ERROS (CD_ID, DS_ERRO) VALUES (500, 'antes')")
        ' Row 500 exists and the id sequence is pushed to 900, so the closing insert gets 501 only
        ' if something during the ticks reset the sequence to the table's highest id; left alone
        ' it would give 901.
        Executar("SELECT setval(pg_get_serial_sequence('tbl_historico_erros', 'cd_id'), 900)")
        Dim backupsPrimeiroTick, backupsSegundoTick, basfPrimeiroTick As Integer
        Dim bayerRodou As Boolean

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         For Each nome In {"_dataExecucaoAjustes", "_dataExecucaoBackup", "_dataExecucaoBasf", "_dataExecucaoBayer"}
                                             Definir(principal, nome, Now.AddDays(-1))
                                         Next
                                         Definir(principal, "X_AjusteIdentity", True)
                                         Definir(principal, "Nr_Hora_Executar_Ajustes", Now.Hour)
                                         Definir(principal, "Nr_Hora_Executar_Backup", Now.Hour)
                                         Definir(principal, "Nr_Hora_Executar_Integracao_BASF", Now.Hour)
                                         ' Bayer is due an hour later, so this tick must skip it;
                                         ' at 23h the value is 24, an hour Now.Hour never reaches.
                                         Definir(principal, "Nr_Hora_Executar_Integracao_BAYER", Now.Hour + 1)
                                         ' Bayer is left out of the wait because its date is not
                                         ' expected to move.
                                         Tick(principal, "_dataExecucaoAjustes", "_dataExecucaoBackup", "_dataExecucaoBasf")
                                         backupsPrimeiroTick = Directory.GetFiles(PastaBackup).Length
                                         basfPrimeiroTick = CInt(Consultar("SELECT COUNT(*) FROM TMP_BASF_PRODUCTSTOCK WHERE NR_ESTOQUE IN (6, 3)"))
                                         ' Emptying the table means any second BASF run would
                                         ' leave rows, which the final count of 0 rules out.
                                         Executar("DELETE FROM TMP_BASF_PRODUCTSTOCK")
                                         Tick(principal)
                                         ' Tick is given no dates here and so returns at once; the
                                         ' half-second sleep gives a wrongly started job time to
                                         ' write a second backup file.
                                         Thread.Sleep(500)
                                         backupsSegundoTick = Directory.GetFiles(PastaBackup).Length
                                         bayerRodou = CDate(Campo(principal, "_dataExecucaoBayer")).Date = Today
                                     End Sub)

        Executar("INSERT INTO TBL_HISTORICO_ERROS (DS_ERRO) VALUES ('depois')")
        Assert.Equal(501, CInt(Consultar("SELECT CD_ID FROM TBL_HISTORICO_ERROS WHERE DS_ERRO = 'depois'")))
        Assert.Equal(1, backupsPrimeiroTick)
        Assert.Equal(1, backupsSegundoTick)
        Assert.Equal(0, CInt(Consultar("SELECT COUNT(*) FROM TMP_BASF_PRODUCTSTOCK")))
        Assert.Equal(2, basfPrimeiroTick)
        Assert.False(bayerRodou)
        ' Single throws unless exactly one backup file exists, and restoring that file must give
        ' both stock rows back.
        Assert.Equal("2", Restaurar(Directory.GetFiles(PastaBackup).Single(), "SELECT COUNT(*) FROM TBL_MATERIAIS_ESTOQUE"))
    End Sub

    ''' <summary>Restores a backup into a new empty database and answers a query there.</summary>
    Private Shared Function Restaurar(arquivo As String, consulta As String) As String
        Executar("DROP DATABASE IF EXISTS nserverapp_restauro")
        ' A fresh database each time, so the count read back comes only from the restored file.
        Executar("CREATE DATABASE nserverapp_restauro")
        Dim psql = Function(argumentos As String)
                       ' -q silences notices and -At prints unaligned rows without headers, so a
                       ' count comes back as bare text such as 2.
                       Dim info As New ProcessStartInfo("psql", "-h " & Servidor & " -U " & Usuario & " -d nserverapp_restauro -q -At " & argumentos) With {
                           .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
                       info.EnvironmentVariables("PGPASSWORD") = Senha
                       info.EnvironmentVariables("LC_ALL") = "C"
                       Using processo = Process.Start(info)
                           Dim saida = processo.StandardOutput.ReadToEnd()
                           processo.WaitForExit()
                           Return saida.Trim()
                       End Using
                   End Function
        psql("-f """ & arquivo & """")
        Return psql("-c """ & consulta & """")
    End Function

    ''' <summary>
    ''' Bayer due this hour writes yesterday's sales and the current stock as two
    ''' semicolon-separated files in the configured folder.
    ''' </summary>
    <Fact>
    Public Sub BayerNaHora_GravaAsVendasDeOntemEOEstoqueParaAAccera()
        Dim pasta = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "accera")
        If Directory.Exists(pasta) Then Directory.Delete(pasta, True)
        Directory.CreateDirectory(pasta)
        Executar("DELETE FROM TBL_CONFIGURACOES_PADRAO_SISTEMA")
        Executar("INSERT INTO TBL_CONFIGURACOES_PADRAO_SISTEMA (DS_DIRETORIO_INTEGRACAO_ACCERA) VALUES ('" & pasta & "')")
        Executar("DELETE FROM TBL_MATERIAIS_ESTOQUE")
        Executar("INSERT INTO TBL_MATERIAIS_ESTOQUE (CD_EMPRESA, CD_FILIAL, CD_MATERIAL, NR_ESTOQUE_DISPONIVEL) VALUES (1, 1, 7, 6)")
        Executar("DELETE FROM TBL_NOTAS_FATURAMENTO")
        Executar("DELETE FROM TBL_NOTAS_FATURAMENTO_ITENS")
        ' Invoice 20 is dated yesterday at 10:00 and invoice 21 today, so only 20, with its 4.5
        ' units of material 7, belongs in the sales file.
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO (CD_LANCAMENTO, CD_EMPRESA, CD_FILIAL, DT_EMISSAO) VALUES (20, 1, 1, '" & Format(Today.AddDays(-1), "yyyy-MM-dd") & " 10:00'), (21, 1, 1, '" & Format(Today, "yyyy-MM-dd") & "')")
        Executar("INSERT INTO TBL_NOTAS_FATURAMENTO_ITENS (CD_ID, CD_LANCAMENTO, CD_MATERIAL, NR_QUANTIDADE) VALUES (1, 20, 7, 4.5), (2, 21, 7, 1)")

        Call New Dialogos().Executar(Sub()
                                         Dim principal = PorTrasDaLicenca()
                                         Definir(principal, "_dataExecucaoBayer", Now.AddDays(-1))
                                         For Each hora In {"Nr_Hora_Executar_Backup", "Nr_Hora_Executar_Integracao_BASF"}
                                             ' Hour 24 never matches Now.Hour, which runs from 0
                                             ' to 23, so backup and BASF stay idle.
                                             Definir(principal, hora, 24)
                                         Next
                                         Definir(principal, "Nr_Hora_Executar_Integracao_BAYER", Now.Hour)
                                         Tick(principal, "_dataExecucaoBayer")
                                     End Sub)

        Dim dia = Format(Today.AddDays(-1), "yyyyMMdd")
        Assert.Equal({"NOTA;FILIAL;DATA;MATERIAL;QUANTIDADE", "20;1;" & Format(Today.AddDays(-1), "yyyy-MM-dd") & ";7;4.5"}, File.ReadAllLines(Path.Combine(pasta, "SELLOUT_" & dia & ".csv")))
        Assert.Equal({"FILIAL;MATERIAL;QUANTIDADE", "1;7;6"}, File.ReadAllLines(Path.Combine(pasta, "ESTOQUE_" & dia & ".csv")))
    End Sub

End Class
