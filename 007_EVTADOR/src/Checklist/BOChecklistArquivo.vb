' Models a file attached to a checklist answer: its bytes, name, type and timestamp, with loading,
' listing, saving and removal passed on to DBChecklistArquivo. The owning answer is reached
' through a cached BOChecklistResposta that is reloaded whenever the stored answer code changes.
' SalvaConteudo ties these pieces together in one transaction. It stores new content, walks from
' the file to its answer, then its evaluation group, then its evaluation, and marks that
' evaluation free of pendencies once none of its files still lacks content.
Imports TeldeRex
Namespace Checklist
Public Class BOChecklistArquivo

    Protected Friend _CodChecklistArquivo As Integer?
    Protected Friend _CodChecklistResposta As Integer?
    ''' <summary>
    ''' Cache behind ChecklistResposta; it may hold an answer for a different code until the
    ''' property next runs, and ZeraObjeto drops it.
    ''' </summary>
    Protected Friend _refCodChecklistResposta As BOChecklistResposta
    Protected Friend _Conteudo() As Byte
    Protected Friend _Nome As String
    Protected Friend _Tipo As Integer?
    Protected Friend _Tstamp As Integer?

    Public Property CodChecklistArquivo() As Integer?
        Get
            Return Me._CodChecklistArquivo
        End Get
        Set(value As Integer?)
            Me._CodChecklistArquivo = value
        End Set
    End Property

    Public Property CodChecklistResposta() As Integer?
        Get
            Return Me._CodChecklistResposta
        End Get
        Set(value As Integer?)
            Me._CodChecklistResposta = value
        End Set
    End Property

    ''' <summary>
    ''' Loads the answer lazily and reuses the cached object only while its code matches
    ''' _CodChecklistResposta; any mismatch or missing value marks it for refresh.
    ''' </summary>
    Public ReadOnly Property ChecklistResposta() As BOChecklistResposta
        Get
            Dim bNovo As Boolean = False
            If Me._refCodChecklistResposta Is Nothing Then
                Me._refCodChecklistResposta = New BOChecklistResposta
                bNovo = True
            End If

            ' A cache exists but no answer code is set, so the cached object cannot be trusted.
            If (Not bNovo) And (Not Me._CodChecklistResposta.HasValue) Then
                bNovo = True
            End If

            ' The cached answer was never loaded or saved, so its code cannot be compared.
            If (Not bNovo) And (Not Me._refCodChecklistResposta.CodChecklistResposta.HasValue) Then
                bNovo = True
            End If

            If (Not bNovo) Then
                ' Reached only when both codes have values, so both .Value reads succeed.
                If Me._refCodChecklistResposta.CodChecklistResposta.Value <> Me._CodChecklistResposta.Value Then
                    bNovo = True
                End If
            End If

            ' Example: the cache holds answer 3 and _CodChecklistResposta is 5, so the same
            ' instance is reloaded with Carrega(5). With no code set, a blank answer is returned
            ' instead.
            If bNovo Then
                If Not Me._CodChecklistResposta.HasValue Then
                    Me._refCodChecklistResposta = New BOChecklistResposta
                Else
                    Me._refCodChecklistResposta.Carrega(Me._CodChecklistResposta.Value)
                End If
            End If

            Return Me._refCodChecklistResposta
        End Get
    End Property

    Public Property Conteudo() As Byte()
        Get
            Return Me._Conteudo
        End Get
        Set(value As Byte())
            Me._Conteudo = value
        End Set
    End Property

    Public Property Nome() As String
        Get
            Return Me._Nome
        End Get
        Set(value As String)
            ' A null value gives a null length, which the If treats as false, so Nothing is
            ' accepted; 151 characters or more throws.
            If value?.Length > 150 Then
                Throw New ApplicationException(String.Format("{0} só pode aceitar valores de até 150 caracteres. O valor '{1}' não é válido.", ML.Valor("frmChecklistArquivosColNome"), value))
            End If
            Me._Nome = value
        End Set
    End Property

    Public Property Tipo() As Integer?
        Get
            Return Me._Tipo
        End Get
        Set(value As Integer?)
            Me._Tipo = value
        End Set
    End Property

    Public Property Tstamp() As Integer?
        Get
            Return Me._Tstamp
        End Get
        Set(value As Integer?)
            Me._Tstamp = value
        End Set
    End Property


    ''' <summary>
    ''' Returns every field to its unset state; Nome becomes an empty string rather than Nothing,
    ''' and the cached answer is dropped.
    ''' </summary>
    Protected Sub ZeraObjeto()
        Me._CodChecklistArquivo = New Integer?
        Me._CodChecklistResposta = New Integer?
        Me._Conteudo = Nothing
        Me._Nome = String.Empty
        Me._Tipo = New Integer?
        Me._refCodChecklistResposta = Nothing
        Me._Tstamp = New Integer?
    End Sub

    Public Function Carrega(CodChecklistArquivo As Integer, Optional Trans As Object = Nothing) As Boolean
        Return DBChecklistArquivo.Carrega(Me, CodChecklistArquivo, Trans)
    End Function

    Public Function CarregaAK1(ByVal CodChecklistResposta As Integer, ByVal Nome As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBChecklistArquivo.CarregaAK1(Me, CodChecklistResposta, Nome, Trans)
    End Function

    ''' <summary>
    ''' Same query as the exception variant, with no exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroChecklistArquivo, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistArquivo.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroChecklistArquivo, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBChecklistArquivo.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' SalvaConteudo passes False for CarregarConteudo because it only counts the matching rows.
    ''' </summary>
    Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistArquivo, Optional CarregarConteudo As Boolean = True, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOChecklistArquivo()
        Return DBChecklistArquivo.CarregaArray(Filtro, CarregarConteudo, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Conteudo is not required, so a file record can be saved without content and filled in later
    ''' through SalvaConteudo.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Not Me._CodChecklistResposta.HasValue Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistArquivosColCodChecklistResposta")))
        End If
        If String.IsNullOrWhiteSpace(Me._Nome) Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistArquivosColNome")))
        End If
        If Not Me._Tipo.HasValue Then
            Throw New ApplicationException(String.Format("{0}: Campo obrigatório não preenchido.", ML.Valor("frmChecklistArquivosColTipo")))
        End If
        DBChecklistArquivo.Salva(Me, Trans)
    End Sub

    ''' <summary>
    ''' Both the key and Tstamp must be set, meaning the object came from a load or an earlier save.
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Not Me._CodChecklistArquivo.HasValue Then
            Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_ARQUIVOSSingular")))
        End If
        If Not Me._Tstamp.HasValue Then
            Throw New ApplicationException(String.Format("Este {0} ainda não foi salvo no banco de dados para poder ser removido.", ML.Valor("TabCHECKLIST_ARQUIVOSSingular")))
        End If
        DBChecklistArquivo.Remove(Me, Trans)
    End Sub

    ''' <summary>
    ''' Every read and write below shares one transaction on the CHK database. Any failure,
    ''' including a missing file or dependency, rolls all of it back and is rethrown wrapped in a
    ''' single message.
    ''' </summary>
    Public Shared Sub SalvaConteudo(codChecklistArquivo As Integer, ByVal conteudo() As Byte)
        Dim trans As Object = Nothing

        Try
            trans = DBControl.CriaTransacao(eDatabases.CHK)

            Dim checklistArquivo As New BOChecklistArquivo
            If Not checklistArquivo.Carrega(codChecklistArquivo, trans) Then
                Throw New ApplicationException(String.Format("Arquivo cod {0} não encontrado.", codChecklistArquivo.ToString))
            End If

            checklistArquivo.Conteudo = conteudo
            ' Salva fails if CodChecklistResposta is empty, so the .Value read below only runs
            ' when the answer code is present.
            checklistArquivo.Salva(trans)

            Dim checklistResposta As New BOChecklistResposta()
            Dim checklistAvaliacaoGrupo As New BOChecklistAvaliacaoGrupo()
            If Not checklistResposta.Carrega(checklistArquivo.CodChecklistResposta.Value, trans) Then
                Throw New ApplicationException("Problemas ao carregar as dependências (resposta) do arquivo do checklist.")
            End If
            ' The evaluation group is loaded only to get the evaluation code used in the
            ' pending-file query.
            If Not checklistAvaliacaoGrupo.Carrega(checklistResposta.CodChecklistAvaliacaoGrupo.Value, trans) Then
                Throw New ApplicationException("Problemas ao carregar as dependências (grupo avaliação) do arquivo do checklist.")
            End If

            'apenas o ultimo arquivo que possuia o conteudo em branco que foi salvo irá deixar de ser pendencia e 
            'permitira que a avaliaçao seja finalizada
            If CarregaArray(New FiltroChecklistArquivo With {.ConteudoNull = True, .CodChecklistAvaliacao = checklistAvaliacaoGrupo.CodChecklistAvaliacao}, False, 0, trans).Count = 0 Then
                Dim avaliacao As New BOChecklistAvaliacao
                If Not avaliacao.Carrega(checklistAvaliacaoGrupo.CodChecklistAvaliacao.Value, trans) Then
                    Throw New ApplicationException("Problemas ao carregar a avaliação do arquivo do checklist.")
                End If

                avaliacao.SemPendencias = True
                avaliacao.Salva(trans)
            End If

            ' Commits the file content and, if it was set, the evaluation's SemPendencias flag
            ' together.
            DBControl.FinalizaTransacao(trans, True)
        Catch ex As Exception
            ' Rolls back the content as well, so the file stays pending if the evaluation could
            ' not be updated.
            DBControl.FinalizaTransacao(trans, False)
            Throw New ApplicationException("Não foi possível salvar o conteúdo do arquivo do checklist.", ex)
        End Try
    End Sub

End Class
End Namespace
