Imports Ninject

Namespace Mivorio.Empresarial.Negocios

    ''' <summary>The framework's IoC kernel; the program binds the context and the services in it.</summary>
    Public Class IoC

        Public Shared Property Kernel As IKernel

        Public Shared Sub IniciarInstanciasPadroes()
            If Kernel Is Nothing Then
                Kernel = New StandardKernel()
            End If
        End Sub

    End Class

End Namespace
