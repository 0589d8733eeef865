' Represents one shift time window with an abbreviation, a description, an active flag, and start
' and end times of day. Loading, listing, saving and removal are handed to DBTurnoHorario. The
' shared members look records up or list them by filter without needing an instance, while Carrega
' fills an existing instance by key. The property setters enforce a 50-character limit on the two
' text fields, and Salva enforces the required fields, so a record reaches DBTurnoHorario.Salva
' only after both checks pass. Duracao and ValorParaGrid work out a length in hours and a display
' text from the two times.
Imports System
Imports System.Data.Common
Imports TrueDAL
Imports TeldeRex

Public Class BOTurnoHorario

#Region " Enums "
    Enum enumTipoDescricao
        Abreviada
        Completa
    End Enum

#End Region

#Region " Métodos "

    ''' <summary>
    ''' A missing code returns Nothing without calling the data layer; a code with a value goes to
    ''' the DBTurnoHorario cache lookup.
    ''' </summary>
    Shared Function CarregaCache(ByVal Cod As Nullable(Of Integer)) As BOTurnoHorario
        If Not Cod.HasValue Then Return Nothing
        Return DBTurnoHorario.CarregaCache(Cod.Value)
    End Function

    ''' <summary>
    ''' A missing code gives the fixed text "Qualquer Horario"; otherwise DBTurnoHorario builds the
    ''' text in the requested mode, which is abbreviated by default.
    ''' </summary>
    Shared Function Valor2Texto(ByVal Cod As Nullable(Of Integer), Optional ByVal Modo As enumTipoDescricao = enumTipoDescricao.Abreviada) As String
        If Not Cod.HasValue Then Return "Qualquer Horario"
        Return DBTurnoHorario.Valor2Texto(Cod.Value, Modo)
    End Function

    Shared Function CarregaArray(ByVal Filtro As FiltroTurnoHorario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOTurnoHorario()
        Return DBTurnoHorario.CarregaArray(Filtro, nMaxReg, Trans)
    End Function


#End Region

#Region " Propriedades "
    Public Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(ByVal Value As eDatabases)
            _DefaultDB = Value
        End Set
    End Property

    Property Abreviatura() As String
        Get
            Return _Abreviatura
        End Get
        Set(ByVal Value As String)
            ' The message comes from ML.Valor resource keys, filled with the field name, the limit
            ' and the rejected value; when this throws, the field keeps its old value.
            If Value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTurnosHorariosColABREVIATURA"), "50", Value))
            End If
            _Abreviatura = Value
        End Set
    End Property

    Property Ativo() As Nullable(Of Boolean)
        Get
            Return _Ativo
        End Get
        Set(ByVal Value As Nullable(Of Boolean))
            _Ativo = Value
        End Set
    End Property

    Property CodTurnoHorarios() As Nullable(Of Integer)
        Get
            Return _CodTurnoHorarios
        End Get
        Set(ByVal Value As Nullable(Of Integer))
            _CodTurnoHorarios = Value
        End Set
    End Property

    Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal Value As String)
            If Value.Length > 50 Then
                Throw New ApplicationException(String.Format(ML.Valor("WTamanhoMaiorQueOSuportado"), ML.Valor("frmTurnosHorariosColDESCRICAO"), "50", Value))
            End If
            _Descricao = Value
        End Set
    End Property

    Public ReadOnly Property ValorParaGrid As String
        Get
            ' Relies on TimeSpan.ToString giving hh:mm:ss, taking characters 0-1 as hours and 3-4
            ' as minutes; a shift from 07:30 to 19:00 shows as "07:30 às 19:00".
            Return HorarioInicio.ToString.Substring(0, 2) & ":" & HorarioInicio.ToString.Substring(3, 2) & " às " & HorarioFinal.ToString.Substring(0, 2) & ":" & HorarioFinal.ToString.Substring(3, 2)
        End Get

    End Property

    Public ReadOnly Property Duracao As Integer
        Get
            ' Counts whole hours only and needs both times set; equal hours mean a full 24-hour
            ' shift, so 07:00 to 07:00 gives 24.
            If (_HorarioFinal.Value.Hours = _HorarioInicio.Value.Hours) Then
                Return 24
            ElseIf (_HorarioFinal.Value.Hours > _HorarioInicio.Value.Hours) Then
                ' When the end is later in the day, only the hour parts are subtracted and minutes
                ' are ignored, so 07:30 to 19:00 gives 12.
                Return _HorarioFinal.Value.Hours - _HorarioInicio.Value.Hours
            Else
                ' An end earlier than the start means the shift crosses midnight, so 24 hours are
                ' added to the end first; 22:30 to 06:00 becomes 30:00 minus 22:30, which is 7:30,
                ' and Hours gives 7.
                Return _HorarioFinal.Value.Add(New TimeSpan(24, 0, 0)).Subtract(_HorarioInicio.Value).Hours
            End If
        End Get
    End Property

    Property HorarioFinal() As Nullable(Of TimeSpan)
        Get
            Return _HorarioFinal
        End Get
        Set(ByVal Value As Nullable(Of TimeSpan))
            _HorarioFinal = Value
        End Set
    End Property

    Property HorarioInicio() As Nullable(Of TimeSpan)
        Get
            Return _HorarioInicio
        End Get
        Set(ByVal Value As Nullable(Of TimeSpan))
            _HorarioInicio = Value
        End Set
    End Property


