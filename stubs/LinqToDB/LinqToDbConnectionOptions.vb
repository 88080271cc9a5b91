' Stand-in for the linq2db 3.x configuration API (LinqToDB.Configuration), which NuGet here no longer
' serves: only the builder members the program calls. It carries the connection string that
' Mivorio.Empresarial.BD.BancoContexto opens through ADODB.
Namespace LinqToDB.Configuration

    Public Class LinqToDbConnectionOptions
        Public ReadOnly Property ProviderName As String
        Public ReadOnly Property ConnectionString As String

        Public Sub New(providerName As String, connectionString As String)
            Me.ProviderName = providerName
            Me.ConnectionString = connectionString
        End Sub
    End Class

    Public Class LinqToDbConnectionOptionsBuilder
        Private _providerName As String
        Private _connectionString As String

        Public Function UseSqlServer(connectionString As String) As LinqToDbConnectionOptionsBuilder
            _providerName = "SqlServer"
            _connectionString = connectionString
            Return Me
        End Function

        Public Function Build() As LinqToDbConnectionOptions
            Return New LinqToDbConnectionOptions(_providerName, _connectionString)
        End Function
    End Class

End Namespace
