#Region "Imports"

Imports System.Text
Imports System.Security.Cryptography

#End Region

''' <summary>
''' Objetivo  : classe para implementar algoritmos de criptografia e descriptografia
''' </summary>
Public Class Cryptografia

#Region "Campos Privados"

    Private myKey As String
    Private myKeyHash As String

    Private des As New TripleDESCryptoServiceProvider
    Private hashmd5 As New MD5CryptoServiceProvider
#End Region

#Region " C O N S T R U T O R E S "
    Sub New()
        ' chaves utilizadas para a criptografia
        ' estes valores NÃO devem ser modificados por aqui.
        myKey = "CHAVE_CRIPTOGRAFIA"
        myKeyHash = "CHAVE_HASH"

    End Sub
#End Region

#Region " M E T O D O S "

    ''' <summary>
    ''' Método Publico utilizado para Cifrar ou Decifrar um texto
    ''' </summary>
    ''' <param name="texto">Texto puro para cifrar ou cifrado para decifrar</param>
    ''' <param name="Operacao">Um valor a informar se é para cifrar ou decifrar o texto passado</param>
    ''' <remarks>Se Operacao = TRUE então cifra , senão decifra</remarks>
    Public Function clsCrypto(ByVal texto As String, ByVal Operacao As Boolean) As String
        If Operacao Then
            Return Cifra(texto)
        Else
            Return DeCifra(texto)
        End If
    End Function

    ''' <summary>
    ''' Método Publico para cifrar um valor e retornar o resultado cifrado
    ''' </summary>
    ''' <param name="texto">O texto a cifrar com a md5 Hash</param>
    ''' <remarks>Texto cifrado MD5</remarks>
    Public Function clsCryptHash(ByVal texto As String)
        Return CifraHash(texto)
    End Function
#End Region

#Region "Metodos Privados"

    ''' <summary>
    ''' Método de criptografipa dos dados
    ''' </summary>
    ''' <param name="texto">Texto cifrado a Decifrar</param>
    ''' <returns>Texto Decifrado</returns>
    ''' <remarks>
    ''' Objetivo: Este metodo realiza a operação inversa ao codigo de cifragem
    '''         , convertendo a cadeia de caracteres num de vetor padrão ASCII, colocando-o em 
    '''         formato BytesBlockMode numa sequencia Base64 o qual irá conter o dado decifrado/convertido.
    '''         Para a chave de criptografia, novamente é utilizando o formato MD5.
    ''' </remarks>
    Private Function DeCifra(ByVal texto As String) As String
        Try
            ' chave para criptografia
            des.Key = hashmd5.ComputeHash(Encoding.ASCII.GetBytes(myKey))
            des.Mode = CipherMode.ECB
            Dim desencrypta As ICryptoTransform = des.CreateDecryptor
            ' decifrando 
            Dim buff() As Byte = Convert.FromBase64String(texto)
            ' retornando 
            Return Encoding.ASCII.GetString(desencrypta.TransformFinalBlock(buff, 0, buff.Length))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Método de criptografia dos dados
    ''' </summary>
    ''' <param name="texto">Texto Puro </param>
    ''' <returns>Texto criptografado</returns>
    Private Function Cifra(ByVal texto As String) As String
        Try
            ' Chave da encriptação
            des.Key = hashmd5.ComputeHash(Encoding.ASCII.GetBytes(myKey))
            des.Mode = CipherMode.ECB
            Dim encrypta As ICryptoTransform = des.CreateEncryptor
            ' ASCII
            Dim encoder As New System.Text.ASCIIEncoding
            Dim buff() As Byte = Encoding.ASCII.GetBytes(texto)
            ' Encriptando 
            Return Convert.ToBase64String(encrypta.TransformFinalBlock(buff, 0, buff.Length))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Método da criptografia MD5
    ''' </summary>
    ''' <param name="texto">texto para cifrar</param>
    ''' <remarks>este método utiliza um conjunto de acemções para criptografar com o MD5</remarks>
    Private Function CifraHash(ByVal texto As String) As String
        Try
            Dim encrypta As ICryptoTransform
            ' Chave da encriptação
            des.Key = hashmd5.ComputeHash(Encoding.ASCII.GetBytes(myKeyHash))
            des.Mode = CipherMode.ECB
            encrypta = des.CreateEncryptor
            ' ASCII
            Dim encoder As New System.Text.ASCIIEncoding
            Dim buff() As Byte = Encoding.ASCII.GetBytes(texto)
            'Encriptando 
            Return CStr(GetString(hashmd5.ComputeHash(Encoding.ASCII.GetBytes(Convert.ToBase64String(encrypta.TransformFinalBlock(buff, 0, buff.Length))))))
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Rotina de retorno de conversão de dados criptografados
    ''' </summary>
    ''' <param name="bytes">Variavel com conjunto de bites gerados por conversão de dados criptografados</param>
    ''' <remarks>
    ''' ______________________________________________________________________________
    ''' Nome: GetString
    ''' Objetivo: Retornar uma string convertida contendo o Bytes ja criptografado na forma de MD5Hash.
    ''' ______________________________________________________________________________
    ''' </remarks>
    Private Function GetString(ByVal bytes() As Byte)
        Return String.Join("", (From b In bytes Select b.ToString("X2")))
    End Function
#End Region

End Class