#End Region

#Region " Membros da Classe "

    ' Criação das variaveis
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Protected Friend _Abreviatura As String
    Protected Friend _Ativo As Nullable(Of Boolean)
    Protected Friend _CodTurnoHorarios As Nullable(Of Integer)
    Protected Friend _Descricao As String
    Protected Friend _HorarioFinal As Nullable(Of TimeSpan)
    Protected Friend _HorarioInicio As Nullable(Of TimeSpan)

    ' Zera privates variaveis
    Protected Sub ZeraObjeto()
        ' Clears every data field but leaves _DefaultDB unchanged.
        _Abreviatura = String.Empty
        _Ativo = Nothing
        _CodTurnoHorarios = Nothing
        _Descricao = String.Empty
        _HorarioFinal = Nothing
        _HorarioInicio = Nothing
    End Sub

#End Region

#Region " Métodos "


    Shared Function CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroTurnoHorario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As Object
        ' Filtro is not passed on: Nothing goes in both the second and the third argument
        ' positions, and True is returned once the call comes back.
        DBTurnoHorario.CarregaListaAK1(oList, Nothing, Nothing, nMaxReg, Trans)
        Return True
    End Function

    Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroTurnoHorario, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        ' Unlike CarregaListaAK1, this passes the filter on, with Nothing as the third argument.
        DBTurnoHorario.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Function Carrega(ByVal CodTurnoHorarios As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBTurnoHorario.Carrega(Me, CodTurnoHorarios, Trans)
    End Function

    Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Campos obrigatórios é feita se a propriedade _PermiteNulo for FALSE e 
        ' se Não foi feito a definição manual do tipo RANGETYPE.NOTNULL 
        ' Default Variable String
        If _Abreviatura = String.Empty Then
            ' VB string equality treats Nothing as equal to String.Empty, so an unset abbreviation
            ' also fails here. The checks run in order and the first missing field throws, so
            ' nothing is saved until Abreviatura, Ativo, HorarioFinal and HorarioInicio are all
            ' set; Descricao is not required.
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosHorariosColABREVIATURA")))
        End If

        ' Campo Ativo é obrigatório.
        If Not _Ativo.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosHorariosColATIVO")))
        End If

        ' Campo Horário Final é obrigatório.
        If Not _HorarioFinal.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosHorariosColHORARIO_FINAL")))
        End If

        ' Campo Horário Início é obrigatório.
        If Not _HorarioInicio.HasValue Then
            Throw New ApplicationException(String.Format(ML.Valor("WCampoObrigatorioNaoPreenchido"), ML.Valor("frmTurnosHorariosColHORARIO_INICIO")))
        End If

        DBTurnoHorario.Salva(Me, Trans)
    End Sub

    ' Deleta um objeto do DB
    Sub Remove(Optional ByVal Trans As Object = Nothing)
        ' Testa se o registro foi salvo anteriormente
        If Not _CodTurnoHorarios.HasValue Then
            ' Only a record that already has a key can be removed; the message uses the lowercased
            ' singular table name from ML.Valor.
            Throw New ApplicationException(String.Format(ML.Valor("WEsteTabAindaNaoFoiSalvoRemovido"), ML.Valor("TabTURNOS_HORARIOSSingular").ToLower))
        End If

        DBTurnoHorario.Remove(Me, Trans)
    End Sub

#End Region

End Class
