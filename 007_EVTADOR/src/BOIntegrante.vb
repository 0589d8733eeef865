' Business object for one team-member row, tying a team, a person, a configuration code and the
' user and time of the change to a key and a timestamp. The instance fields are Protected Friend
' so that DBIntegrante can fill them on load and read them on save, while the Equipe, Pessoa and
' Usuario properties load the related objects lazily from the foreign-key fields. The shared
' methods mostly delegate to DBIntegrante. SalvaIntegrantes and SalvaIntegrantesEmMissao combine
' several of these calls in one transaction to replace a team's member set and its mission
' records. Remove needs a row obtained through Carrega or CarregaAK1, because it requires both
' CodIntegrante and Tstamp.
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports EVTADOR.DBIntegrante
Imports TeldeRex.ML
Imports SyleNia
Imports System.Linq

Public Class BOIntegrante
    Implements ICloneable

    ''' <summary>
    ''' Database selector exposed through CurrentDB, starting as the production database.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao

    Public Property CurrentDB() As eDatabases
        Get
            Return (_DefaultDB)
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

#Region " Propriedades Primary Key "

#Region " CodEquipe - FK "

    Protected Friend _CodEquipe As Nullable(Of Int32)
    Public Property CodEquipe As Nullable(Of Int32)
        Get
            Return (_CodEquipe)
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodEquipe = Value
        End Set
    End Property
    ''' <summary>
    ''' Cached team for CodEquipe. It is cleared by Carrega and ZeraObjeto so the next read of
    ''' Equipe loads it again.
    ''' </summary>
    Protected Friend _refCodEquipe As BOEquipe
    ''' <summary>
    ''' Reloads when there is no cache, when CodEquipe is null, when the cached team has no key or
    ''' when the keys differ. A null CodEquipe yields a fresh, empty BOEquipe on every read.
    ''' Example: after a read with CodEquipe 5, setting CodEquipe to 7 makes the cached key 5 differ
    ''' from 7, so Carrega(7) runs. The load always uses no transaction, and its Boolean result is
    ''' ignored.
    ''' </summary>
    Public ReadOnly Property Equipe() As BOEquipe
        Get
            Dim mustLoadRefCodEquipe As Boolean = False
            If _refCodEquipe Is Nothing Then
                _refCodEquipe = New BOEquipe
                mustLoadRefCodEquipe = True
            End If
            ' These checks only set the flag. They guarantee that both keys have values before the
            ' .Value comparison below, so that comparison cannot throw on a null.
            If Not mustLoadRefCodEquipe And Not _CodEquipe.HasValue Then mustLoadRefCodEquipe = True
            If Not mustLoadRefCodEquipe And Not _refCodEquipe.CodEquipe.HasValue Then mustLoadRefCodEquipe = True
            If Not mustLoadRefCodEquipe Then
                If _refCodEquipe.CodEquipe.Value <> _CodEquipe.Value Then mustLoadRefCodEquipe = True
            End If
            If mustLoadRefCodEquipe Then
                If Not _CodEquipe.HasValue Then
                    _refCodEquipe = New BOEquipe
                Else
                    _refCodEquipe.Carrega(_CodEquipe.Value, Nothing)
                End If
            End If
            Return (_refCodEquipe)
        End Get
    End Property

#End Region


#Region " CodIntegrante "

    Protected Friend _CodIntegrante As Nullable(Of Int32)
    Public Property CodIntegrante As Nullable(Of Int32)
        Get
            Return (_CodIntegrante)
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodIntegrante = Value
        End Set
    End Property

#End Region

#End Region
#Region " Propriedades "

#Region " CodPessoa - FK "

    Protected Friend _CodPessoa As Nullable(Of Int32)
    Public Property CodPessoa As Nullable(Of Int32)
        Get
            Return (_CodPessoa)
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodPessoa = Value
        End Set
    End Property
    ''' <summary>
    ''' Cached person, managed the same way as the team cache.
    ''' </summary>
    Protected Friend _refCodPessoa As BOPessoa
    ''' <summary>
    ''' Same lazy-reload rule as Equipe, keyed on CodPessoa. SalvaIntegrantes reads this property to
    ''' get the person's CodFP.
    ''' </summary>
    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            Dim mustLoadRefCodPessoa As Boolean = False
            If _refCodPessoa Is Nothing Then
                _refCodPessoa = New BOPessoa
                mustLoadRefCodPessoa = True
            End If
            If Not mustLoadRefCodPessoa And Not _CodPessoa.HasValue Then mustLoadRefCodPessoa = True
            If Not mustLoadRefCodPessoa And Not _refCodPessoa.CodPessoa.HasValue Then mustLoadRefCodPessoa = True
            If Not mustLoadRefCodPessoa Then
                If _refCodPessoa.CodPessoa.Value <> _CodPessoa.Value Then mustLoadRefCodPessoa = True
            End If
            If mustLoadRefCodPessoa Then
                If Not _CodPessoa.HasValue Then
                    _refCodPessoa = New BOPessoa
                Else
                    _refCodPessoa.Carrega(_CodPessoa.Value, Nothing)
                End If
            End If
            Return (_refCodPessoa)
        End Get
    End Property

