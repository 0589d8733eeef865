Imports System.Collections.Generic
Imports System.Windows.Forms
Imports SyleNia
Imports TeldeRex

Imports SAPHPBO

''' <summary>
''' A shift holds its unit codes, professional role, weekday or hours-on/rest pattern and staff
''' count. Lazy lookups of related objects go through the BOEscalaGeracao passed to the constructor.
''' </summary>
Public Class BOTurno
    ''' <summary>
    ''' Base is the first member, so its value is 0.
    ''' </summary>
    Public Enum enumTipoEntidade
        [Base]
        Central
        Equipe
        Hospital
    End Enum

    ''' <summary>
    ''' When several lotação codes are set, the first one checked wins, in the order Base, Central,
    ''' Equipe, Hospital.
    ''' </summary>
    Public ReadOnly Property TipoEntidadeTurno() As BOTurno.enumTipoEntidade
        Get
            If Me._LotacaoCodBase IsNot Nothing Then Return enumTipoEntidade.Base

            If Me._LotacaoCodCentral IsNot Nothing Then Return enumTipoEntidade.Central

            If Me._LotacaoCodEquipe IsNot Nothing Then Return enumTipoEntidade.Equipe

            If Me._LotacaoCodHosp IsNot Nothing Then Return enumTipoEntidade.Hospital
        End Get
    End Property

    ''' <summary>
    ''' The member order fixes the values: Turno_Horario_Dia is 0 and Turno_Horas_Corridos is 1.
    ''' Stored rows hold these numbers, so reordering these members
    ''' changes their behaviour.
    ''' </summary>
    Enum enumTipoTurno

        Turno_Horario_Dia

        Turno_Horas_Corridos

    End Enum

    Public ReadOnly Property Descricao() As String
        Get
            Dim ReportString As String = ""

            If Me.CodFp IsNot Nothing Then
                ' The description is built in a fixed order: role, central, base, team, hospital,
                ' then either the schedule and weekdays or the hours-on/rest pair.
                ReportString = ReportString & DBFuncaoProfissional.Valor2Texto(CodFp) & ", "

            End If

            If Me.LotacaoCodCentral IsNot Nothing Then
                ReportString = ReportString & DBCentral.Valor2Texto(LotacaoCodCentral) & ", "

            End If

            If Me.LotacaoCodBase IsNot Nothing Then
                ReportString = ReportString & DBBase.Valor2Texto(LotacaoCodBase) & ", "

            End If

            If Me.LotacaoCodEquipe IsNot Nothing Then
                ReportString = ReportString & DBEquipe.Valor2Texto(LotacaoCodEquipe) & ", "

            End If

            If Me.LotacaoCodHosp IsNot Nothing Then
                ReportString = ReportString & DBHospital.Valor2Texto(LotacaoCodHosp) & ", "

            End If

            ' TipoTurno is nullable. When it is Nothing, both comparisons yield Nothing, which If
            ' treats as False, so neither the day part nor the hours part is added.
            If Me.TipoTurno = enumTipoTurno.Turno_Horario_Dia Then
                'dia

                ReportString = ReportString & DBTurnoHorario.Valor2Texto(CodTurnosHorarios, BOTurnoHorario.enumTipoDescricao.Abreviada) & ", "

                If Me.Segunda = True Then

                    ' Indexes passed to DescricaoDiaSemana start at Monday as 0 and end at Sunday
                    ' as 6. The .NET DayOfWeek enumeration numbers Sunday as 0, so the two
                    ' numberings must not be mixed.
                    ReportString = ReportString & DescricaoDiaSemana(0) & ", "

                End If

                If Me.Terca = True Then

                    ReportString = ReportString & DescricaoDiaSemana(1) & ", "

                End If

                If Me.Quarta = True Then

                    ReportString = ReportString & DescricaoDiaSemana(2) & ", "

                End If

                If Me.Quinta = True Then

                    ReportString = ReportString & DescricaoDiaSemana(3) & ", "

                End If

                If Me.Sexta = True Then

                    ReportString = ReportString & DescricaoDiaSemana(4) & ", "

                End If

                If Me.Sabado = True Then

                    ReportString = ReportString & DescricaoDiaSemana(5) & ", "

                End If

                If Me.Domingo = True Then

                    ReportString = ReportString & DescricaoDiaSemana(6) & ", "

                End If

            End If

            If Me.TipoTurno = BOTurno.enumTipoTurno.Turno_Horas_Corridos Then
                '24hrs
                ReportString = ReportString & DuracaoTurno.ToString & "hrs/" & TempoDescanso.ToString & "hrs, "

            End If

            ' Every appended piece ends with ", ", and trimming the last two characters drops the
            ' final separator. For example, "Medic, Central A, " becomes "Medic, Central A".
            If ReportString.Length < 2 Then Return ReportString
            Return ReportString.Substring(0, ReportString.Length - 2)

        End Get
    End Property

    ''' <summary>
    ''' New objects point at the production database until CurrentDB is changed.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    ''' <summary>
    ''' This is fetched from the cache on every read and is not stored in the object.
    ''' </summary>
    Public ReadOnly Property TurnoHorario() As BOTurnoHorario
        Get
            Return BOTurnoHorario.CarregaCache(CodTurnosHorarios)
        End Get
    End Property

    ''' <summary>
    ''' Lista os turnos conforme os parametros de pesquisa:<br></br>
    ''' </summary>
    ''' <param name="Filtro"></param>
    ''' <returns></returns>
    ''' <remarks>Essa procedure não valida regras de negocio ao carregar (Trans="N")</remarks>
    Public Shared Function CarregaArray(Filtro As FiltroTurno, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As BOTurno()
        Return DBTurno.CarregaArray(Filtro, nMaxReg, Trans)

    End Function


    ''' <summary>
    ''' The return type is not declared, so this returns Object holding a Boolean. A flag that is
    ''' Nothing compares to Nothing, which If treats as False, so that day counts as not worked.
    ''' </summary>
    Public Function DiaDaSemanaSuportado(CurrentDate As Date)

        If Me.Segunda = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Monday Then
                Return True
            End If
        End If

        If Me.Terca = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Tuesday Then
                Return True
            End If
        End If

        If Me.Quarta = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Wednesday Then
                Return True
            End If
        End If

        If Me.Quinta = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Thursday Then
                Return True
            End If
        End If

        If Me.Sexta = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Friday Then
                Return True
            End If
        End If

        If Me.Sabado = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Saturday Then
                Return True
            End If
        End If

        If Me.Domingo = True Then
            If CurrentDate.DayOfWeek = DayOfWeek.Sunday Then
                Return True
            End If
        End If

        Return False


    End Function


    Protected Friend _Ativo As Boolean?
    ''' <summary>
    '''  A vigêcnia do turno é registrada pelos SDs nos campos:
    ''' <br>Turnos_Inclusoes.Dt_Inclu</br>
    ''' <br>e Turnos_Inclusoes.Dt_Alter</br>
    ''' </summary>
    Public Property Ativo() As Boolean?
        Get
            Return _Ativo
        End Get
        Set(value As Boolean?)
            _Ativo = value
        End Set
    End Property

    Protected Friend _DuracaoTurno As Integer?
    ''' <summary>
    '''Duração em horas do turno
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DuracaoTurno() As Integer?
        Get
            ' The duration is cached lazily from the linked schedule the first time it is read.
            ' After that, the stored value is returned even if CodTurnosHorarios changes, until a
            ' new value is assigned.
            If Me._DuracaoTurno Is Nothing Then
                Me._DuracaoTurno = Me.TurnoHorario.Duracao

            End If
            Return Me._DuracaoTurno

        End Get
        Set(value As Integer?)
            Me._DuracaoTurno = value

        End Set
    End Property


    Protected Friend _TipoTurno As enumTipoTurno?
    Public Property TipoTurno() As enumTipoTurno?
        Get
            Return _TipoTurno
        End Get
        Set(value As enumTipoTurno?)
            _TipoTurno = value
        End Set
    End Property


    Public Shared Function DescricaoDiaSemana(valorSemana As Integer) As String
        Return DBTurno.DescricaoDiaSemana(valorSemana)

    End Function


    ''' <summary>
    ''' The weekday flags start as False, so an unset day means the shift is not worked that day.
    ''' </summary>
    Protected Friend _Segunda As Boolean? = False
    Public Property Segunda() As Boolean?
        Get
            Return _Segunda
        End Get
        Set(value As Boolean?)
            _Segunda = value
        End Set
    End Property


    Protected Friend _Terca As Boolean? = False
    Public Property Terca() As Boolean?
        Get
            Return _Terca
        End Get
        Set(value As Boolean?)
            _Terca = value
        End Set
    End Property


    Protected Friend _Quarta As Boolean? = False
    Public Property Quarta() As Boolean?
        Get
            Return _Quarta
        End Get
        Set(value As Boolean?)
            _Quarta = value
        End Set
    End Property


    Protected Friend _Quinta As Boolean? = False
    Public Property Quinta() As Boolean?
        Get
            Return _Quinta
        End Get
        Set(value As Boolean?)
            _Quinta = value
        End Set
    End Property


    Protected Friend _Sexta As Boolean? = False
    Public Property Sexta() As Boolean?
        Get
            Return _Sexta
        End Get
        Set(value As Boolean?)
            _Sexta = value
        End Set
    End Property


    Protected Friend _Sabado As Boolean? = False
    Public Property Sabado() As Boolean?
        Get
            Return _Sabado
        End Get
        Set(value As Boolean?)
            _Sabado = value
        End Set
    End Property


    Protected Friend _Domingo As Boolean? = False
    Public Property Domingo() As Boolean?
        Get
            Return _Domingo
        End Get
        Set(value As Boolean?)
            _Domingo = value
        End Set
    End Property


    Protected Friend _CodCentral As Integer?
    ''' <summary>
    '''Central na qual o funcionário está alocado a trabalhar neste turno quando escalado
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CodCentral() As Integer?
        Get
            Return _CodCentral
        End Get
        Set(value As Integer?)
            _CodCentral = value
        End Set
    End Property

    Protected Friend _CodHospital As Integer?

    Protected Friend _CodTurnosHorarios As Integer?
    Public Property CodTurnosHorarios() As Integer?
        Get
            Return _CodTurnosHorarios
        End Get
        Set(value As Integer?)
            _CodTurnosHorarios = value
        End Set
    End Property

    Protected Friend _refCodCentral As BOCentral
    Public ReadOnly Property Central() As BOCentral
        Get
            ' The reference objects below are resolved once through the BOEscalaGeracao given to
            ' the constructor and then kept. They need that context to be set.
            If Me._refCodCentral Is Nothing Then
                If _CodCentral Is Nothing Then Return Nothing
                Me._refCodCentral = _theEscalasGeracao.CacheCentral(_CodCentral)

            End If
            Return Me._refCodCentral
        End Get
    End Property

    Public ReadOnly Property Hospital() As BOHospital
        Get
            If Me._refLotacaoCodHosp Is Nothing Then
                If _LotacaoCodHosp Is Nothing Then Return Nothing
                Me._refLotacaoCodHosp = _theEscalasGeracao.CacheHospital(_LotacaoCodHosp)

            End If
            Return Me._refLotacaoCodHosp
        End Get
    End Property

    Protected Friend _theEscalasGeracao As BOEscalaGeracao

    Protected Friend _CodFp As Integer?
    ''' <summary>
    '''Código da Função Profissional à qual o turno se destina
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CodFp() As Integer?
        Get
            Return _CodFp
        End Get
        Set(value As Integer?)
            _CodFp = value
        End Set
    End Property


    Protected Friend _refCodFp As BOFuncaoProfissional
    Public ReadOnly Property FuncaoProfissional() As BOFuncaoProfissional
        Get
            If Me._refCodFp Is Nothing Then
                If _CodFp Is Nothing Then Return Nothing
                Me._refCodFp = _theEscalasGeracao.CacheFuncaoProfissional(_CodFp)

            End If
            Return Me._refCodFp
        End Get
    End Property


    Protected Friend _CodTurno As Integer?
    ''' <summary>
    '''Identificação única do turno cadastrado nesta central, com base em sua função profissional e jornada médica
    ''' </summary>
    ''' <remarks></remarks>
    Public Property CodTurno() As Integer?
        Get
            Return _CodTurno
        End Get
        Set(value As Integer?)
            _CodTurno = value
        End Set
    End Property


    Protected Friend _LotacaoCodBase As Integer?
    ''' <summary>
    '''Foi mantido o campo uma vez que, ao importar do IMP, alguns colaboradores 
    '''possuíam registro de alocação somente a nível base (por via de conseguinte 
    '''também, O CPF não pode ser vinculado ao banco de dados de produção, pois há 
    '''risco de que cpf e endereço fossem herdados por outros colaboradores que 
    '''não aqueles co-dependentes do sistema de assistência.
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LotacaoCodBase() As Integer?
        Get
            Return _LotacaoCodBase
        End Get
        Set(value As Integer?)
            _LotacaoCodBase = value
        End Set
    End Property


    Protected Friend _refLotacaoCodBase As BOBase

    Public ReadOnly Property Base() As BOBase
        Get
            If Me._refLotacaoCodBase Is Nothing Then
                If _LotacaoCodBase Is Nothing Then Return Nothing
                Me._refLotacaoCodBase = _theEscalasGeracao.CacheBase(_LotacaoCodBase)

            End If
            Return Me._refLotacaoCodBase
        End Get
    End Property


    Protected Friend _LotacaoCodCentral As Integer?
    ''' <summary>
    '''Vazio quando o funcionario trabalha somente em nivel base
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LotacaoCodCentral() As Integer?
        Get
            Return _LotacaoCodCentral
        End Get
        Set(value As Integer?)
            _LotacaoCodCentral = value
        End Set
    End Property

    Protected Friend _refLotacaoCodCentral As BOCentral

    Public ReadOnly Property CentralLotacao() As BOCentral
        Get
            If Me._refLotacaoCodCentral Is Nothing Then
                If _LotacaoCodCentral Is Nothing Then Return Nothing
                Me._refLotacaoCodCentral = _theEscalasGeracao.CacheCentral(_LotacaoCodCentral)

            End If
            Return Me._refLotacaoCodCentral
        End Get
    End Property


    Protected Friend _LotacaoCodEquipe As Integer?
    ''' <summary>
    '''Equipe onde o turno pertence 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LotacaoCodEquipe() As Integer?
        Get
            Return _LotacaoCodEquipe
        End Get
        Set(value As Integer?)
            _LotacaoCodEquipe = value
        End Set
    End Property


    Protected Friend _refLotacaoCodEquipe As BOEquipe

    Public ReadOnly Property Equipe() As BOEquipe
        Get
            If Me._refLotacaoCodEquipe Is Nothing Then
                If _LotacaoCodEquipe Is Nothing Then Return Nothing
                Me._refLotacaoCodEquipe = _theEscalasGeracao.CacheEquipe(_LotacaoCodEquipe)

            End If
            Return Me._refLotacaoCodEquipe
        End Get
    End Property


    Protected Friend _LotacaoCodHosp As Integer?
    ''' <summary>
    '''Hospital onde o turno pertence 
    ''' </summary>
    ''' <remarks></remarks>
    Public Property LotacaoCodHosp() As Integer?
        Get
            Return _LotacaoCodHosp
        End Get
        Set(value As Integer?)
            _LotacaoCodHosp = value
        End Set
    End Property


    Protected Friend _refLotacaoCodHosp As BOHospital


    Protected Friend _Observacoes As String
    ''' <summary>
    '''observações do turno se aplicável
    ''' </summary>
    ''' <remarks></remarks>
    Public Property Observacoes() As String
        Get
            Return _Observacoes
        End Get
        Set(value As String)
            ' The limit is 500 characters. A 500-character text is accepted and a 501-character
            ' text is rejected, and the message includes the rejected text.
            If value IsNot Nothing AndAlso value.Length > 500 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTurnosColOBSERVACOES"), "500", value))
            End If
            _Observacoes = value
        End Set
    End Property


    Protected Friend _QtdProf As Integer?
    ''' <summary>
    '''Numero de profissionais necessários para cumprir este turno
    ''' </summary>
    ''' <remarks></remarks>
    Public Property QtdProf() As Integer?
        Get
            Return _QtdProf
        End Get
        Set(value As Integer?)
            _QtdProf = value
        End Set
    End Property


    Protected Friend _TempoDescanso As Integer?
    Public Property TempoDescanso() As Integer?
        Get
            Return _TempoDescanso
        End Get
        Set(value As Integer?)
            _TempoDescanso = value
        End Set
    End Property

    Protected Friend _CodEscalaAbreviatura As Integer?
    Public Property CodEscalaAbreviatura() As Integer?
        Get
            Return _CodEscalaAbreviatura
        End Get
        Set(value As Integer?)
            _CodEscalaAbreviatura = value
        End Set
    End Property


    ''' <summary>
    ''' This is looked up on each read from CodEscalaAbreviatura.
    ''' </summary>
    Public ReadOnly Property EscalaAbreviatura() As String
        Get
            Return BOEscalaAbreviatura.GetAbreviaturaAtual(Me.CodEscalaAbreviatura)
        End Get
    End Property

    Protected Friend _Tstamp As Integer?
    ''' <summary>
    ''' <br>Campo Interno de versionamento</br>
    ''' <br>Esse campo é utilizado para detectar mudanças de registro durante a manipulação de registros</br>
    ''' <br>Ex. Enquanto um usuário edita um registro outro usuário grava o mesmo registro</br>
    ''' <br>Ao Gravar o outro usuário teria sua alteração sobreposta sem saber, o campo Tstamp previne isso.</br>
    ''' </summary>	
    ''' <remarks>NÃO deve ser exposto na interface com o Usário</remarks>
    Public Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property


    ''' <summary>
    ''' This resets the object to an empty state. Observacoes becomes an empty string rather than
    ''' Nothing, so it can still be read as text.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Ativo = Nothing
        _CodCentral = Nothing
        _refCodCentral = Nothing
        _CodFp = Nothing
        _refCodFp = Nothing
        _CodTurno = Nothing
        _LotacaoCodBase = Nothing
        _refLotacaoCodBase = Nothing
        _LotacaoCodCentral = Nothing
        _refLotacaoCodCentral = Nothing
        _LotacaoCodEquipe = Nothing
        _refLotacaoCodEquipe = Nothing
        _LotacaoCodHosp = Nothing
        ' Assigning the field directly skips the length check in the Observacoes setter.
        _Observacoes = String.Empty
        _QtdProf = Nothing
        _TempoDescanso = Nothing
        _Tstamp = Nothing
        _CodTurnosHorarios = Nothing
    End Sub

    ''' <summary>
    ''' Preenche o ListBox oList com um ListItem para cada turno retornado de acordo com um conjunto de parametros de pesquisa<br></br>
    ''' </summary>
    ''' <param name="oLista"></param>
    ''' <param name="Filtros"></param>
    ''' <returns></returns>
    ''' <remarks>Essa procedure não valida regras de negocio ao carregar (Trans="N")</remarks>
    Public Shared Function CarregaFiltro(ByVal oLista As Object, ByVal Filtros As FiltroTurno) As Boolean

        Return DBTurno.CarregaFiltro(oLista, Filtros)

    End Function

    ''' <summary>
    ''' Le um turno no BD ao qual corresponde o atributo CodTurno
    ''' Depois de lido o BD é possivel acessar as propriedades do objeto para manipulação.<br>
    ''' CodTurno (Chave):</br> Identificação única do turno cadastrado nesta central, com base em sua função profissional e jornada médica<br>Integer</br>
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks>
    '''- Essa procedure NÃO valida regras de negocio ao carregar (Trans="N")<br></br>
    ''' - Expande as classes do PO relacionadas.<br></br>
    ''' </remarks>
    Public Function Carrega(ByVal CodTurno As Integer, Optional ByVal Trans As Object = Nothing) As Boolean

        ' Cached reference objects are cleared after loading so that the lazy properties resolve
        ' them again for the newly loaded codes.
        Dim rtn As Boolean = DBTurno.Carrega(Me, CodTurno, Trans)
        Me._refCodCentral = Nothing
        Me._refCodFp = Nothing
        Me._refLotacaoCodBase = Nothing
        Me._refLotacaoCodCentral = Nothing
        Me._refLotacaoCodEquipe = Nothing
        Me._refLotacaoCodHosp = Nothing

        Return rtn

    End Function

    ''' <summary>
    ''' Preenche um ListBox oList com objetos turno que atendem a um Filtro de pesquisa e não fazem parte de um outro conjunto (oExceptionList) de pesquisa
    ''' <br></br>Pode ser usado para fins Trans="N"<br></br>
    ''' </summary>
    ''' <param name="oList">Nome do Objeto ListBox oList ao qual serão carrgados os turnos encontrados</param>
    ''' <param name="Filtro">Objeto do tipo FiltroTurno <br></br>Utilizado para definir os parametros de entrada da pesquisa sql. Alguns métodos/procedures adicionais podem estar disponíveis:
    ''' <br>Filtro.setParam</br>
    ''' <br>Filtro.setOrdem</br>
    ''' <br>Filtro.setFiltro</br>
    ''' <br>Filtro.limpa</br>
    ''' <br>FiltroTurno.Ativo as boolean? </br>
    ''' <br>FiltroTurno.CodCentral as Integer? </br>
    ''' <br>FiltroTurno.CodFp as Integer? </br>
    ''' <br>FiltroTurno.CodTurnosHorarios as Integer? </br>
    ''' <br>FiltroTurno.CodTurno as Integer? </br>
    ''' <br>FiltroTurno.LotacaoCodBase as Integer? </br>
    ''' <br>FiltroTurno.LotacaoCodCentral as Integer? </br>
    ''' <br>FiltroTurno.LotacaoCodEquipe as Integer? </br>
    ''' <br>FiltroTurno.LotacaoCodHosp as Integer? </br>
    ''' <br>FiltroTurno.Observacoes as string </br>
    ''' <br>FiltroTurno.QtdProf as Integer? </br>
    ''' <br>FiltroTurno.TempoDescanso as Integer? </br>
    ''' <br>FiltroTurno.Tstamp as Integer? </br>
    ''' </param>
    ''' <param name="oExceptionList">Nome do Objeto ListBox oList que possui um conjunto de Chaves de Pesquisa para controle a exceção da pesquisa Filtro.</param>
    ''' <remarks>Essa procedure NÃO valida regras de negocio ao carregar (Trans="N")</remarks>
    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTurno, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)

        DBTurno.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)

    End Sub

    ''' <summary>
    ''' <br>Salva o registro oSelf</br>
    ''' Possíveis Críticas:
    ''' <br>1 - Se Atributos obrigatórios nao forem preenchidos (ver VB.net Null Exception)</br> 
    ''' <br>2 - Se já existe um objeto BOTurno com a chave primária igual a </br> 
    ''' - Self.CodTurno = { }
    ''' </summary>
    ''' <param name="Trans">Se esta é uma transação de IMPORT, obtida por: New Import(refApp, DefaultDB).objeto BOTurno
    ''' defaut=nothing</param>
    ''' <return>ApplicationException ( SE Já existe um objeto BOTurno com a chave primária igual a  - Self.CodTurno = { })</return>
    ''' <remarks>Esta classe teve seu Insert-Update automatizado pela ferramenta NextProcess
    ''' <br>Obs: itens entre {} são atributos do objeto BOTurno</br></remarks>

    Public Sub Salva(Optional ByVal Trans As Object = Nothing)

        Dim filtro As New FiltroTurno
        Dim result As New TListBox
        Dim ListaExceção As New TListBox


        filtro.CodFp = CodFp
        filtro.CodCentral = CodCentral
        filtro.LotacaoCodBase = LotacaoCodBase
        filtro.LotacaoCodEquipe = LotacaoCodEquipe
        filtro.LotacaoCodHosp = LotacaoCodHosp
        filtro.CodTurnosHorarios = CodTurnosHorarios

        ' Only the fields that define the chosen pattern are part of the duplicate key. Weekday
        ' flags count only for day shifts, and duration and rest count only for hours-on shifts.
        Select Case TipoTurno
            Case enumTipoTurno.Turno_Horario_Dia

                filtro.Segunda = Segunda
                filtro.Terca = Terca
                filtro.Quarta = Quarta
                filtro.Quinta = Quinta
                filtro.Sexta = Sexta
                filtro.Sabado = Sabado
                filtro.Domingo = Domingo

            Case enumTipoTurno.Turno_Horas_Corridos

                filtro.TempoDescanso = TempoDescanso

                ' Reading DuracaoTurno here fills _DuracaoTurno from TurnoHorario when it was
                ' empty, so the required-field check further down sees that value rather than the
                ' empty field.
                filtro.Duracao = DuracaoTurno

        End Select

        ' The shift's own key goes into the exception list so that saving an existing shift does
        ' not find itself as a duplicate. A new shift has no CodTurno, so the list stays empty and
        ' every match counts.
        If CodTurno Is Nothing = False Then
            Dim item As New ListItem(CodTurno.ToString, CodTurno.ToString)
            ListaExceção.Items.Add(item)
        End If

        ' The duplicate search runs before the required-field checks, but its result is only
        ' tested at the end, so a missing field is reported ahead of a duplicate.
        CarregaListaAK1Excecao(result, filtro, ListaExceção, 0, Trans, CurrentDB)

        ' At least one of the four lotação codes must be set. All four are evaluated because And
        ' does not short-circuit.
        If Me._LotacaoCodEquipe Is Nothing And Me._LotacaoCodCentral Is Nothing And Me._LotacaoCodBase Is Nothing And Me._LotacaoCodHosp Is Nothing Then

            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColCOD_CENTRAL")))

        End If

        If Me._Ativo Is Nothing Then

            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))

        End If

        If Me._CodFp Is Nothing Then

            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColCOD_FP")))

        End If

        If Me._QtdProf Is Nothing Then

            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColQTD_PROF")))

        End If
        ' Only exactly zero is rejected here. A missing value was already rejected above.
        If Me._QtdProf = 0 Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioValorinvalido"), ML.Valor("frmTurnosColQTD_PROF")))
        End If

        If Me._CodCentral Is Nothing Then

            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))

        ElseIf Me._TipoTurno Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))

        Else
            ' Turno_Horas_Corridos and any other value than Turno_Horario_Dia fall into Case
            ' Else and require rest time and duration.
            Select Case Me._TipoTurno
                Case enumTipoTurno.Turno_Horario_Dia
                    If Me._CodTurnosHorarios Is Nothing Then
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))
                    End If
                    ' A weekday that is False or Nothing counts as not worked, so this check fires
                    ' when none of the seven is selected.
                    If Not Me._Segunda.GetValueOrDefault() And Not Me._Terca.GetValueOrDefault() And Not Me._Quarta.GetValueOrDefault() And Not Me._Quinta.GetValueOrDefault() _
                        And Not Me._Sexta.GetValueOrDefault() And Not Me._Sabado.GetValueOrDefault() And Not Me._Domingo.GetValueOrDefault() Then
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))
                    End If

                Case Else

                    ' The check reads the field, not the property, so no duration is loaded from
                    ' the schedule at this point.
                    If Me._TempoDescanso Is Nothing Then _
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))
                    If Me._DuracaoTurno Is Nothing Then _
                        Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosColATIVO")))
            End Select

        End If

        ' Any row returned by the search, apart from the shift's own key, means another shift
        ' already has the same unit, role, schedule and pattern.
        If result.Items.Count > 0 Then

            Throw New ApplicationException("Já existe um cadastro de turno com os dados informados")

        End If

        If CodEscalaAbreviatura Is Nothing = False Then
            filtro.CodEscalaAbreviatura = CodEscalaAbreviatura
        End If

        DBTurno.Salva(Me, Trans)

    End Sub

    ''' <summary>
    ''' <Br>Remove o registro, baseado nas chaves primárias</br> 
    ''' <br>ApplicationException ( SE o registro BOTurno não existir - Select * from with (nolock) TURNOS where CodTurno=self.CodTurno).</br>
    ''' <br>ApplicationException ( SE existir um  Error ao tentar remover o registro - Remove não pode ter filtro >>Self.</br> 
    ''' </summary>
    ''' <param name="Trans">Se esta é uma transação de IMPORT, obtida por: New Import(refApp, DefaultDB).objeto BOTurno
    ''' defaut=nothing</param>
    ''' <return>ApplicationException ( SE o registro BOTurno não existir - Select * from with (nolock) TURNOS where CodTurno=self.CodTurno).</return>
    Public Sub Remove(Optional ByVal Trans As Object = Nothing)

        ' Both the key and the version stamp must be present, so a shift built in memory that was
        ' never loaded or saved cannot be removed.
        If Me._CodTurno Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),
                                                         ML.Valor("TabTURNOSSingular").ToLower))
        End If

        If Me._Tstamp Is Nothing Then
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"),
                                                         ML.Valor("TabTURNOSSingular").ToLower))
        End If

        DBTurno.Remove(Me, Trans)

    End Sub

    ''' <summary>
    ''' The generation context is stored and used by Central, Hospital, Base, CentralLotacao, Equipe
    ''' and FuncaoProfissional to resolve their codes.
    ''' </summary>
    Public Sub New(ByRef theEscalasGeracao As BOEscalaGeracao)

        MyBase.New()
        _theEscalasGeracao = theEscalasGeracao
    End Sub


End Class
