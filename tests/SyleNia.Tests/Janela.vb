Imports System.Runtime.ExceptionServices
Imports TeldeRex

''' <summary>
''' Runs a test in a real window: its own STA thread with the pt-BR culture, a shown TForm holding the
''' given controls, and a timer that closes (and counts) every message box the controls open.
''' </summary>
Friend Module Janela

    Public Mensagens As Integer

    Public Sub Executa(teste As Action(Of TForm), ParamArray controles As Control())
        If Not ML.Inicializado Then
            Dim arquivo As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName() & ".xml")
            IO.File.WriteAllText(arquivo, "<language><item token=""WAjuda"" valor=""Ajuda""/><item token=""WJanela"" valor=""Janela de teste""/></language>")
            ML.Inicializa(arquivo)
        End If
        Dim erro As ExceptionDispatchInfo = Nothing
        Dim tarefa As New Threading.Thread(
            Sub()
                Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("pt-BR")
                Dim form As New TForm With {.Width = 640, .Height = 480}
                Dim fechaMensagens As New Timer With {.Interval = 20}
                AddHandler fechaMensagens.Tick,
                    Sub()
                        For Each mensagem In Application.OpenForms.Cast(Of Form)().Where(Function(f) f IsNot form).ToList()
                            Mensagens += 1
                            mensagem.Close()
                        Next
                    End Sub
                Try
                    form.Controls.AddRange(controles)
                    form.Show()
                    Application.DoEvents()
                    fechaMensagens.Start()
                    teste(form)
                Catch ex As Exception
                    erro = ExceptionDispatchInfo.Capture(ex)
                Finally
                    form.Dispose()
                    fechaMensagens.Dispose()
                End Try
            End Sub)
        tarefa.SetApartmentState(Threading.ApartmentState.STA)
        tarefa.Start()
        tarefa.Join()
        If erro IsNot Nothing Then erro.Throw()
    End Sub

    ''' <summary>Pumps the window's messages until the condition holds or a second passes.</summary>
    Public Function Espera(condicao As Func(Of Boolean)) As Boolean
        Dim limite As Date = Now.AddSeconds(1)
        While Not condicao() AndAlso Now < limite
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
        Return condicao()
    End Function

End Module
