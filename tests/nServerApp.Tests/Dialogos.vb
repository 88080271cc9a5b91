Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' Runs a piece of the program on the tests' UI thread (one for all tests, as the program has one)
''' and answers every dialog it opens: each modal form is recorded as "title: message" (the message
''' of a message box) and closed, or given to the answer registered for its title.
''' </summary>
Public Class Dialogos

    ''' <summary>
    ''' Hidden control created on the UI thread. Its handle is what BeginInvoke uses to post work to
    ''' that thread from any test.
    ''' </summary>
    Private Shared _interface As Control

    Public ReadOnly Property Titulos As New List(Of String)
    Public ReadOnly Property Respostas As New Dictionary(Of String, Action(Of Form))
    ''' <summary>
    ''' Forms already recorded. A dialog still open at the next 200 ms tick is then neither listed
    ''' nor answered a second time.
    ''' </summary>
    Private ReadOnly _vistos As New HashSet(Of Form)

    Private Shared Sub IniciarInterface()
        ' Every shown caller belongs to the Programa collection, which xUnit runs one test at a
        ' time, so this check runs without a lock.
        If _interface IsNot Nothing Then Return
        Dim pronta As New ManualResetEvent(False)
        Dim thread As New Thread(Sub()
                                     _interface = New Control()
                                     _interface.CreateControl()
                                     pronta.Set()
                                     ' Application.Run returns if the code under test ends the
                                     ' loop, for example with Application.Exit. Running it again
                                     ' keeps the thread serving later tests.
                                     Do
                                         Application.Run()
                                     Loop
                                 End Sub) With {.IsBackground = True}
        ' Windows Forms controls and COM objects such as ADODB need a single-threaded apartment.
        thread.SetApartmentState(ApartmentState.STA)
        thread.Start()
        ' Blocks until the control has a handle, so BeginInvoke can be called on it.
        pronta.WaitOne()
    End Sub

    Public Sub Executar(acao As Action)
        IniciarInterface()
        Dim falha As Exception = Nothing
        Dim feito As New ManualResetEvent(False)
        _interface.BeginInvoke(New Action(Sub()
                                              ' A Windows Forms timer keeps ticking inside the
                                              ' nested message loop of a modal dialog. Responder
                                              ' therefore runs while acao is blocked in ShowDialog
                                              ' or MsgBox.
                                              Dim timer As New System.Windows.Forms.Timer With {.Interval = 200}
                                              AddHandler timer.Tick, Sub() Responder()
                                              timer.Start()
                                              Try
                                                  acao()
                                              Catch ex As Exception
                                                  ' Kept and rethrown on the test thread, because an
                                                  ' exception left on the UI thread would not fail the
                                                  ' test.
                                                  falha = ex
                                              Finally
                                                  timer.Dispose()
                                                  Descartar()
                                                  feito.Set()
                                              End Try
                                          End Sub))
        feito.WaitOne()
        ' Wrapped so that the original exception, with its UI-thread stack, stays as the inner
        ' exception.
        If falha IsNot Nothing Then Throw New Exception(falha.Message, falha)
    End Sub

    ''' <summary>Disposes the forms the run left, default instances included, so the next test starts anew.</summary>
    Private Shared Sub Descartar()
        ' Copied to a list first, because disposing a form removes it from OpenForms during the
        ' loop.
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            form.Dispose()
        Next
        Dim formularios = Global.nServerApp.My.MyProject.Forms
        For Each padrao In formularios.GetType().GetProperties().Where(Function(p) GetType(Form).IsAssignableFrom(p.PropertyType))
            ' Setting a default instance to Nothing drops it, so the next access to that form
            ' creates a new one.
            padrao.SetValue(formularios, Nothing)
        Next
    End Sub

    Public Function Contem(trecho As String) As Boolean
        Return Titulos.Any(Function(titulo) titulo.Contains(trecho))
    End Function

    Private Sub Responder()
        For Each form In Application.OpenForms.Cast(Of Form)().ToList()
            If form.Modal AndAlso _vistos.Add(form) Then
                Dim mensagem = form.GetType().GetField("msgbox_text", BindingFlags.Instance Or BindingFlags.NonPublic)
                ' msgbox_text is a non-public field read by reflection; forms without it are
                ' recorded by their title alone.
                Titulos.Add(form.Text & If(mensagem Is Nothing, "", ": " & CStr(mensagem.GetValue(form))))
                Dim resposta As Action(Of Form) = Nothing
                If Respostas.TryGetValue(form.Text, resposta) Then
                    ' BeginInvoke runs the answer after this tick returns. The answer then runs
                    ' inside the dialog's own loop, not inside the handler that walks OpenForms.
                    form.BeginInvoke(resposta, form)
                Else
                    form.BeginInvoke(New Action(AddressOf form.Close))
                End If
            End If
        Next
    End Sub

End Class
