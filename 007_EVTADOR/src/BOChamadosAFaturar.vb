' Holds one row of calls to be invoiced; DBChamadosAFaturar.CarregaChamadoFaturar fills these rows
' and returns them as a list. Most members are plain stored values. NomeDecisao, NomeRemocao,
' NomeMotivo and ValorFormatado derive display text from the numeric fields on every read. Nothing
' in this class validates or persists data.
Imports System.ComponentModel
Imports SAPHPBO.Enumeradores
Public Class BOChamadosAFaturar

#Region "Propriedades"
    ''' <summary>
    ''' Database tag for this instance, defaulting to eDatabases.Producao.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    ''' <summary>
    ''' <para>Informação de Banco de Dados corrente desta instancia.</para>
    ''' </summary>
    Public Property CurrentDB() As eDatabases
        Get
            Return Me._DefaultDB
        End Get
        Set(value As eDatabases)
            Me._DefaultDB = value
        End Set
    End Property
    Protected Friend _NomeCliente As String
    Public Property NomeCliente() As String
        Get
            Return Me._NomeCliente
        End Get
        Set(value As String)
            Me._NomeCliente = value
        End Set
    End Property
    Protected Friend _TipoCliente As String
    Public Property TipoCliente() As String
        Get
            Return Me._TipoCliente
        End Get
        Set(value As String)
            Me._TipoCliente = value
        End Set
    End Property
    Protected Friend _CodCliente As String
    Public Property CodCliente() As String
        Get
            Return Me._CodCliente
        End Get
        Set(value As String)
            Me._CodCliente = value
        End Set
    End Property
    Protected Friend _CodChamado As Int32?
    Public Property CodChamado() As Int32?
        Get
            Return Me._CodChamado
        End Get
        Set(value As Int32?)
            Me._CodChamado = value
        End Set
    End Property
    Protected Friend _Motivo As Int32?
    Public Property Motivo() As Int32?
        Get
            Return Me._Motivo
        End Get
        Set(value As Int32?)
            Me._Motivo = value
        End Set
    End Property
    ''' <summary>
    ''' The invoice date is kept as text, with no parsing or format check.
    ''' </summary>
    Protected Friend _DataFatura As String
    Public Property DataFatura() As String
        Get
            Return Me._DataFatura
        End Get
        Set(value As String)
            Me._DataFatura = value
        End Set

    End Property
    Protected Friend _Origem As String
    Public Property Origem() As String
        Get
            Return Me._Origem
        End Get
        Set(value As String)
            Me._Origem = value
        End Set
    End Property
    Protected Friend _Destino As String
    Public Property Destino() As String
        Get
            Return Me._Destino
        End Get
        Set(value As String)
            Me._Destino = value
        End Set
    End Property

    Protected Friend _NF As String
    Public Property NotaFiscal() As String
        Get
            Return Me._NF
        End Get
        Set(value As String)
            Me._NF = value
        End Set
    End Property
    Protected Friend _TipoAtendimento As String
    Public Property TipoAtendimento() As String
        Get
            Return Me._TipoAtendimento
        End Get
        Set(value As String)
            Me._TipoAtendimento = value
        End Set
    End Property
    Protected Friend _Paciente As String
    Public Property Paciente() As String
        Get
            Return Me._Paciente
        End Get
        Set(value As String)
            Me._Paciente = value
        End Set
    End Property
    Protected Friend _Valor As Decimal?
    Public Property Valor() As Decimal?
        Get
            Return Me._Valor
        End Get
        Set(value As Decimal?)
            Me._Valor = value
        End Set
    End Property
    Protected Friend _HoraInicio As String
    Public Property HoraInicio() As String
        Get
            Return Me._HoraInicio
        End Get
        Set(value As String)
            Me._HoraInicio = value
        End Set
    End Property
    Protected Friend _TipoEquipe As String
    Public Property TipoEquipe() As String
        Get
            Return Me._TipoEquipe
        End Get
        Set(value As String)
            Me._TipoEquipe = value
        End Set
    End Property


    ''' <summary>
    ''' A numeric code that NomeDecisao turns into text through the eDecisoes enumeration.
    ''' </summary>
    Protected Friend _Decisao As Int32?
    Public Property Decisao() As Int32?
        Get

            Return Me._Decisao
        End Get
        Set(value As Int32?)
            Me._Decisao = value
        End Set
    End Property
    ''' <summary>
    ''' Also interpreted as an eDecisoes value, by NomeRemocao.
    ''' </summary>
    Protected Friend _Remocao As Int32?
    Public Property Remocao() As Int32?
        Get
            Return Me._Remocao
        End Get
        Set(value As Int32?)
            Me._Remocao = value
        End Set
    End Property

    Protected Friend _NomeDecisao As String
    Public ReadOnly Property NomeDecisao() As String
        Get
            ' Recomputed on every read: when Decisao is set, the integer is cast to eDecisoes and
            ' passed to BODecisoes.Valor2Texto; otherwise the result is String.Empty. The backing
            ' field only holds the last computed text.
            If Me.Decisao.HasValue Then
                Me._NomeDecisao = BODecisoes.Valor2Texto(CType(Me.Decisao.Value, eDecisoes))
            Else
                Me._NomeDecisao = String.Empty
            End If

            Return Me._NomeDecisao
        End Get

    End Property

    Protected Friend _NomeRemocao As String
    Public ReadOnly Property NomeRemocao() As String
        Get
            If Me.Remocao.HasValue Then
                ' Uses the same BODecisoes lookup and eDecisoes cast as NomeDecisao.
                Me._NomeRemocao = BODecisoes.Valor2Texto(CType(Me.Remocao.Value, eDecisoes))
            Else
                Me._NomeRemocao = String.Empty
            End If

            Return Me._NomeRemocao
        End Get

    End Property

    Protected Friend _NomeMotivo As String
    Public ReadOnly Property NomeMotivo() As String
        Get
            If Me.Motivo.HasValue Then
                ' Motivo is cast to eMotivo and translated by BOMotivo.Valor2Texto; the result is
                ' empty when Motivo is unset.
                Me._NomeMotivo = BOMotivo.Valor2Texto(CType(Me.Motivo.Value, eMotivo))
            Else
                Me._NomeMotivo = String.Empty
            End If

            Return Me._NomeMotivo
        End Get


    End Property


    Protected Friend _ValorFormatado As String
    Public ReadOnly Property ValorFormatado() As String
        Get
            If Me.Valor.HasValue Then
                ' "N2" gives two decimals with group separators in the current culture; for
                ' example, 1234.5 becomes "1,234.50" under en-US or "1.234,50" under pt-BR. The
                ' result is empty when Valor is unset.
                Me._ValorFormatado = Me.Valor.Value.ToString("N2")
            Else
                Me._ValorFormatado = String.Empty
            End If

            Return Me._ValorFormatado
        End Get


    End Property

    Protected Friend _CPFCNPJ As String
    Public Property CPFCNPJ() As String
        Get
            Return Me._CPFCNPJ
        End Get
        Set(value As String)
            Me._CPFCNPJ = value
        End Set
    End Property

#End Region

    Public Sub New()

    End Sub

#Region "Métodos"
    Public Shared Function CarregaChamadoFaturar(ByVal Filtro As FiltroFatura, oConfigConsulta As BOConfigConsulta) As List(Of BOChamadosAFaturar)
        ' Passes the filter and the consultation settings unchanged to the data layer and returns
        ' its list of rows.
        Return DBChamadosAFaturar.CarregaChamadoFaturar(Filtro, oConfigConsulta)
    End Function


#End Region

End Class
