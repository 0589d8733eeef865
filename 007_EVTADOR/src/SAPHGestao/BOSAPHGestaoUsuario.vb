' Rebuilds a user's management assignments from the person linked to that user, inside one
' production-database transaction. It deletes the user's existing city, region and service rows by
' filter, then saves one region row per region and one service row per service of that person,
' committing only if every step succeeds.
Namespace SAPHGestao
Public Class BOSAPHGestaoUsuario
    Private _usuario As BOUsuario

    Public Sub New(usuario As BOUsuario)
        _usuario = usuario
    End Sub

    ''' <summary>
    ''' Requires a user with a linked person code; otherwise it throws before any transaction is
    ''' opened.
    ''' </summary>
    Public Sub CopiaConfiguracaoPessoa()
        If _usuario IsNot Nothing AndAlso _usuario.CodPessoa.HasValue Then
            Dim trans As Object = Nothing
            Try
                ' All deletes and inserts share this transaction, so a failure midway leaves the
                ' old assignments in place after rollback.
                trans = DBControl.CriaTransacao(eDatabases.Producao)
                BOSAPHGestaoUsuarioCidade.Remove(New FiltroSAPHGestaoUsuarioCidade With {
                                            .CodUsuario = If(_usuario.CodUsuario, 0)
                                        }, trans)

                BOSAPHGestaoUsuarioRegiao.Remove(New FiltroSAPHGestaoUsuarioRegiao With {
                                            .CodUsuario = If(_usuario.CodUsuario, 0)
                                        }, trans)

                BOSAPHGestaoUsuarioServico.Remove(New FiltroSAPHGestaoUsuarioServico With {
                                            .CodUsuario = If(_usuario.CodUsuario, 0)
                                        }, trans)


                ' City rows are cleared above but none are recreated here; only regions and
                ' services are copied.
                For Each _pessoaRegiao In BOPessoaRegiao.CarregaArray(New FiltroPessoaRegiao With {
                                                                      .CodPessoa = _usuario.CodPessoa}, , trans)
                    Call New BOSAPHGestaoUsuarioRegiao With {
                        .CodRegiao = _pessoaRegiao.CodRegiao,
                        .CodUsuario = _usuario.CodUsuario
                    }.Salva(trans)
                Next

                For Each _pessoaServico In BOPessoaServico.CarregaArray(New FiltroPessoaServico With {
                                                                        .CodPessoa = _usuario.CodPessoa}, , trans)
                    Call New BOSAPHGestaoUsuarioServico With {
                        .CodServico = _pessoaServico.CodServico,
                        .CodUsuario = _usuario.CodUsuario
                    }.Salva(trans)
                Next
                DBControl.FinalizaTransacao(trans, True)
            Catch ex As Exception
                ' The transaction is still Nothing if CriaTransacao itself failed, so rollback
                ' runs only when one was opened.
                If trans IsNot Nothing Then
                    DBControl.FinalizaTransacao(trans, False)
                End If
                Throw ex
            End Try
        Else
            Throw New ApplicationException("Não há uma pessoa vinculada a este usuário.")
        End If
    End Sub
End Class
End Namespace
