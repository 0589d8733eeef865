''' <summary>
''' Holds one row of the decision query. The setters for DataHora, Decisao, Situacao and Motivo also
''' fill read-only text companions: DataInicio uses the current UI culture's short date and short
''' time patterns, and each description comes from Valor2Texto after the integer is cast to its
''' enumeration. With patterns "dd/MM/yyyy" and "HH:mm", for example, the format is "dd/MM/yyyy
''' HH:mm". A companion is updated only when the new value HasValue, so setting Nothing keeps the
''' earlier text. ConsultaDecisoes returns the array built by DBConsultaDecisoes.ConsultaDecisoesDT.
''' </summary>
Public Class BOConsultaDecisoes

    Protected Friend _CodChamado As Nullable(Of Integer)
    Protected Friend _Nome As String
    Protected Friend _DataHora As Nullable(Of Date)
    Protected Friend _Situacao As Nullable(Of Integer)
    Protected Friend _Motivo As Nullable(Of Integer)
    Protected Friend _Paciente As String
    Protected Friend _Decisao As Nullable(Of Integer)
    Protected Friend _Endereco As String
    Protected Friend _Numeral As String
    Protected Friend _Referencia As String
    Protected Friend _Cidade As String
    Protected Friend _Bairro As String
    Protected Friend _Descricao As String
    Protected Friend _Telefone As String
    Protected Friend _MotivoDescricao As String
    Protected Friend _DecisaoDescricao As String
    Protected Friend _SituacaoDescricao As String
    Protected Friend _DataInicio As String
    Protected Friend _HospitalDestino As String
    Protected Friend _HospitalOrigem As String


    Public Property CodChamado() As Nullable(Of Integer)
        Set(ByVal value As Nullable(Of Integer))
            _CodChamado = value
        End Set
        Get
            Return _CodChamado
        End Get
    End Property
    Public Property DataHora() As Nullable(Of Date)
        Set(ByVal value As Nullable(Of Date))
            _DataHora = value
            If _DataHora.HasValue Then
                _DataInicio = _DataHora.Value.ToString(String.Format("{0} {1}", Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.ShortDatePattern, Threading.Thread.CurrentThread.CurrentUICulture.DateTimeFormat.ShortTimePattern))
            End If

        End Set
        Get
            Return _DataHora
        End Get
    End Property
    Public ReadOnly Property DataInicio() As String
        Get
            Return _DataInicio
        End Get
    End Property
    Public Property Decisao() As Nullable(Of Integer)
        Set(ByVal value As Nullable(Of Integer))
            _Decisao = value
            If _Decisao.HasValue Then _DecisaoDescricao = BODecisoes.Valor2Texto(CType(_Decisao.Value, SAPHPBO.Enumeradores.eDecisoes))
        End Set
        Get
            Return _Decisao
        End Get
    End Property
    Public ReadOnly Property DecisaoDescricao() As String
        Get
            Return _DecisaoDescricao
        End Get
    End Property
    Public Property Situacao() As Nullable(Of Integer)
        Set(ByVal value As Nullable(Of Integer))
            _Situacao = value
            If _Situacao.HasValue Then _SituacaoDescricao = BOSituacaoChamado.Valor2Texto(CType(_Situacao.Value, eSituacaoChamado))
        End Set
        Get
            Return _Situacao
        End Get
    End Property
    Public ReadOnly Property SituacaoDescricao() As String
        Get
            Return _SituacaoDescricao
        End Get
    End Property
    Public Property Motivo() As Nullable(Of Integer)
        Set(ByVal value As Nullable(Of Integer))
            _Motivo = value
            If _Motivo.HasValue Then _MotivoDescricao = BOMotivo.Valor2Texto(CType(_Motivo.Value, eMotivo))

        End Set
        Get
            Return _Motivo
        End Get
    End Property
    Public ReadOnly Property MotivoDescricao() As String
        Get
            Return _MotivoDescricao
        End Get
    End Property
    Public Property Paciente() As String
        Set(ByVal value As String)
            _Paciente = value
        End Set
        Get
            Return _Paciente
        End Get
    End Property
    Public Property HospitalDestino() As String
        Set(ByVal value As String)
            _HospitalDestino = value
        End Set
        Get
            Return _HospitalDestino
        End Get
    End Property
    Public Property HospitalOrigem() As String
        Set(ByVal value As String)
            _HospitalOrigem = value
        End Set
        Get
            Return _HospitalOrigem
        End Get
    End Property
    Public Property Endereco() As String
        Set(ByVal value As String)
            _Endereco = value
        End Set
        Get
            Return _Endereco
        End Get
    End Property
    Public Property Numeral() As String
        Set(ByVal value As String)
            _Numeral = value
        End Set
        Get
            Return _Numeral
        End Get
    End Property
    Public Property Referencia() As String
        Set(ByVal value As String)
            _Referencia = value
        End Set
        Get
            Return _Referencia
        End Get
    End Property
    Public Property Cidade() As String
        Set(ByVal value As String)
            _Cidade = value
        End Set
        Get
            Return _Cidade
        End Get
    End Property
    Public Property Bairro() As String
        Set(ByVal value As String)
            _Bairro = value
        End Set
        Get
            Return _Bairro
        End Get
    End Property
    Public Property Descricao() As String
        Set(ByVal value As String)
            _Descricao = value
        End Set
        Get
            Return _Descricao
        End Get
    End Property
    Public Property Telefone() As String
        Set(ByVal value As String)
            _Telefone = value
        End Set
        Get
            Return _Telefone
        End Get
    End Property

    Public Property Nome() As String
        Set(ByVal value As String)
            _Nome = value
        End Set
        Get
            Return _Nome
        End Get
    End Property
    Public Shared Function ConsultaDecisoes(ByVal Filtro As FiltroConsultaDecisoes, ByVal Opcoes As BOOpcoes, Optional ByVal MaxReg As Integer = 0) As BOConsultaDecisoes()
        Return DBConsultaDecisoes.ConsultaDecisoesDT(Filtro, Opcoes, MaxReg)
    End Function

End Class
