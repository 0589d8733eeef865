' Represents one account record, keyed by CodConta and linked to an appropriation, a patient and a
' client type, and hands itself to the data module DBConta for loading, saving and removal. After
' a successful load, Clona stores a snapshot in _Clone. GeraLog and SalvaLog compare the current
' fields against that snapshot so the operation log lists only what changed. The related objects
' are loaded lazily from their codes and cached in the _ref fields. TrocaTipoCL re-prices every
' item of the account for a new client type inside one transaction, then saves the items and the
' account and commits or rolls back the whole change.
Option Explicit On
Option Strict On

Imports System.Text
Public Class BOConta

#Region "Variáveis internas"
    ''' <summary>
    ''' Database selector exposed through CurrentDB; it starts at DataWarehouse, and within this
    ''' class only that property reads or writes it.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse
    ''' <summary>
    ''' Snapshot of the fields as last loaded, set by Carrega, CarregaAK1 and CarregaArray; GeraLog
    ''' diffs against it, and SalvaLog writes a full log when it is Nothing.
    ''' </summary>
    Protected Friend _Clone As BOConta 'Usado no log.
    Protected Friend _CodApropriacao As Int32?
    ''' <summary>
    ''' Cached related object behind ContaApropriacao; every read compares its code with
    ''' _CodApropriacao, so a stale cache reloads itself.
    ''' </summary>
    Protected Friend _refCodApropriacao As BOContaApropriacao
    Protected Friend _CodCliente As String
    Protected Friend _CodConta As Int32?
    Protected Friend _CodPaciente As Int32?
    Protected Friend _refCodPaciente As BOPaciente
    Protected Friend _CodTipoCl As Int32?
    Protected Friend _refCodTipoCl As BOTipoCliente
    Protected Friend _Nome As String
    Protected Friend _Tstamp As Int32?
#End Region

#Region "Propriedades"
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal value As eDatabases)
            _DefaultDB = value
        End Set
    End Property
    Public Property CodApropriacao() As Int32?
        Get
            Return _CodApropriacao
        End Get
        Set(ByVal Value As Int32?)
            _CodApropriacao = Value

        End Set
    End Property

    Public ReadOnly Property ContaApropriacao() As BOContaApropriacao
        Get
            ' Reloads when there is no cache, no code, a cached object without a code, or a code
            ' mismatch; e.g. _CodApropriacao = 7 with a cache holding 5 calls Carrega(7) on the
            ' same instance. With no code at all it returns a fresh empty object.
            Dim bDeveCarregar As Boolean = False

            If _refCodApropriacao Is Nothing Then
                _refCodApropriacao = New BOContaApropriacao
                bDeveCarregar = True
            End If
            If Not bDeveCarregar And Not _CodApropriacao.HasValue Then
                bDeveCarregar = True
            End If
            If Not bDeveCarregar And Not _refCodApropriacao.CodApropriacao.HasValue Then
                bDeveCarregar = True
            End If
            If Not bDeveCarregar Then
                If _refCodApropriacao.CodApropriacao.Value <> _CodApropriacao.Value Then
                    bDeveCarregar = True
                End If
            End If

            If bDeveCarregar Then
                If Not _CodApropriacao.HasValue Then
                    _refCodApropriacao = New BOContaApropriacao
                Else
                    _refCodApropriacao.Carrega(_CodApropriacao.Value, Nothing)
                End If
            End If
            ' Assigning to the property name sets the return value; the cached instance itself is
            ' returned, so every caller shares it.
            ContaApropriacao = _refCodApropriacao
        End Get
    End Property

    Public Property CodCliente() As String
        Get
            Return _CodCliente
        End Get
        Set(ByVal Value As String)
            ' Maximum of 25 characters; a Nothing value fails on .Length with a
            ' NullReferenceException instead of this message.
            If Value.Length > 25 Then _
            Throw New ApplicationException(String.Format("CodCliente só pode aceitar valores de até 25 caracteres. O valor '{0}' não é válido.", Value))


            _CodCliente = Value

        End Set
    End Property


    Public Property CodConta() As Int32?
        Get
            Return _CodConta
        End Get
        Set(ByVal Value As Int32?)
            _CodConta = Value

        End Set
    End Property

    Public Property CodPaciente() As Int32?
        Get
            Return _CodPaciente
        End Get
        Set(ByVal Value As Int32?)
            _CodPaciente = Value

        End Set
    End Property

    Public ReadOnly Property Paciente() As BOPaciente
        Get
            ' Same lazy-load rule as ContaApropriacao, keyed by CodPaciente.
            Dim bDeveCarregar As Boolean = False

            If _refCodPaciente Is Nothing Then
                _refCodPaciente = New BOPaciente
                bDeveCarregar = True
            End If
            If Not bDeveCarregar And Not _CodPaciente.HasValue Then
                bDeveCarregar = True
            End If
            If Not bDeveCarregar And Not _refCodPaciente.CodPaciente.HasValue Then
                bDeveCarregar = True
            End If
            If Not bDeveCarregar Then
                If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then
                    bDeveCarregar = True
                End If
            End If

            If bDeveCarregar Then
                If Not _CodPaciente.HasValue Then
                    _refCodPaciente = New BOPaciente
                Else
                    _refCodPaciente.Carrega(_CodPaciente.Value, Nothing)
                End If
            End If
            Paciente = _refCodPaciente
        End Get
    End Property

    Public Property CodTipoCl() As Int32?
        Get
            Return _CodTipoCl
        End Get
        Set(ByVal Value As Int32?)
            _CodTipoCl = Value

        End Set
    End Property

    Public ReadOnly Property TipoCliente() As BOTipoCliente
        Get
            ' Same lazy-load rule, keyed by CodTipoCl; after TrocaTipoCL changes the code, the
            ' mismatch check makes the next read load the new client type.
            Dim bDeveCarregar As Boolean = False

            If _refCodTipoCl Is Nothing Then
                _refCodTipoCl = New BOTipoCliente
                bDeveCarregar = True
            End If
            If Not bDeveCarregar And Not _CodTipoCl.HasValue Then
                bDeveCarregar = True
            End If
            If Not bDeveCarregar And Not _refCodTipoCl.CodTipoCl.HasValue Then
                bDeveCarregar = True
            End If
            If Not bDeveCarregar Then
                If _refCodTipoCl.CodTipoCl.Value <> _CodTipoCl.Value Then
                    bDeveCarregar = True
                End If
            End If

            If bDeveCarregar Then
                If Not _CodTipoCl.HasValue Then
                    _refCodTipoCl = New BOTipoCliente
                Else
                    _refCodTipoCl.Carrega(_CodTipoCl.Value, Nothing)
                End If
            End If
            TipoCliente = _refCodTipoCl
        End Get
    End Property

    Public Property Nome() As String
        Get
            Return _Nome
        End Get
        Set(ByVal Value As String)
            ' Maximum of 100 characters; Nothing fails on .Length as in CodCliente.
            If Value.Length > 100 Then _
            Throw New ApplicationException(String.Format("Nome só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", Value))


            _Nome = Value

        End Set
    End Property

    Public Property Tstamp() As Int32?
        Get
            Return _Tstamp
        End Get
        Set(ByVal Value As Int32?)
            _Tstamp = Value

        End Set
    End Property
#End Region

#Region "Métodos"
    ''' <summary>
    ''' Resets every field directly, bypassing the setters; strings become String.Empty, so Salva's
    ''' required-field checks reject them until they are filled again.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodApropriacao = Nothing
        _refCodApropriacao = Nothing
        _CodCliente = String.Empty
        _CodConta = Nothing
        _CodPaciente = Nothing
        _refCodPaciente = Nothing
        _CodTipoCl = Nothing
        _refCodTipoCl = Nothing
        _Nome = String.Empty
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub


    Public Function Carrega(ByVal CodConta As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bResultado As Boolean
        ' DBConta fills this instance's fields; the _ref caches are cleared afterwards so related
        ' objects reload from the new codes on next access.
        bResultado = DBConta.Carrega(Me, CodConta, Trans)
        _refCodApropriacao = Nothing
        _refCodPaciente = Nothing
        _refCodTipoCl = Nothing


        ' On success the loaded state is snapshotted for later differential logs; on failure the
        ' snapshot is dropped so SalvaLog writes a full log.
        If bResultado Then
            _Clone = Clona()
            Return bResultado
        Else
            _Clone = Nothing
            Return bResultado
        End If
    End Function

    ''' <summary>
    ''' Loads by the alternate key CodPaciente, converting DBConta's result with CBool. Unlike
    ''' Carrega it keeps the _ref caches, which the lazy properties still reload when codes differ.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodPaciente As Int32?, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim bResultado As Boolean
        bResultado = CBool(DBConta.CarregaAK1(Me, CodPaciente, Trans))

        If bResultado Then
            _Clone = Clona()
            Return bResultado
        Else
            _Clone = Nothing
            Return bResultado
        End If
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroConta, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        ' Same as CarregaListaAK1Excecao with no exception list.
        DBConta.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroConta, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        DBConta.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroConta, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOConta()
        Dim oResultado As BOConta()
        oResultado = DBConta.CarregaArray(Filtro, nMaxReg, Trans)
        ' A Nothing result passes through unchanged; otherwise each element gets its own snapshot
        ' so each can be logged differentially.
        If Not oResultado Is Nothing Then
            For ContResultado As Int32 = 0 To oResultado.Length - 1
                oResultado(ContResultado)._Clone = oResultado(ContResultado).Clona
            Next
        End If
        Return oResultado
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroConta, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBConta.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    Public Sub Salva(ByVal oLog As BOLogInfo, Optional ByVal Trans As Object = Nothing)
        ' Checks run in this order and stop at the first missing field; CodCliente and Nome are
        ' compared with String.Empty, which in VB also matches Nothing.
        If Not _CodApropriacao.HasValue Then Throw New ApplicationException("Cod Apropriação: Campo obrigatório não preenchido.")
        If _CodCliente = String.Empty Then Throw New ApplicationException("Cod Cliente: Campo obrigatório não preenchido.")
        If Not _CodPaciente.HasValue Then Throw New ApplicationException("Paciente : Campo obrigatório não preenchido.")
        If Not _CodTipoCl.HasValue Then Throw New ApplicationException("Tipo Cliente : Campo obrigatório não preenchido.")
        If _Nome = String.Empty Then Throw New ApplicationException("Nome: Campo obrigatório não preenchido.")

        DBConta.Salva(Me, oLog, Trans)
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both CodConta and Tstamp must have values; either missing raises the same message.
        If Not _CodConta.HasValue Then
            Throw New ApplicationException("Esta conta ainda não foi salva no banco de dados para poder ser removida.")
        End If
        If Not _Tstamp.HasValue Then
            Throw New ApplicationException("Esta conta ainda não foi salva no banco de dados para poder ser removida.")
        End If

        DBConta.Remove(Me, Nothing, Trans)
    End Sub

    Public Function Clona() As BOConta
        ' Copies the scalar fields and the current _Clone reference but not the _ref caches, so a
        ' clone lazily loads its own related objects.
        Clona = New BOConta
        With Clona
            ._Clone = _Clone
            ._CodApropriacao = _CodApropriacao
            ._CodCliente = _CodCliente
            ._CodConta = _CodConta
            ._CodPaciente = _CodPaciente
            ._CodTipoCl = _CodTipoCl
            ._Nome = _Nome
            ._Tstamp = _Tstamp

        End With
    End Function

    Public Function GeraLog(ByVal Diferencial As Boolean) As String
        Dim oSB As New StringBuilder
        ' Differential mode needs a snapshot; without one a notice line is written first and every
        ' field is logged.
        If Diferencial And _Clone Is Nothing Then
            oSB.Append("Estado anterior do registro não encontrado. Criando um log completo.")
            Diferencial = False
        End If

        ' Each line is "NAME: value" plus CRLF, written in full mode or when BOMisc.Mudou reports
        ' a change against the snapshot; e.g. if only Nome differs, a single NOME line results.
        ' Tstamp is never logged.
        If Not Diferencial OrElse BOMisc.Mudou(_CodApropriacao, _Clone._CodApropriacao) Then oSB.AppendFormat("COD_APROPRIACAO: {1}{0}", vbCrLf, BOMisc.ValorToString(_CodApropriacao))
        If Not Diferencial OrElse BOMisc.Mudou(_CodCliente, _Clone._CodCliente) Then oSB.AppendFormat("COD_CLIENTE: {1}{0}", vbCrLf, _CodCliente)
        If Not Diferencial OrElse BOMisc.Mudou(_CodConta, _Clone._CodConta) Then oSB.AppendFormat("COD_CONTA: {1}{0}", vbCrLf, BOMisc.ValorToString(_CodConta))
        If Not Diferencial OrElse BOMisc.Mudou(_CodPaciente, _Clone._CodPaciente) Then oSB.AppendFormat("COD_PACIENTE: {1}{0}", vbCrLf, BOMisc.ValorToString(_CodPaciente))
        If Not Diferencial OrElse BOMisc.Mudou(_CodTipoCl, _Clone._CodTipoCl) Then oSB.AppendFormat("COD_TIPO_CL: {1}{0}", vbCrLf, BOMisc.ValorToString(_CodTipoCl))
        If Not Diferencial OrElse BOMisc.Mudou(_Nome, _Clone._Nome) Then oSB.AppendFormat("NOME: {1}{0}", vbCrLf, _Nome)


        Return oSB.ToString()
    End Function

    Public Sub SalvaLog(ByVal oLogInfo As BOLogInfo, ByVal Tudo As Boolean, ByVal Trans As Object)
        Try
            Dim oLogOperacaoCM As BOLogOperacao
            oLogOperacaoCM = New BOLogOperacao
            oLogOperacaoCM.Operacao = oLogInfo.Operacao
            ' The log entry points at this account and, as the referenced object, at its
            ' appropriation.
            oLogOperacaoCM.Pk = CodConta
            oLogOperacaoCM.Objeto = eObjeto.ApropriacaoConta
            oLogOperacaoCM.PkReferencia = CodApropriacao
            oLogOperacaoCM.ObjetoReferencia = eObjeto.Apropriacao
            oLogOperacaoCM.CodUsuario = oLogInfo.CodUsuario

            ' Full log when there is no snapshot or Tudo is set; otherwise it is differential only
            ' if the snapshot had a CodConta, so a snapshot taken before the record had a key
            ' still yields a full log.
            If _Clone Is Nothing Or Tudo Then
                oLogOperacaoCM.Texto = GeraLog(False)
            Else
                oLogOperacaoCM.Texto = GeraLog(_Clone.CodConta.HasValue)
            End If

            ' An unchanged record gives empty text, and then no log row is written.
            If oLogOperacaoCM.Texto <> String.Empty Then
                oLogOperacaoCM.Salva(Trans)
            End If

            oLogOperacaoCM = Nothing

        Catch oExcept As Exception
            ' Any failure, including from saving the log row, is wrapped with the original as
            ' inner exception.
            Throw New ApplicationException("Problemas na geração do log.", oExcept)
        End Try

    End Sub

    ''' <summary>
    ''' Troca o TipoCliente desta conta em uma apropriação. Junto faz a troca do valor
    ''' </summary>
    Public Sub TrocaTipoCL(ByVal CodUsuario As Integer, ByVal NovoCodTipoCL As Integer)
        Dim oDtTrans As Object = Nothing
        Dim TabVal As New Hashtable 'Hashtable de Todos os ContaValores do BD, a Chave é o CodValor.ToString
        Dim TabNewVal As New Hashtable 'Hashtable do novo valor a ser associado os itens desta conta. A chave é "CodTipoCL"+"TipoItem(P/E/M)"+CodItem.ToString
        Dim Resultado As New StringBuilder
        Dim NovaKey As String = String.Empty
        Dim CTV As BOContaValor
        Dim NewCV As BOContaValor
        Dim oBOTipoCliente As BOTipoCliente = Nothing
        Dim oBOTipoEquipe As BOTipoEquipe
        Dim oBOProcedimento As BOProcedimento
        Dim oBOMaterial As BOMaterial
        Dim oLogInfo As New BOLogInfo(CodUsuario, eOperacoes.ApropriacaoTrocarTipoCliente)
        ' Kept so the in-memory client type can be restored if the switch fails.
        Dim CodTipoClAnterior As Int32? = CodTipoCl

        Try

            ' Preconditions: the account has a key, already has a client type, and the new type
            ' differs from it.
            If CodConta Is Nothing Then _
                Throw New ApplicationException("Conta inexistente no banco de dados!")
            If CodTipoCl Is Nothing Then _
                Throw New ApplicationException("Esta conta não possui tipo de cliente identificado!")
            If CodTipoCl.Value = NovoCodTipoCL Then _
                Throw New ApplicationException("Esta conta já está associada a este tipo de cliente!")


            ' tenta reposicionar os valores dos itens
            Dim oFiltro As New FiltroContaItem
            Dim aContaItem As BOContaItem()
            Dim oCI As BOContaItem
            ' One transaction covers item loading, price lookups and all saves, so the switch
            ' commits or rolls back as a whole.
            oDtTrans = DBControl.CriaTransacao(eDatabases.DataWarehouse)

            oFiltro.CodConta = CodConta
            aContaItem = BOContaItem.CarregaArray(oFiltro, , oDtTrans)


            ' First pass: find the replacement value for every item without saving anything.
            For Each oCI In aContaItem

                ' Each item's current value is loaded once and cached by its CodValor text. An
                ' item without CodValor throws from .Value, and a value that cannot be loaded
                ' raises ArgumentException; both end in rollback.
                If TabVal.Contains(oCI.CodValor.Value.ToString) Then
                    CTV = CType(TabVal.Item(oCI.CodValor.Value.ToString), BOContaValor)
                Else
                    CTV = New BOContaValor
                    If Not CTV.Carrega(oCI.CodValor.Value, oDtTrans) Then _
                        Throw New ArgumentException("Não foi possível carregar um valor de apropriação!")
                    TabVal.Add(oCI.CodValor.Value.ToString, CTV)
                End If

                ' Este código só carrega o novo objeto de conta valor quando for estritamente necessário
                ' Caso contrário o tempo de processamento destas rotinas iria as nuvens!
                If CTV.CodTipoEquipe.HasValue Then
                    ' The key joins the new client type, a letter for the kind and the item code;
                    ' e.g. new type 3 and team 12 give "3E12". Team takes precedence over
                    ' procedure, and procedure over material.
                    NovaKey = String.Format("{0}E{1}", NovoCodTipoCL.ToString, CTV.CodTipoEquipe.Value.ToString)
                ElseIf CTV.CodProcedimento.HasValue Then
                    NovaKey = String.Format("{0}P{1}", NovoCodTipoCL.ToString, CTV.CodProcedimento.Value.ToString)
                ElseIf CTV.CodMaterial.HasValue Then
                    NovaKey = String.Format("{0}M{1}", NovoCodTipoCL.ToString, CTV.CodMaterial.Value.ToString)
                End If

                ' Replacements are cached per key, misses included, so each missing combination is
                ' looked up and reported once.
                If TabNewVal.ContainsKey(NovaKey) Then
                    NewCV = CType(TabNewVal.Item(NovaKey), BOContaValor)
                Else
                    NewCV = New BOContaValor

                    If CTV.CodTipoEquipe.HasValue Then
                        ' procurar o valor equivalente para a tabela correta
                        If Not NewCV.CarregaAK1(NovoCodTipoCL, CTV.CodTipoEquipe.Value, Nothing, Nothing, oDtTrans) Then
                            ' The new client type is loaded at most once and only to name it in
                            ' the error text.
                            If oBOTipoCliente Is Nothing Then
                                oBOTipoCliente = New BOTipoCliente
                                oBOTipoCliente.Carrega(NovoCodTipoCL, oDtTrans)
                            End If
                            ' procura a equipe nesta tabela para incluir a descrição que estamos procurando
                            oBOTipoEquipe = New BOTipoEquipe
                            oBOTipoEquipe.Carrega(CTV.CodTipoEquipe.Value, oDtTrans)
                            Resultado.AppendFormat("Não há valor cadastrado para o Tipo de Cliente: {0}-{1} e Tipo de Equipe: {2}-{3}{4}", NovoCodTipoCL, oBOTipoCliente.Nome, CTV.CodTipoEquipe.Value, oBOTipoEquipe.Nome, vbCrLf)
                        End If
                    ElseIf CTV.CodProcedimento.HasValue Then
                        ' procurar o valor equivalente para a tabela correta
                        If Not NewCV.CarregaAK1(NovoCodTipoCL, Nothing, CTV.CodProcedimento.Value, Nothing, oDtTrans) Then
                            If oBOTipoCliente Is Nothing Then
                                oBOTipoCliente = New BOTipoCliente
                                oBOTipoCliente.Carrega(NovoCodTipoCL, oDtTrans)
                            End If
                            ' procura o procedimento nesta tabela para incluir a descrição que estamos procurando
                            oBOProcedimento = New BOProcedimento
                            oBOProcedimento.Carrega(CTV.CodProcedimento.Value, oDtTrans)
                            Resultado.AppendFormat("Não há valor cadastrado para o Tipo de Cliente: {0}-{1} e Procedimento: {2}-{3}{4}", NovoCodTipoCL, oBOTipoCliente.Nome, CTV.CodProcedimento.Value, oBOProcedimento.Descricao, vbCrLf)
                        End If
                    ElseIf CTV.CodMaterial.HasValue Then
                        ' procurar o valor equivalente para a tabela correta
                        If Not NewCV.CarregaAK1(NovoCodTipoCL, Nothing, Nothing, CTV.CodMaterial.Value, oDtTrans) Then
                            If oBOTipoCliente Is Nothing Then
                                oBOTipoCliente = New BOTipoCliente
                                oBOTipoCliente.Carrega(NovoCodTipoCL, oDtTrans)
                            End If
                            ' procura o material nesta tabela para incluir a descrição que estamos procurando
                            oBOMaterial = New BOMaterial
                            oBOMaterial.Carrega(CTV.CodMaterial.Value, oDtTrans)
                            Resultado.AppendFormat("Não há valor cadastrado para o Tipo de Cliente: {0}-{1} e Material: {2}-{3}{4}", NovoCodTipoCL, oBOTipoCliente.Nome, CTV.CodMaterial.Value, oBOMaterial.Descricao, vbCrLf)
                        End If
                    End If

                    ' A lookup that produced no CodValor is cached as Nothing, and matching items
                    ' then keep their current value.
                    If Not NewCV.CodValor.HasValue Then NewCV = Nothing
                    TabNewVal.Add(NovaKey, NewCV)

                End If

                ' The item is changed in memory only; saving happens in the second pass.
                If NewCV IsNot Nothing Then
                    oCI.CodValor = NewCV.CodValor
                    oCI.Valor = NewCV.Valor
                End If

            Next

            ' Any missing price aborts the switch before anything is saved; the thrown exception
            ' only signals the catch block, which rethrows the collected text.
            If Resultado.Length > 0 Then
                Resultado.AppendFormat("{0}{0}Troca de tipo de cliente não realizada. Por favor revise os itens acima!", vbCrLf)
                Throw New ApplicationException("Problemas...")
            End If

            ' Second pass: each item is saved with the appropriation code for its log, then the
            ' account is saved with the new client type.
            For Each oCI In aContaItem
                oCI.LogCodApropriacao = CodApropriacao
                oCI.Salva(oLogInfo, oDtTrans)
            Next


            CodTipoCl = NovoCodTipoCL
            Salva(oLogInfo, oDtTrans)

            ' Commits only after all items and the account are saved.
            DBControl.FinalizaTransacao(oDtTrans, True)

        Catch oEx As Exception

            ' Rollback errors are swallowed so the caller sees the original failure, and the
            ' previous client type is put back.
            Try
                If oDtTrans IsNot Nothing Then DBControl.FinalizaTransacao(oDtTrans, False)
            Catch
            End Try
            CodTipoCl = CodTipoClAnterior

            ' When prices were missing, the caller gets the list of missing combinations plus the
            ' closing instruction; otherwise the original exception is rethrown.
            If Resultado.Length > 0 Then Throw New ApplicationException(Resultado.ToString)
            Throw oEx
        End Try

    End Sub

#End Region

End Class
