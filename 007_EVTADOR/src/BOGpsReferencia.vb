''' <summary>
''' Classe gerada automaticamente pela ferramenta de desenvolvimento do SAPH, representa o BO de uma tabela relacional.
''' </summary>
Public Class BOGpsReferencia

#Region "Propriedades do Objeto"

    ''' <summary>
    ''' Remove requires this to have a value.
    ''' </summary>
    Protected Friend _Cod As Integer?
    ''' <summary>
    ''' Código do ponto de referência
    ''' </summary>
    Public Property Cod() As Integer?
        Get
            Return _Cod
        End Get
        Set(ByVal value As Integer?)
            _Cod = value
        End Set
    End Property

    ''' <summary>
    ''' Optional free text. Salva does not check it.
    ''' </summary>
    Protected Friend _Comentario As String
    ''' <summary>
    ''' Comentários sobre o ponto de referência
    ''' </summary>
    Public Property Comentario() As String
        Get
            Return _Comentario
        End Get
        Set(ByVal value As String)
            ' Nothing passes this check; only non-null values longer than 500 characters are
            ' rejected, with the value quoted in the message.
            If value IsNot Nothing AndAlso value.Length > 500 Then
                Throw New System.ApplicationException(String.Format("Comentario só pode aceitar valores de até 500 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Comentario = value
        End Set
    End Property

    Protected Friend _DataHora As Date?
    ''' <summary>
    ''' Data e hora do ponto de referência
    ''' </summary>
    Public Property DataHora() As Date?
        Get
            Return _DataHora
        End Get
        Set(ByVal value As Date?)
            _DataHora = value
        End Set
    End Property

    Protected Friend _Descricao As String
    ''' <summary>
    ''' Descrição do ponto de referência
    ''' </summary>
    Public Property Descricao() As String
        Get
            Return _Descricao
        End Get
        Set(ByVal value As String)
            ' Limited to 100 characters. Salva requires it to be non-empty, and CarregaAK1 uses it
            ' as the alternate key for lookups.
            If value.Length > 100 Then
                Throw New System.ApplicationException(String.Format("Descricao só pode aceitar valores de até 100 caracteres. O valor '{0}' não é válido.", value))
            End If
            _Descricao = value
        End Set
    End Property

    ''' <summary>
    ''' Set through this property or either SetInfoGPS overload; InfoGPSValido reads it.
    ''' </summary>
    Protected Friend _InfoGPS As BOInfoGPS
    ''' <summary>
    ''' BOInfoGPS associada ao gpsreferencia
    ''' </summary>
    Public Property InfoGPS() As BOInfoGPS
        Get
            Return _InfoGPS
        End Get
        Set(ByVal value As BOInfoGPS)
            _InfoGPS = value
        End Set
    End Property

#End Region

#Region "Construtores do Objeto"

    ''' <summary>
    ''' Strings reset to String.Empty, so an object left in this state fails Salva on Descricao.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _Cod = Nothing
        _Comentario = String.Empty
        _DataHora = Nothing
        _Descricao = String.Empty
        _InfoGPS = Nothing
    End Sub
#End Region

#Region "Métodos da Classe"

    Public Function Carrega(ByVal Cod As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGpsReferencia.Carrega(Me, Cod, Trans)
    End Function

    ''' <summary>
    ''' Looks up by Descricao alone as the alternate key.
    ''' </summary>
    Public Function CarregaAK1(ByVal Descricao As String, Optional ByVal Trans As Object = Nothing) As Boolean
        Return DBGpsReferencia.CarregaAK1(Me, Descricao, Trans)
    End Function

    Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroGpsReferencia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGpsReferencia.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans)
    End Sub

    Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroGpsReferencia, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing)
        DBGpsReferencia.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans)
    End Sub

    Public Shared Function CarregaArray(ByVal Filtro As FiltroGpsReferencia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As BOGpsReferencia()
        Return DBGpsReferencia.CarregaArray(Filtro, nMaxReg, Trans)
    End Function

    Public Shared Function CarregaDT(ByVal Filtro As FiltroGpsReferencia, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing) As DataTable
        Return DBGpsReferencia.CarregaDT(Filtro, nMaxReg, Trans)
    End Function

    ''' <summary>
    ''' DataHora is checked first, then Descricao; Nothing also fails the Descricao test under VB
    ''' string comparison. Unlike BOGPSDado.Salva, these exceptions reach the caller.
    ''' </summary>
    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        If Me._DataHora.HasValue = False Then
            Throw New System.ApplicationException("Data Hora: Campo obrigatório não preenchido.")
        ElseIf _Descricao = String.Empty Then
            Throw New System.ApplicationException("Descrição: Campo obrigatório não preenchido.")
        Else
            DBGpsReferencia.Salva(Me, Trans)
        End If
    End Sub

    Public Sub Remove(Optional ByVal Trans As Object = Nothing)
        If Me._Cod.HasValue = False Then
            Throw New System.ApplicationException("Este gpsreferencia ainda não foi salvo no banco de dados para poder ser removido.")
        Else
            DBGpsReferencia.Remove(Me, Trans)
        End If
    End Sub

    ''' <summary>
    ''' Stores the given object exactly as the InfoGPS setter would.
    ''' </summary>
    Public Sub SetInfoGPS(ByVal info As BOInfoGPS)
        _InfoGPS = info
    End Sub

    ''' <summary>
    ''' Builds a new BOInfoGPS holding a single coordinate and replaces whatever InfoGPS held
    ''' before, rather than adding a point to it.
    ''' </summary>
    Public Sub SetInfoGPS(ByVal Lat As Double, ByVal Lng As Double)
        Dim oInfo As New BOInfoGPS
        Dim oCoord As New BOGPSCoordenada(Lat, Lng)
        oInfo.pontos.Add(oCoord)
        SetInfoGPS(oInfo)
    End Sub

#End Region

    ''' <summary>
    ''' True only when InfoGPS is set and its Marcador is not Nothing; having points alone does not
    ''' make it valid.
    ''' </summary>
    Public ReadOnly Property InfoGPSValido As Boolean
        Get
            Return (InfoGPS IsNot Nothing AndAlso InfoGPS.Marcador IsNot Nothing)
        End Get
    End Property

End Class