#End Region


#Region " Configuracao "

    Protected Friend _Configuracao As String
    Public Property Configuracao() As String
        Get
            Return (_Configuracao)
        End Get
        Set(ByVal Value As String)
            ' Values longer than 8 characters are rejected with a localized message, and the field
            ' keeps its old value.
            If Value.Length > 8 Then
                Throw New ApplicationException(String.Format(Valor("WTamanhoMaiorQueOSuportado"), Valor("frmIntegrantesColCONFIGURACAO"), "1", Value))
            End If
            _Configuracao = Value
        End Set
    End Property

#End Region


#Region " Datahora  "

    Protected Friend _Datahora As Nullable(Of DateTime)
    Public Property Datahora() As Nullable(Of DateTime)
        Get
            Return (_Datahora)
        End Get
        Set(ByVal Value As Nullable(Of DateTime))
            _Datahora = Value
        End Set
    End Property

#End Region


#Region " Tstamp  "

    ''' <summary>
    ''' Row version. Remove refuses to run without it, so the object has to come from a load, not be
    ''' built by hand.
    ''' </summary>
    Protected Friend _Tstamp As Nullable(Of Int32)
    Public Property Tstamp() As Nullable(Of Int32)
        Get
            Return (_Tstamp)
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _Tstamp = Value
        End Set
    End Property

#End Region


