Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms

''' <summary>
''' The tests' database (made by tests/run with database/create.sh) and the program's connection
''' to it, set up the way the program does it.
''' </summary>
Friend Module BancoTeste

    Public Const Servidor As String = "127.0.0.1"
    Public Const Banco As String = "nserverapp_test"
    Public Const Usuario As String = "nserverapp"
    Public Const Senha As String = "Senha#Teste1"

    Public ReadOnly ArquivoConexao As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "conexao_gerenciador.xml")

    ''' <summary>conexao_gerenciador.xml as the connection dialog writes it, for the connection LOCAL.</summary>
    Public Sub GravarArquivoConexao()
        File.WriteAllText(ArquivoConexao,
            "<?xml version=""1.0"" encoding=""utf-8""?>" & vbCrLf &
            "<config>" & vbCrLf & "<conection_LOCAL>" & vbCrLf &
            "<ip>" & Servidor & "</ip>" & vbCrLf & "<bd>" & Banco & "</bd>" & vbCrLf &
            "<user>" & Usuario & "</user>" & vbCrLf &
            "<password>" & New Cryptografia().clsCrypto(Senha, True) & "</password>" & vbCrLf &
            "</conection_LOCAL>" & vbCrLf & "</config>")
    End Sub

    ''' <summary>Opens ConexaoBd.CnBanco on the tests' database, as the connection dialog's test does.</summary>
    Public Sub Conectar()
        If CnBanco Is Nothing Then CnBanco = New ADODB.Connection
        If CnBanco.State = ADODB.ObjectStateEnum.adStateOpen Then CnBanco.Close()
        CnBanco.CursorLocation = ADODB.CursorLocationEnum.adUseClient
        CnBanco.ConnectionString = "Provider=SQLOLEDB.1;Password = " & Senha & ";Persist Security Info = True; User ID = " & Usuario & " ;Initial Catalog = " & Banco & "; Data Source = " & Servidor
        CnBanco.Open()
    End Sub

    ''' <summary>The first column of the first row.</summary>
    Public Function Consultar(sql As String) As Object
        Conectar()
        Return CnBanco.Execute(sql).Fields(0).Value
    End Function

    ''' <summary>A port on 127.0.0.1 that nothing listens on now, for a stand-in.</summary>
    Public Function PortaLivre() As Integer
        Dim ouvinte As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        ouvinte.Start()
        Dim porta = CType(ouvinte.LocalEndpoint, Net.IPEndPoint).Port
        ouvinte.Stop()
        Return porta
    End Function

    Public Sub Executar(sql As String)
        Conectar()
        CnBanco.Execute(sql)
    End Sub

    ''' <summary>
    ''' The main window behind the licence check (shared/DESIGN.md): the default instance with its
    ''' handles made, connected as Abre_Link does and joined to the framework.
    ''' </summary>
    Public Function PorTrasDaLicenca() As frm_Principal
        Dim principal = Global.nServerApp.My.MyProject.Forms.frm_Principal
        CriarHandles(principal)
        Conectar()
        Chamar(principal, "InjetarDependencias", CnBanco.ConnectionString)
        Chamar(principal, "ResolverDependencias")
        Return principal
    End Function

    Private Sub CriarHandles(controle As Control)
        Dim handle = controle.Handle
        For Each filho As Control In controle.Controls
            CriarHandles(filho)
        Next
    End Sub

    ''' <summary>Calls a member of the program that only the program itself calls.</summary>
    Public Function Chamar(objeto As Object, metodo As String, ParamArray argumentos As Object()) As Object
        Return objeto.GetType().GetMethod(metodo, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(objeto, argumentos)
    End Function

    Public Function Campo(objeto As Object, nome As String) As Object
        Return objeto.GetType().GetField(nome, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(objeto)
    End Function

End Module
