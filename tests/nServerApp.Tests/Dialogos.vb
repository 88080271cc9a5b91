Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a piece of the program on a UI thread of its own and answers every dialog it opens:
''' each form other than the ones the test made is recorded by its title and closed.
''' </summary>
Public Class Dialogos

    Public ReadOnly Property Titulos As New List(Of String)

    Public Sub Executar(acao As Action, ParamArray formsDoTeste As Form())
        Dim falha As Exception = Nothing
        Dim thread As New Thread(Sub()
                                     Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
                                     AddHandler timer.Tick, Sub() FecharDialogos()
                                     timer.Start()
                                     Try
                                         acao()
                                     Catch ex As Exception
                                         falha = ex
                                     Finally
                                         timer.Stop()
                                     End Try
                                 End Sub)
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        thread.Join()
        If falha IsNot Nothing Then Throw New Exception(falha.Message, falha)
    End Sub

    Private Sub FecharDialogos()
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.Modal Then
                Titulos.Add(form.Text)
                form.Close()
            End If
        Next
    End Sub

End Class