#Region " CodUsuario - FK "

    Protected Friend _CodUsuario As Nullable(Of Int32)
    Public Property CodUsuario As Nullable(Of Int32)
        Get
            Return (_CodUsuario)
        End Get
        Set(ByVal Value As Nullable(Of Int32))
            _CodUsuario = Value
        End Set
    End Property
    Protected Friend _refCodUsuario As BOUsuario
    ''' <summary>
    ''' Same lazy-reload rule as Equipe, keyed on CodUsuario.
    ''' </summary>
    Public ReadOnly Property Usuario() As BOUsuario
        Get
            Dim mustLoadRefCodUsuario As Boolean = False
            If _refCodUsuario Is Nothing Then
                _refCodUsuario = New BOUsuario
                mustLoadRefCodUsuario = True
            End If
            If Not mustLoadRefCodUsuario And Not _CodUsuario.HasValue Then mustLoadRefCodUsuario = True
            If Not mustLoadRefCodUsuario And Not _refCodUsuario.CodUsuario.HasValue Then mustLoadRefCodUsuario = True
            If Not mustLoadRefCodUsuario Then
                If _refCodUsuario.CodUsuario.Value <> _CodUsuario.Value Then mustLoadRefCodUsuario = True
            End If
            If mustLoadRefCodUsuario Then
                If Not _CodUsuario.HasValue Then
                    _refCodUsuario = New BOUsuario
                Else
                    _refCodUsuario.Carrega(_CodUsuario.Value, Nothing)
                End If
            End If
            Return (_refCodUsuario)
        End Get
    End Property

#End Region

#End Region
    ''' <summary>
    ''' Returns every field to its empty state and drops the three reference caches. Configuracao
    ''' becomes String.Empty rather than Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodEquipe = Nothing
        _refCodEquipe = Nothing
        _CodIntegrante = Nothing
        _CodPessoa = Nothing
        _refCodPessoa = Nothing
        _CodUsuario = Nothing
        _refCodUsuario = Nothing
        _Configuracao = String.Empty
        _Tstamp = Nothing
        _Datahora = Nothing
    End Sub

    ''' <summary>
    ''' DBIntegrante.Carrega fills this instance by primary key. The reference caches are cleared
    ''' afterwards so Equipe, Pessoa and Usuario reload for the new keys.
    ''' </summary>
    Public Function Carrega(ByVal CodIntegrante As Int32, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim retorno As Boolean
        retorno = DBIntegrante.Carrega(Me, CodIntegrante, Trans)
        _refCodEquipe = Nothing
        _refCodPessoa = Nothing
        _refCodUsuario = Nothing
        Return (retorno)
    End Function
    ''' <summary>
    ''' Loads by the alternate key (team, person, configuration). The caches are not cleared here,
    ''' but the lazy getters still reload whenever the cached key differs.
    ''' </summary>
    Public Function CarregaAK1(ByVal CodEquipe As Nullable(Of Int32), ByVal CodPessoa As Nullable(Of Int32), ByVal Configuracao As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim retorno As Boolean
        retorno = DBIntegrante.CarregaAK1(Me, CodEquipe, CodPessoa, Configuracao, Trans)
        Return (retorno)
    End Function
    Public Shared Function CarregaArray(ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As BOIntegrante()
        Return (DBIntegrante.CarregaArray(Filtro, nMaxReg, Trans))
    End Function
    ''' <summary>
    ''' Same as CarregaListaAK1Excecao with no exception list.
    ''' </summary>
    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Call DBIntegrante.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroIntegrante, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Call DBIntegrante.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaFKCodEquipe(ByVal oList As Object, ByVal CodEquipe As Nullable(Of Int32), ByVal Configuracao As String, ByVal Dentro As Boolean, ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Call DBIntegrante.CarregaListaFKCodEquipe(oList, CodEquipe, Configuracao, Dentro, Filtro, nMaxReg, Trans)
    End Sub
    Public Shared Sub CarregaListaFKCodPessoa(ByVal oList As Object, ByVal CodPessoa As Nullable(Of Int32), ByVal Configuracao As String, ByVal Dentro As Boolean, ByVal Filtro As FiltroIntegrante, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing)
        Call DBIntegrante.CarregaListaFKCodPessoa(oList, CodPessoa, Configuracao, Dentro, Filtro, nMaxReg, Trans)
    End Sub

    ''' <summary>
    ''' Replaces the whole member set of a team for one configuration. It loads each requested
    ''' person, and only active ones are kept. It then deletes every existing member row and inserts
    ''' one row per kept person with a shared timestamp. For configuration "*" it also writes
    ''' history. It returns String.Empty, or "Inativos/Inexistentes: " followed by the names of the
    ''' rejected persons joined by commas. A caller-supplied transaction is borrowed, meaning it is
    ''' neither committed nor rolled back here; otherwise the method creates and finishes its own.
    ''' </summary>
    Public Shared Function SalvaIntegrantes(ByVal pessoas As List(Of Int32), ByVal CodEquipe As Int32, ByVal Configuracao As String, ByVal CodUsuario As Int32, Optional ByVal Trans As Object = Nothing)
        ' Captured before the next lines may assign a new transaction, so it records whether the
        ' caller owns Trans.
        Dim BorrowedTrans As Boolean = Not Trans Is Nothing
        ' Used only as a container for the list items that CarregaListaFKCodEquipe fills. Each
        ' item's Value is used below as a person code.
        Dim tmpLst As New ListBox
        Dim oIntegrante As BOIntegrante
        Dim oIntegranteHistorico As BOIntegranteHistorico
        Dim DataHora As DateTime, CodPessoa As Int32 = Nothing

        Try

            If Trans Is Nothing Then Trans = DBControl.CriaTransacao(eDatabases.Producao)


            '-- Separa inativos/inexistentes
            Dim lPessoas As New List(Of Int32)
            Dim lInativosInexistentes As New List(Of String)
            Dim oPessoa As BOPessoa

            ' A null list of persons skips validation, so the existing members are still deleted
            ' and none are inserted.
            If Not pessoas Is Nothing Then
                For Each oCodPessoa As Int32 In pessoas
                    oPessoa = New BOPessoa

                    ' A person who fails to load and one whose Ativo is false or null both end up
                    ' in the rejected list, recorded by whatever Nome the object holds.
                    If oPessoa.Carrega(oCodPessoa, Trans) Then
                        If oPessoa.Ativo.GetValueOrDefault(False) Then
                            lPessoas.Add(oCodPessoa)
                        Else
                            lInativosInexistentes.Add(oPessoa.Nome)
                        End If

                    Else
                        lInativosInexistentes.Add(oPessoa.Nome)

                    End If

                Next

            End If

            ' Lists the persons currently in this team and configuration, inside the same
            ' transaction.
            CarregaListaFKCodEquipe(tmpLst, CodEquipe, Configuracao, True, Nothing, , Trans)

            ' One instance is reused, because each CarregaAK1 overwrites it before Remove. Every
            ' existing row is removed, including persons who are added again below, so retained
            ' members get new rows with the new timestamp.
            oIntegrante = New BOIntegrante

            For Each Item As ListItem In tmpLst.Items
                '-- verifica se foi deletado
                Dim cod As Int32 = Item.Value

                If oIntegrante.CarregaAK1(CodEquipe, cod, Configuracao, Trans) Then
                    oIntegrante.Remove(Trans)
                End If
            Next

            ' A single timestamp for all inserted rows, which is also copied into the history
            ' rows.
            DataHora = DateTime.Now

            For Each CodPessoa In lPessoas
                ' A fresh instance per person, so no key or timestamp is left over from an earlier
                ' iteration.
                oIntegrante = New BOIntegrante
                oIntegrante.CodEquipe = CodEquipe
                oIntegrante.CodPessoa = CodPessoa
                oIntegrante.Configuracao = Configuracao
                oIntegrante.CodUsuario = CodUsuario
                oIntegrante.Datahora = DataHora
                ' Salva throws if the person's professional function does not allow membership.
                ' That exception aborts the whole method.
                oIntegrante.Salva(Trans)

                Try
                    '-- registra historico somente se for equipe atual
                    If Configuracao.ToString = "*" Then
                        oIntegranteHistorico = New BOIntegranteHistorico
                        ' Reading Pessoa here triggers a lazy load of the person without a
                        ' transaction, not inside Trans.
                        oIntegranteHistorico.CodFP = oIntegrante.Pessoa.CodFP
                        oIntegranteHistorico.CodEquipe = oIntegrante.CodEquipe
                        oIntegranteHistorico.CodPessoa = oIntegrante.CodPessoa
                        oIntegranteHistorico.CodUsuario = oIntegrante.CodUsuario
                        oIntegranteHistorico.Datahora = oIntegrante.Datahora
                        oIntegranteHistorico.Salva(Trans)
                    End If
                Catch ex As Exception
                    ' A history failure is wrapped with a localized message. The outer Catch then
                    ' rolls back an owned transaction and rethrows.
                    Throw New ApplicationException(String.Format(Valor("WErroDuranteGravacaoDo"), Valor("TabINTEGRANTES_HISTORICOSingular")), ex)
                End Try

            Next

            ' Commits only a transaction that was created here. A borrowed one is left for the
            ' caller to finish.
            If Not BorrowedTrans Then
                DBControl.FinalizaTransacao(Trans, True)
            End If

            If lInativosInexistentes.Count > 0 Then
                Return String.Format("Inativos/Inexistentes: {0}", String.Join(",", lInativosInexistentes.ToArray))
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            If Not BorrowedTrans Then
                DBControl.FinalizaTransacao(Trans, False)
            End If

            ' A bare Throw rethrows the original exception with its stack trace.
            Throw '-- repassa a excecao recebida
        End Try
    End Function

    ''' <summary>
    ''' Salva o objeto
    ''' </summary>
    Public Overloads Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Both keys are required. The person is then loaded inside the same transaction so that
        ' its professional function can be checked before writing.
        If Not _CodEquipe.HasValue Then Throw New ApplicationException(String.Format(Valor("WCampoObrigatorioNaoPreenchido"), Valor("frmIntegrantesColCOD_EQUIPE")))
        If Not _CodPessoa.HasValue Then Throw New ApplicationException(String.Format(Valor("WCampoObrigatorioNaoPreenchido"), Valor("frmIntegrantesColCOD_PESSOA")))

        Dim oPessoa As New BOPessoa
        oPessoa.Carrega(_CodPessoa.Value, Trans)
        ' A person that fails to load or has no CodFP is rejected here too, because
        ' EhFuncaoValidaParaIntegrante returns False for a null CodFP.
        If Not EhFuncaoValidaParaIntegrante(oPessoa.CodFP) Then
            Throw New ApplicationException(String.Format(Valor("WFuncaoPessoaNaoLiberada"), Valor("TabINTEGRANTESSingular")))
        End If

        DBIntegrante.Salva(Me, Trans)
    End Sub
    ''' <summary>
    ''' Remove objeto
    ''' </summary>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Both the key and the row version must be present. The same "not yet saved" message is
        ' used for either case.
        If Not _CodIntegrante.HasValue Then Throw New ApplicationException(String.Format(Valor("WEsteTabAindaNaoFoiSalvoRemovido"), Valor("TabINTEGRANTESSingular").ToLower))
        If Not _Tstamp.HasValue Then Throw New ApplicationException(String.Format(Valor("WEsteTabAindaNaoFoiSalvoRemovido"), Valor("TabINTEGRANTESSingular").ToLower))
        DBIntegrante.Remove(Me, Trans)
    End Sub

    Public Shared Function CarregaDTCodEquipe(ByVal CodEquipe As Int32, ByVal Configuracao As String, Optional ByVal nMaxReg As Int32 = 0, Optional ByVal Trans As Object = Nothing) As System.Data.DataTable
        Return DBIntegrante.CarregaDTCodEquipe(CodEquipe, Configuracao, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' Fills the combo with the team's configurations, then makes sure the "*" entry comes first
    ''' with the localized label WAtual. An existing "*" item is moved and relabelled; otherwise one
    ''' is created. Example: items A, *, B become WAtual(*), A, B.
    ''' </summary>
    Public Shared Sub CarregaListaConfiguracao(ByVal oList As SyleNia.TComboBox, ByVal CodEquipe As Int32, Optional ByVal Trans As Object = Nothing)
        CarregaListaConfiguracoes(oList, CodEquipe, Trans)

        Dim ConfigAtual As ListItem = oList.ComboFindByValue("*")
        If Not ConfigAtual Is Nothing Then
            oList.Items.Remove(ConfigAtual)
            ConfigAtual.Text = Valor("WAtual")
            oList.Items.Insert(0, ConfigAtual)
        Else
            ConfigAtual = New ListItem(Valor("WAtual"), "*")
            oList.Items.Insert(0, ConfigAtual)
        End If

    End Sub

    Public Shared Function CarregaArrayEquipesDaPessoa(ByVal CodPessoa As Int32, Optional ByVal Trans As Object = Nothing) As Int32()
        Return DBIntegrante.CarregaArrayEquipesDaPessoa(CodPessoa, Trans)
    End Function

    Public Function VerificaFuncaoNaEquipe(ByVal CodEquipe As Int32, ByVal NomePessoa As String, ByVal Funcao As Nullable(Of Int32), Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBIntegrante.VerificaFuncaoNaEquipe(CodEquipe, NomePessoa, Funcao, Trans)
    End Function

    Public Shared Function CheckPessoaIntegrantes(ByVal CodPessoa As Int32, Optional ByVal Trans As Object = Nothing) As List(Of String)
        Return DBIntegrante.CheckPessoaIntegrantes(CodPessoa, Trans)
    End Function

    ''' <summary>
    ''' Row type of the list returned by ContagemIntegrantes.
    ''' </summary>
    Public Structure ContadorDeIntegrantes
        Dim CodEquipe As Int32
        Dim Expirados As Int32
        Dim Medicos As Int32
        Dim MaisRecente As Nullable(Of DateTime)
        Dim MedicoMaisRecente As Nullable(Of DateTime)
        Dim NumIntegrantes As Int32
    End Structure

    Public Shared Function ContagemIntegrantes(Optional ByVal CodEquipe As Nullable(Of Int32) = Nothing) As List(Of ContadorDeIntegrantes)
        Return DBIntegrante.ContagemIntegrantes(CodEquipe)
    End Function

    ''' <summary>
    ''' Input to SalvaIntegrantesEmMissao: info records to add or remove, plus the team data copied
    ''' into new records.
    ''' </summary>
    Public Structure IntegrantesEmMissao
        Dim lInfoEquipeDentro As List(Of BOInfoEquipe)
        Dim lInfoEquipeFora As List(Of BOInfoEquipe)
        Dim AlterarIntegrantes As Boolean
        Dim NomeEquipe As String
        Dim CodEquipe As Int32
        Dim CodUsuario As Int32
        Dim PlacaVeiculo As String
        Dim Base As String
    End Structure
    '-- 06/08/2018 - Verifica e atualiza entrada e saída da FP em Missão
    Public Shared Sub SalvaIntegrantesEmMissao(ByVal oIntegrantesEmMissao As IntegrantesEmMissao)
        ' Always creates its own transaction. New "inside" records are saved, saved "outside"
        ' records are removed and, optionally, the "*" member set is replaced, all committed once
        ' at the end. On any error it rolls back and wraps the error in a fixed message.
        Dim Trans As Object = Nothing
        Dim oFP As BOFuncaoProfissional

        Try

            Trans = DBControl.CriaTransacao(eDatabases.Producao)

            If Not oIntegrantesEmMissao.lInfoEquipeDentro Is Nothing Then
                For Each oInfoEquipe As BOInfoEquipe In oIntegrantesEmMissao.lInfoEquipeDentro

                    oFP = New BOFuncaoProfissional
                    ' The stored Funcao text is resolved by the first alternate key, falling back
                    ' to the second. The object's NomeCurto then replaces the text on the new
                    ' record.
                    If Not oFP.CarregaAK1(oInfoEquipe.Funcao, Trans, eDatabases.Producao) Then
                        oFP.CarregaAK2(oInfoEquipe.Funcao, Trans, eDatabases.Producao)
                    End If
                    ' Records that already have a CodInfoEquipe are left untouched. Only new ones
                    ' receive base, plate, function and team name and are saved.
                    If Not oInfoEquipe.CodInfoEquipe.HasValue Then
                        oInfoEquipe.Base = oIntegrantesEmMissao.Base
                        oInfoEquipe.Placa = oIntegrantesEmMissao.PlacaVeiculo
                        oInfoEquipe.Funcao = oFP.NomeCurto
                        oInfoEquipe.Equipe = oIntegrantesEmMissao.NomeEquipe
                        oInfoEquipe.Salva(Trans)
                    End If

                Next
            End If

            If Not oIntegrantesEmMissao.lInfoEquipeFora Is Nothing Then
                For Each oInfoEquipe As BOInfoEquipe In oIntegrantesEmMissao.lInfoEquipeFora
                    ' Only records that were saved before can be removed. Unsaved "outside"
                    ' entries are ignored.
                    If oInfoEquipe.CodInfoEquipe.HasValue Then

                        oFP = New BOFuncaoProfissional
                        If Not oFP.CarregaAK1(oInfoEquipe.Funcao, Trans, eDatabases.Producao) Then
                            oFP.CarregaAK2(oInfoEquipe.Funcao, Trans, eDatabases.Producao)
                        End If

                        oInfoEquipe.Remove(Trans)
                    End If
                Next
            End If

            If oIntegrantesEmMissao.AlterarIntegrantes Then
                Dim listaIntegrantes As List(Of Int32) = New List(Of Int32)
                ' NumRegistro of every "inside" record is passed as the person code, whether or
                ' not the record was just created.
                For Each oInfoEquipe As BOInfoEquipe In oIntegrantesEmMissao.lInfoEquipeDentro
                    listaIntegrantes.Add(oInfoEquipe.NumRegistro)
                Next

                Dim Configuracao As String = "*"

                ' Passing Trans makes SalvaIntegrantes borrow it, so nothing is committed until
                ' this method commits. The returned text listing rejected persons is discarded.
                SalvaIntegrantes(listaIntegrantes, oIntegrantesEmMissao.CodEquipe, Configuracao, oIntegrantesEmMissao.CodUsuario, Trans)

            End If

            DBControl.FinalizaTransacao(Trans, True)
        Catch ex As Exception
            Try
                ' Rollback errors are swallowed, including when Trans was never created, so the
                ' original exception is the one that gets wrapped.
                DBControl.FinalizaTransacao(Trans, False)
            Catch exx As Exception
            End Try

            Throw New ApplicationException("Não foi possível salvar o(s) integrante(s)!", ex)
        End Try
    End Sub

    Public Structure IntegrantesForaDeMissao
        Dim lDentro As SyleNia.TListBox
        Dim CodUsuario As Int32
        Dim Equipe As BOEquipe
        Dim NovoCodVeiculo As Nullable(Of Int32)
        Dim Changed As Boolean
    End Structure
    '-- 06/08/2018 - *** Saber quais funções irão entrar e sair da equipe na tela principal de integrantes em missão ***
    Public Shared Sub SalvaIntegrantesForaDeMissao(ByRef oIntegrantesForaDeMissao As IntegrantesForaDeMissao)
        Try
            Dim mudarVeiculo As Boolean = False

            ' A vehicle change forces a save even when the caller did not set Changed.
            If BOMisc.Mudou(oIntegrantesForaDeMissao.Equipe.CodVeiculo, oIntegrantesForaDeMissao.NovoCodVeiculo) Then
                oIntegrantesForaDeMissao.Equipe.CodVeiculo = oIntegrantesForaDeMissao.NovoCodVeiculo
                oIntegrantesForaDeMissao.Changed = True
                mudarVeiculo = True
            End If

            If oIntegrantesForaDeMissao.Changed Then
                If mudarVeiculo Then
                    ' Only a vehicle change is saved with log info for the team-vehicle-change
                    ' operation. Other changes are saved without it.
                    oIntegrantesForaDeMissao.Equipe.Salva(New BOLogInfo(oIntegrantesForaDeMissao.CodUsuario, eOperacoes.EquipeTrocaVeiculo), Nothing)
                Else
                    oIntegrantesForaDeMissao.Equipe.Salva(Nothing)
                End If
            End If

        Catch ex As Exception
            Try
                ' Reloads the team from the database to discard in-memory changes such as the new
                ' CodVeiculo. Any reload error is ignored so the original error is reported.
                oIntegrantesForaDeMissao.Equipe.Carrega(oIntegrantesForaDeMissao.Equipe.CodEquipe.Value, Nothing)
            Catch exx As Exception
            End Try

            Throw New ApplicationException("Não foi possível salvar o(s) integrante(s)!", ex)
        End Try
    End Sub

    '-- 06/08/2018 - *** Busca de nome de FP's fora da missao ****
    Public Shared Sub BuscaPessoasForaDeMissao(ByVal oList As Object, ByVal Filtro As FiltroPessoa, ByVal oExceptionList As Object)
        Dim auxList As New SyleNia.TListBox
        Dim itens As ListItem
        Dim itensTmp As New ArrayList
        Dim cont As Int32 = 0
        Dim cont0 As Int32 = 0
        Dim Flag As Char = Chr(13)

        BOPessoa.CarregaListaAK1Excecao(auxList, Filtro, oExceptionList, 0, Nothing)

        For Each itens In auxList.Items
            itens.Text = String.Format("{0} {2} {1}", itens.Text.Substring(0, itens.Text.LastIndexOf("-") - 1), itens.Text.Substring(itens.Text.LastIndexOf("-") + 2), Flag)
            itensTmp.Add(itens)
            cont += 1
        Next

        ' oList is typed as Object, so Items is resolved at run time and must exist on the passed
        ' control.
        oList.Items.Clear()

        While cont0 < cont

            oList.Items.Add(itensTmp(cont0))
            cont0 += 1

        End While


    End Sub
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Shallow copy: the cached Equipe, Pessoa and Usuario objects are shared, so a lazy reload
        ' through either copy changes the cached object for both.
        Return Me.MemberwiseClone
    End Function


    ''' <summary>
    ''' True only when CodFP has a value, the function loads, and its Integrante flag is True. A
    ''' null flag counts as False.
    ''' </summary>
    Public Shared Function EhFuncaoValidaParaIntegrante(ByVal CodFP As Nullable(Of Int32)) As Boolean
        Dim oFP As BOFuncaoProfissional = New BOFuncaoProfissional()
        If CodFP.HasValue AndAlso oFP.Carrega(CodFP.Value, Nothing) Then
            Return oFP.Integrante.GetValueOrDefault(False)
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Busca o integrante atual (deve estar em sua última equipe) do usuário passado no parametro
    ''' </summary>
    Public Shared Function PegaIntegrante(ByVal usuario As BOUsuario) As BOIntegrante
        ' Returns Nothing when the user has no person code or no matching row. Otherwise it
        ' returns the "*" member row of that person with the latest Datahora.
        If Not usuario.CodPessoa Is Nothing Then
            Dim oFiltro As FiltroIntegrante = New FiltroIntegrante()
            oFiltro.CodPessoa = usuario.CodPessoa
            oFiltro.Configuracao = "*"
            '-- 28/12/2020 - Inclusão de tolerância - buscando sempre o registro mais recente
            Dim oParToleranciaIntergante As New BOParametro()
            If oParToleranciaIntergante.CarregaAK1(eParametros.ParToleranciaIntegrante, Nothing, Nothing) Then
                ' A positive tolerance of N hours sets the filter's DataHoraI to the current time
                ' minus N hours. For example, 12 at 20:00 gives 08:00. Zero, a null value or a
                ' missing parameter leaves the filter unset.
                If oParToleranciaIntergante.ValorInt.GetValueOrDefault(0) > 0 Then
                    oFiltro.DataHoraI = BOMisc.DataHoraAtual(Nothing, Nothing).AddHours(-oParToleranciaIntergante.ValorInt.GetValueOrDefault())
                End If
            End If
            Dim lstIntegrante As List(Of BOIntegrante) = CarregaArray(oFiltro, 0, Nothing).ToList()
            ' Sorting by Datahora in descending order puts the most recent row first.
            Dim oLista As List(Of BOIntegrante) = lstIntegrante.OrderByDescending(Function(x) x.Datahora.Value).ToList()
            If oLista.Count > 0 Then
                Return oLista(0)
            End If
        End If
        Return Nothing
    End Function

End Class
