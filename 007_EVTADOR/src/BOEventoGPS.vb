''' <summary>
''' Holds one GPS record tied to an event and passes it to DBEventoGPS for loading, listing, saving
''' and removal. The record has a timestamp, device identifier, latitude and longitude for the
''' vehicle, and the same four for the team. Unlike BOBoletimEnvio, it defaults to the DataWarehouse
''' database and keeps no snapshot after loading. The identifier setters reject text longer than 100
''' characters. Salva requires only CodEvento and wraps every failure, the missing-code check and
''' any data-layer error alike, in one ApplicationException with the original as its inner
''' exception, while Remove needs CodEventoGPS set before it calls the data layer.
''' </summary>
Public Class BOEventoGPS

    'Variaveis Locais para armazenamento do estado do Objeto após Carrega / Salva
    Protected Friend _DefaultDB As eDatabases = eDatabases.DataWarehouse
    Protected Friend _CodEvento As Nullable(Of Integer)
    Protected Friend _CodEventoGPS As Nullable(Of Integer)
    Protected Friend _DatahoraVeiculo As Nullable(Of DateTime)
    Protected Friend _GpsIdVeiculo As String
    Protected Friend _GpsLatVeiculo As Nullable(Of Single)
    Protected Friend _GpsLongVeiculo As Nullable(Of Single)
    Protected Friend _DatahoraEquipe As Nullable(Of DateTime)
    Protected Friend _GpsIdEquipe As String
    Protected Friend _GpsLatEquipe As Nullable(Of Single)
    Protected Friend _GpsLongEquipe As Nullable(Of Single)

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

    ''' ''' Cod Evento GPS
    ''' ''' Int
    Public Property CodEventoGPS As Nullable(Of Integer)
        Get
            Return _CodEventoGPS
        End Get
        Set(value As Nullable(Of Integer))
            _CodEventoGPS = value
        End Set
    End Property

    ''' ''' Datahora Veículo
    ''' ''' Date
    Public Property DatahoraVeiculo As Nullable(Of DateTime)
        Get
            Return _DatahoraVeiculo
        End Get
        Set(value As Nullable(Of DateTime))
            _DatahoraVeiculo = value
        End Set
    End Property

    ''' ''' GpsIdVeículo
    ''' ''' String(100)
    Public Property GpsIdVeiculo As String
        Get
            Return _GpsIdVeiculo
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(
                    String.Format("GpsIdVeiculo só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _GpsIdVeiculo = value
        End Set
    End Property

    ''' ''' GPS Latitude Veículo
    ''' ''' Float
    Public Property GpsLatVeiculo As Nullable(Of Single)
        Get
            Return _GpsLatVeiculo
        End Get
        Set(value As Nullable(Of Single))
            _GpsLatVeiculo = value
        End Set
    End Property

    ''' ''' GPS Long Veículo
    ''' ''' Float
    Public Property GpsLongVeiculo As Nullable(Of Single)
        Get
            Return _GpsLongVeiculo
        End Get
        Set(value As Nullable(Of Single))
            _GpsLongVeiculo = value
        End Set
    End Property

    ''' ''' Datahora Equipe
    ''' ''' Date
    Public Property DatahoraEquipe As Nullable(Of DateTime)
        Get
            Return _DatahoraEquipe
        End Get
        Set(value As Nullable(Of DateTime))
            _DatahoraEquipe = value
        End Set
    End Property

    ''' ''' GpsIdEquipe
    ''' ''' String(100)
    Public Property GpsIdEquipe As String
        Get
            Return _GpsIdEquipe
        End Get
        Set(value As String)
            If value.Length > 100 Then
                Throw New ApplicationException(
                    String.Format("GpsIdEquipe só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _GpsIdEquipe = value
        End Set
    End Property

    ''' ''' GPS Latitude Equipe
    ''' ''' Float
    Public Property GpsLatEquipe As Nullable(Of Single)
        Get
            Return _GpsLatEquipe
        End Get
        Set(value As Nullable(Of Single))
            _GpsLatEquipe = value
        End Set
    End Property

    ''' ''' GPS Long Equipe
    ''' ''' Float
    Public Property GpsLongEquipe As Nullable(Of Single)
        Get
            Return _GpsLongEquipe
        End Get
        Set(value As Nullable(Of Single))
            _GpsLongEquipe = value
        End Set
    End Property


    'Função para zerar o Objeto
    Protected Sub ZeraObjeto()
        _CodEvento = Nothing
        _CodEventoGPS = Nothing
        _DatahoraVeiculo = Nothing
        _GpsIdVeiculo = String.Empty
        _GpsLatVeiculo = Nothing
        _GpsLongVeiculo = Nothing
        _DatahoraEquipe = Nothing
        _GpsIdEquipe = String.Empty
        _GpsLatEquipe = Nothing
        _GpsLongEquipe = Nothing
    End Sub


    Public Function Carrega(ByVal codEventoGPS As Integer, Optional trans As Object = Nothing) As Boolean
        Return DBEventoGPS.Carrega(Me, codEventoGPS, trans)
    End Function

    Public Function CarregaAK1(ByVal codEvento As Integer, Optional trans As Object = Nothing) As Boolean
        Return DBEventoGPS.CarregaAK1(Me, codEvento, trans)
    End Function

    'Carrega lista baseado em filtros
    Public Shared Function CarregaList(Filtro As FiltroEventoGPS, Optional nMaxReg As Integer = 0, Optional Trans As Object = Nothing) As List(Of BOEventoGPS)
        Return DBEventoGPS.CarregaList(Filtro, nMaxReg, Trans)
    End Function

    ' Salva um objeto na base de dados
    Public Sub Salva(Optional Trans As Object = Nothing)
        Try
            'Verifica o preenchimento dos campos obrigatórios
            If Not CodEvento.HasValue Then
                Throw New ApplicationException("CodEvento: Campo obrigatório não preenchido.")
            End If
            DBEventoGPS.Salva(Me, Trans)
        Catch ex As Exception
            Throw New ApplicationException("Erro ao salvar em Eventos GPS", ex)
        End Try
    End Sub

    'Remove o objeto atual da base de dados
    Public Sub Remove(Optional Trans As Object = Nothing)
        ' Verifica se o item já foi salvo
        If Not _CodEventoGPS.HasValue Then
            Throw New ApplicationException("Este registro em EventosGPS ainda não foi salvo no banco de dados para poder ser removido.")
        End If
        DBEventoGPS.Remove(Me, Trans)
    End Sub

End Class
