' Holds one outgoing bulletin-send record and moves it to and from the database through
' DBBoletimEnvio. The record carries an event, patient, hospital, destination e-mail, error count,
' status and times. The Carrega methods fill the fields and then keep a snapshot in _Clone, while
' Salva checks the required fields before handing the object to the data layer. The Evento,
' Paciente and Hospital properties load their related object lazily, and reload it whenever the
' stored code no longer matches the cached object's code. RegistraSucesso and RegistraErro update
' status, error count and registration time and then save at once, so every field Salva requires
' must already be filled.
Option Explicit On
Imports SyleNia
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports System.Windows.Forms
Imports SAPHPBO.Enumeradores

Public Class BOBoletimEnvio

    'Variaveis Estaticas

    Shared Property MaximoErros As Integer = 1

    'Variaveis Locais para armazenamento do estado do Objeto após Carrega / Salva
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' Snapshot taken by Clona after a successful load; it is Nothing after a failed load or after
    ''' ZeraObjeto.
    ''' </summary>
    Protected Friend _Clone As BOBoletimEnvio
    Protected Friend _CodBoletimEnvio As Nullable(Of Integer)
    Protected Friend _CodEvento As Nullable(Of Integer)
    ''' <summary>
    ''' Cached related objects for the Evento, Paciente and Hospital properties; Carrega and
    ''' ZeraObjeto reset each to Nothing and Clona never copies them, so each is rebuilt on its next
    ''' access.
    ''' </summary>
    Protected Friend _refCodEvento As BOEvento
    Protected Friend _CodHospital As Nullable(Of Integer)
    Protected Friend _refCodHospital As BOHospital
    Protected Friend _CodPaciente As Nullable(Of Integer)
    Protected Friend _refCodPaciente As BOPaciente
    Protected Friend _EmailDestino As String
    Protected Friend _Erros As Nullable(Of Integer)
    Protected Friend _Horario As Nullable(Of DateTime)
    Protected Friend _HorarioRegistro As Nullable(Of DateTime)
    Protected Friend _Mensagem As String
    Protected Friend _Situacao As Nullable(Of Integer)
    Protected Friend _Tstamp As Nullable(Of Integer)
    Public SaveAs As Boolean = False

    'Variaveis Publicas para BackupDeCarga
    Public Property CurrentDB As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    'Variaveis Públicas para armazenar os valores associados ao Objeto

    ''' ''' Cod Evento
    ''' ''' Int
    Public Property CodEvento As Nullable(Of Integer)
        Get
            Return _CodEvento
        End Get
        Set(value As Nullable(Of Integer))
            _CodEvento = value
        End Set
    End Property

    ''' ''' Referencia ao Objeto de Evento
    ''' ''' Int
    Public ReadOnly Property Evento As BOEvento
        Get
            'Verifica se o objeto não foi alocado ainda
            Dim bFlag As Boolean = False
            ' bFlag ends True whenever the cache must be rebuilt: there is no cached object yet,
            ' this record has no code, the cached object has no code, or the two codes differ.
            If _refCodEvento Is Nothing Then
                _refCodEvento = New BOEvento
                bFlag = True
            End If

            'Verifica se e preciso realizar a carga dos dados no objeto
            If bFlag = False And Not _CodEvento.HasValue Then
                bFlag = True
            End If
            If bFlag = False And Not _refCodEvento.CodEvento.HasValue Then
                bFlag = True
            End If
            If bFlag = False Then
                ' Reached only when both codes have values, so the .Value reads cannot fail; for
                ' example, _CodEvento 8 with a cached event of code 5 forces a reload with 8,
                ' while 5 and 5 returns the cached object untouched.
                If _refCodEvento.CodEvento.Value <> _CodEvento.Value Then
                    bFlag = True
                End If
            End If

            'Se necessário carrega os dados
            If bFlag Then
                ' Without a code, the property hands back a new, empty BOEvento instead of loading
                ' anything.
                If Not _CodEvento.HasValue Then
                    _refCodEvento = New BOEvento
                Else
                    _refCodEvento.Carrega(_CodEvento.Value)
                End If
            End If

            'retorna o objeto
            Return _refCodEvento
        End Get
    End Property

    ''' ''' Email Destino
    ''' ''' String(1000)
    Public Property EmailDestino As String
        Get
            Return _EmailDestino
        End Get
        Set(value As String)
            ' Nothing is accepted, but any text longer than 1000 characters, for example 1001, is
            ' rejected before it reaches the field, so stored values stay within 1000 characters.
            If value IsNot Nothing AndAlso value.Length > 1000 Then
                Throw New ApplicationException(
                   String.Format("EmailDestino só pode aceitar valores de até 1000 caracteres. O valor '{0}' não é válido.", value))
            End If
            _EmailDestino = value
        End Set
    End Property

    ''' ''' Cod Boletim Envio
    ''' ''' Int
    Public Property CodBoletimEnvio As Nullable(Of Integer)
        Get
            Return _CodBoletimEnvio
        End Get
        Set(value As Nullable(Of Integer))
            _CodBoletimEnvio = value
        End Set
    End Property

    ''' ''' Cod Paciente
    ''' ''' Int
    Public Property CodPaciente As Nullable(Of Integer)
        Get
            Return _CodPaciente
        End Get
        Set(value As Nullable(Of Integer))
            _CodPaciente = value
        End Set
    End Property

    ''' ''' Referencia ao Objeto de Paciente
    ''' ''' Int
    Public ReadOnly Property Paciente As BOPaciente
        Get
            'Verifica se o objeto não foi alocado ainda
            Dim bFlag As Boolean = False
            ' Same cache rule as Evento, keyed on CodPaciente.
            If _refCodPaciente Is Nothing Then
                _refCodPaciente = New BOPaciente
                bFlag = True
            End If

            'Verifica se e preciso realizar a carga dos dados no objeto
            If bFlag = False And Not _CodPaciente.HasValue Then
                bFlag = True
            End If
            If bFlag = False And Not _refCodPaciente.CodPaciente.HasValue Then
                bFlag = True
            End If
            If bFlag = False Then
                If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then
                    bFlag = True
                End If
            End If

            'Se necessário carrega os dados
            If bFlag Then
                If Not _CodPaciente.HasValue Then
                    _refCodPaciente = New BOPaciente
                Else
                    _refCodPaciente.Carrega(_CodPaciente.Value)
                End If
            End If

            'retorna o objeto
            Return _refCodPaciente
        End Get
    End Property

    ''' ''' Cod Hospital
    ''' ''' Int
    Public Property CodHospital As Nullable(Of Integer)
        Get
            Return _CodHospital
        End Get
        Set(value As Nullable(Of Integer))
            _CodHospital = value
        End Set
    End Property

    ''' ''' Referencia ao Objeto de Hospital
    ''' ''' Int
    Public ReadOnly Property Hospital As BOHospital
        Get
            'Verifica se o objeto não foi alocado ainda
            Dim bFlag As Boolean = False
            ' Same cache rule as Evento, keyed on CodHospital.
            If _refCodHospital Is Nothing Then
                _refCodHospital = New BOHospital
                bFlag = True
            End If

            'Verifica se e preciso realizar a carga dos dados no objeto
            If bFlag = False And Not _CodHospital.HasValue Then
                bFlag = True
            End If
            If bFlag = False And Not _refCodHospital.CodHospital.HasValue Then
                bFlag = True
            End If
            If bFlag = False Then
                If _refCodHospital.CodHospital.Value <> _CodHospital.Value Then
                    bFlag = True
                End If
            End If

            'Se necessário carrega os dados
            If bFlag Then
                If Not _CodHospital.HasValue Then
                    _refCodHospital = New BOHospital
                Else
                    _refCodHospital.Carrega(_CodHospital.Value)
                End If
            End If

            'retorna o objeto
            Return _refCodHospital
        End Get
    End Property

    ''' ''' Erros
    ''' ''' Int
    Public Property Erros As Nullable(Of Integer)
        Get
            Return _Erros
        End Get
        Set(value As Nullable(Of Integer))
            _Erros = value
        End Set
    End Property

    ''' ''' Horario
    ''' ''' Date
    Public Property Horario As Nullable(Of DateTime)
        Get
            Return _Horario
        End Get
        Set(value As Nullable(Of DateTime))
            _Horario = value
        End Set
    End Property

    ''' ''' Horario Registro
    ''' ''' DateTime
    Public Property HorarioRegistro As Nullable(Of DateTime)
        Get
            Return _HorarioRegistro
        End Get
        Set(value As Nullable(Of DateTime))
            _HorarioRegistro = value
        End Set
    End Property

    ''' ''' Mensagem
    ''' ''' String
    Public Property Mensagem As String
        Get
            Return _Mensagem
        End Get
        Set(value As String)
            _Mensagem = value
        End Set
    End Property

    ''' ''' Situacao
    ''' ''' Int
    Public Property Situacao As Nullable(Of Integer)
        Get
            Return _Situacao
        End Get
        Set(value As Nullable(Of Integer))
            _Situacao = value
        End Set
    End Property

    ''' ''' Tstamp
    ''' ''' Int
    Public Property Tstamp As Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(value As Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property


    'Função para zerar o Objeto
    Protected Sub ZeraObjeto()
        ' Clears every data field and cached object; the two strings become String.Empty rather
        ' than Nothing, and Salva still rejects that value for EmailDestino.
        _CodEvento = Nothing
        _refCodEvento = Nothing
        _CodBoletimEnvio = Nothing
        _CodPaciente = Nothing
        _refCodPaciente = Nothing
        _CodHospital = Nothing
        _refCodHospital = Nothing
        _EmailDestino = String.Empty
        _Erros = Nothing
        _Horario = Nothing
        _HorarioRegistro = Nothing
        _Situacao = Nothing
        _Mensagem = String.Empty
        _Tstamp = Nothing
        _Clone = Nothing
    End Sub

    'Carrega baseado  na PK
    Public Function Carrega(ByVal CodBoletimEnvio As Integer, Optional Trans As Object = Nothing) As Boolean
        Dim bRetorno As Boolean = False
        ' The data layer fills this instance's fields, and its result decides whether a snapshot
        ' is kept.
        bRetorno = DBBoletimEnvio.Carrega(Me, CodBoletimEnvio, Trans)
        ' The cached related objects are dropped so that the next Evento, Paciente or Hospital
        ' read loads them for the newly loaded codes.
        _refCodEvento = Nothing
        _refCodPaciente = Nothing
        _refCodHospital = Nothing
        If bRetorno Then
            ' The snapshot copies the state just loaded and is taken only on success.
            _Clone = Me.Clona
            Return bRetorno
        Else
            _Clone = Nothing
            Return bRetorno
        End If
    End Function

    'Carrega baseado  na AK1
    Public Function CarregaAK1(ByVal CodEvento As Nullable(Of Integer), Optional Trans As Object = Nothing) As Boolean
        Dim bRetorno As Boolean = False
        ' Loads by the alternate key CodEvento; the cached related objects are kept here, but the
        ' lazy getters still reload any object whose code differs from the loaded one.
        bRetorno = DBBoletimEnvio.CarregaAK1(Me, CodEvento, Trans)
        If bRetorno Then
            _Clone = Me.Clona
            Return bRetorno
        Else
            _Clone = Nothing
            Return bRetorno
        End If
    End Function

    'Carrega Array baseado em filtros
    Public Shared Function CarregaArray(Filtro As FiltroBoletimEnvio, Optional nMaxReg As Integer = 0, Optional database As eDatabases = eDatabases.Producao, Optional Trans As Object = Nothing) As BOBoletimEnvio()
        ' The database argument is passed to the data layer; a Nothing result is returned as it
        ' is, and otherwise each loaded element gets its own snapshot.
        Dim oRetorn As BOBoletimEnvio() = DBBoletimEnvio.CarregaArray(Filtro, nMaxReg, database, Trans)
        If oRetorn IsNot Nothing Then
            For i As Integer = 0 To oRetorn.Length - 1
                oRetorn(i)._Clone = oRetorn(i).Clona
            Next
        End If
        Return oRetorn
    End Function

    ' Salva um objeto na base de dados
    Public Sub Salva(Optional Trans As Object = Nothing)
        'Verifica o preenchimento dos campos obrigatórios
        If Not _CodEvento.HasValue Then
            ' The checks run in a fixed order and the first missing field throws, so nothing
            ' reaches DBBoletimEnvio unless CodEvento, CodPaciente, CodHospital, EmailDestino,
            ' Erros, Horario, HorarioRegistro and Situacao are all set; Mensagem, CodBoletimEnvio
            ' and Tstamp may be empty.
            Throw New ApplicationException("Cod Evento: Campo obrigatório não preenchido.")
        End If
        If Not _CodPaciente.HasValue Then
            Throw New ApplicationException("Cod Paciente : Campo obrigatório não preenchido.")
        End If
        If Not _CodHospital.HasValue Then
            Throw New ApplicationException("Cod Hospital : Campo obrigatório não preenchido.")
        End If
        ' VB string equality treats Nothing as equal to String.Empty, so both a missing address
        ' and an empty one fail here.
        If _EmailDestino = String.Empty Then
            Throw New ApplicationException("EmailDestino: Campo obrigatório não preenchido.")
        End If
        If Not _Erros.HasValue Then
            Throw New ApplicationException("Erros: Campo obrigatório não preenchido.")
        End If
        If Not _Horario.HasValue Then
            Throw New ApplicationException("Horario: Campo obrigatório não preenchido.")
        End If
        If Not _HorarioRegistro.HasValue Then
            Throw New ApplicationException("HorarioRegistro: Campo obrigatório não preenchido.")
        End If
        If Not _Situacao.HasValue Then
            Throw New ApplicationException("Situacao: Campo obrigatório não preenchido.")
        End If
        DBBoletimEnvio.Salva(Me, Trans)
    End Sub

    'Remove o objeto atual da base de dados
    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Verifica se o item já foi salvo
        If Not _CodBoletimEnvio.HasValue OrElse Not _Tstamp.HasValue Then
            ' A record lacking either CodBoletimEnvio or Tstamp is refused before the data layer
            ' is called.
            Throw New ApplicationException("Este registro ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBBoletimEnvio.Remove(Me, Trans)
    End Sub

    'Função para clonar um objeto
    Public Function Clona() As BOBoletimEnvio
        ' Copies the data fields and the current _Clone reference; _DefaultDB, SaveAs and the
        ' cached related objects are not copied, so the copy loads those objects on first access.
        Dim objNew As New BOBoletimEnvio
        objNew._Clone = _Clone
        objNew._CodBoletimEnvio = _CodBoletimEnvio
        objNew._CodEvento = _CodEvento
        objNew._CodHospital = _CodHospital
        objNew._CodPaciente = _CodPaciente
        objNew._EmailDestino = _EmailDestino
        objNew._Erros = _Erros
        objNew._Horario = _Horario
        objNew._HorarioRegistro = _HorarioRegistro
        objNew._Mensagem = _Mensagem
        objNew._Situacao = _Situacao
        objNew._Tstamp = _Tstamp
        Return objNew
    End Function


    ''' <summary>
    ''' Marks the record as sent, stamps HorarioRegistro with BOMisc.DataHoraAtual and then saves;
    ''' Salva's required-field checks still apply, so a record missing any of them throws after its
    ''' fields have already changed in memory.
    ''' </summary>
    Public Sub RegistraSucesso()
        Me.Situacao = eBoletimSituacaoEnvio.Enviado
        Me.HorarioRegistro = BOMisc.DataHoraAtual()
        Me.Salva()
    End Sub

    ''' <summary>
    ''' Counts one failed attempt, stores the message and time, and saves; Situacao turns to Erro
    ''' only once Erros reaches MaximoErros. For example, with MaximoErros 3, an Erros of 1 becomes
    ''' 2 and leaves Situacao unchanged, and the next call makes it 3 and sets Erro.
    ''' </summary>
    Public Sub RegistraErro(Mensagem As String)
        ' Erros must already have a value: lifted arithmetic keeps Nothing + 1 as Nothing, the
        ' comparison below is then not True, and Salva rejects the missing Erros.
        Me.Erros += 1
        If Me.Erros >= MaximoErros Then
            Me.Situacao = eBoletimSituacaoEnvio.Erro
        End If

        Me.HorarioRegistro = BOMisc.DataHoraAtual()
        Me.Mensagem = Mensagem
        Me.Salva()

    End Sub

End Class
