' Holds one row of a checklist item query: the item's name, value, rule, comment and conformity,
' plus codes for the answering user, the team and the vehicle, from which it derives display
' values such as a status image, a person name, a team name and a plate. CarregaList gets the rows
' from DBChecklistItemConsulta. It then loads every referenced user in one query and their persons
' in a second, and attaches them to the rows so NomePessoa and Funcao need no lookup per row. Team
' and vehicle are loaded lazily on first read and kept in private fields. The shared
' ControladorImg must be assigned before Imagem is read.
Imports EVTADOR.DBGenericas

Namespace Checklist
    Public Class BOChecklistItemConsulta
        Private _Equipe As BOEquipe, _Veiculo As BOVeiculo
        ''' <summary>
        ''' Shared by all instances and dereferenced by Imagem without a check, so it has to be set
        ''' once before any row's Imagem is read.
        ''' </summary>
        Public Shared ControladorImg As IControladorImagem

        Public ReadOnly Property Imagem As Object
            Get
                ' Conforme Nothing counts as conforming; False with an action code gives the
                ' solved image; False without one gives the non-conforming image.
                If Conforme.GetValueOrDefault(True) Then
                    Return ControladorImg.ImagemConforme
                ElseIf CodChecklistAcao.HasValue Then
                    Return ControladorImg.ImagemSolucionado
                Else
                    Return ControladorImg.ImagemNaoConforme
                End If
            End Get
        End Property

        Property NomeItem As String
        Property Valor As String

        Property Regra As String

        Public ReadOnly Property NomePessoa As String
            Get
                ' Falls back from person name to user login to a label built from the code; for
                ' example, CodUsuario 42 whose user was not attached by CarregaList yields
                ' "Usuário 42".
                If Pessoa IsNot Nothing Then
                    Return Pessoa.Nome
                ElseIf Usuario IsNot Nothing Then
                    Return Usuario.Login
                ElseIf CodUsuario.HasValue Then
                    Return $"Usuário {CodUsuario}"
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property Funcao As String
            Get
                If _Pessoa IsNot Nothing Then
                    ' Yields Nothing rather than an empty string when the person has no
                    ' professional function.
                    Return _Pessoa.FuncaoProfissional?.Nome
                End If
                Return String.Empty
            End Get
        End Property

        Property Pessoa As BOPessoa
        Property Usuario As BOUsuario
        Property Datahora As Date

        Public ReadOnly Property NomeEquipe As String
            Get
                If Equipe IsNot Nothing Then
                    Return Equipe.Nome
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property Equipe As BOEquipe
            Get
                ' Loads on first read and keeps the object; a later change to CodEquipe does not
                ' reload it because _Equipe is no longer Nothing.
                If CodEquipe.HasValue And _Equipe Is Nothing Then
                    _Equipe = New BOEquipe
                    _Equipe.Carrega(CodEquipe.Value, Nothing)
                End If
                Return _Equipe
            End Get
        End Property

        Public ReadOnly Property Veiculo As BOVeiculo
            Get
                ' Same caching as Equipe: loaded once from CodVeiculo, not reloaded if the code
                ' changes afterwards.
                If CodVeiculo.HasValue And _Veiculo Is Nothing Then
                    _Veiculo = New BOVeiculo
                    _Veiculo.Carrega(CodVeiculo.Value, Nothing)
                End If
                Return _Veiculo
            End Get
        End Property

        Public ReadOnly Property PlacaVeiculo As String
            Get
                If Veiculo IsNot Nothing Then
                    Return Veiculo.Placa
                End If
                Return String.Empty
            End Get
        End Property

        Property Comentario As String

        Property Conforme As Boolean?

        Property CodCheckListResposta As Integer

        Property CodChecklistAcao As Integer?

        Public ReadOnly Property Solucao As BOChecklistAcao
            Get
                Dim ret As BOChecklistAcao = Nothing

                ' Not cached: every read creates a new BOChecklistAcao and loads it from the
                ' database again.
                If CodChecklistAcao.HasValue Then
                    ret = New BOChecklistAcao
                    ret.Carrega(CodChecklistAcao.Value, Nothing)
                End If

                Return ret
            End Get
        End Property

        Property CodUsuario As Integer?
        Property CodEquipe As Integer?
        Property CodVeiculo As Integer?

        Public Interface IControladorImagem
            ReadOnly Property ImagemConforme As Object
            ReadOnly Property ImagemSolucionado As Object
            ReadOnly Property ImagemNaoConforme As Object
        End Interface

        Public Shared Function CarregaList(CodUsuario As Integer, TipoPermissao As eChecklistTipoPermissao, filtro As FiltroChecklistItemConsulta, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing) As List(Of BOChecklistItemConsulta)

            ' Rows arrive with only the codes filled; Usuario and Pessoa are attached below.
            Dim ret As List(Of BOChecklistItemConsulta) = DBChecklistItemConsulta.CarregaList(CodUsuario, TipoPermissao, filtro, nMaxReg, Trans)

            'Consultar dados do usuário
            Dim ListaCodUsuarios = (From x In ret
                                    Where x.CodUsuario.HasValue
                                    Select x.CodUsuario.Value).Distinct.ToList
            ' The codes are made distinct so each user is requested once; with no user codes at
            ' all, no query runs and every row keeps Usuario and Pessoa as Nothing.
            If ListaCodUsuarios.Count > 0 Then

                ' All users are fetched in a single call by code list, explicitly from the
                ' eDatabases.Producao database.
                Dim ListaUsuarios = BOUsuario.CarregaArray(New FiltroUsuario With
                {
                    .ListaCodUsuario = ListaCodUsuarios
                }, 0, Nothing, eDatabases.Producao).ToList

                Dim ListaCodPessoa = (From x In ListaUsuarios
                                      Where x.CodPessoa.HasValue
                                      Select x.CodPessoa.Value).ToList

                Dim ListaPessoa As New List(Of BOPessoa)
                ' Skips the person query when none of the loaded users has a person code.
                If ListaCodPessoa.Count > 0 Then
                    ListaPessoa = BOPessoa.CarregaArray(New FiltroPessoa With
                    {
                        .ListaCodPessoa = ListaCodPessoa
                    }, 0, Nothing).ToList
                End If

                ' Matching is done in memory; a row whose user was not returned keeps Usuario
                ' Nothing, so NomePessoa shows the code-based label.
                For Each item In ret

                    If item.CodUsuario IsNot Nothing Then
                        item.Usuario = ListaUsuarios.FirstOrDefault(Function(x) x.CodUsuario = item.CodUsuario)
                        If item.Usuario IsNot Nothing Then
                            If item.Usuario.CodPessoa.HasValue Then
                                item.Pessoa = ListaPessoa.FirstOrDefault(Function(x) x.CodPessoa = item.Usuario.CodPessoa)
                            End If
                        End If
                    End If
                Next
            End If

            Return ret
        End Function

    End Class
End Namespace
