''' <summary>
''' Classe para auxiliar no registro de horas trabalhadas para uma pessoa
''' Os relatórios de horas trabalhadas devem utilizar esta classe para demonstrar para facilitar a sincronia
''' entre os consumidores deste relatório
''' </summary>
Public Class BOPessoaHorasTrabalhadas
    Protected _Pessoa As BOPessoa
    Protected _Ano, _Mes As Integer
    Protected _SaldoBancoDeHoras As Double
    ''' <summary>
    ''' Only types that were ever added have an entry here, and TotalHoras reads a missing type as
    ''' 0.
    ''' </summary>
    Protected _TotalHoras As New Dictionary(Of TipoDeHoraTrabalhada, Double)

    Public Sub New(ByVal pPessoa As BOPessoa, ByVal pAno As Integer, ByVal pMes As Integer)
        _Pessoa = pPessoa
        _Ano = pAno
        _Mes = pMes
    End Sub

    Public ReadOnly Property SaldoBancoDeHoras() As Double
        Get
            Return _SaldoBancoDeHoras
        End Get
    End Property

    Public Sub AdicionarHoras(ByVal pTipoHora As TipoDeHoraTrabalhada, ByVal pNumHoras As Double)
        If _TotalHoras.ContainsKey(pTipoHora) Then
            ' Amounts accumulate per type. Example: adding 8 and 8 to one type and 2 to another
            ' gives 16 for the first and 18 overall.
            _TotalHoras(pTipoHora) += pNumHoras
        Else
            _TotalHoras.Add(pTipoHora, pNumHoras)
        End If
    End Sub

    Public ReadOnly Property Pessoa() As BOPessoa
        Get
            Return _Pessoa
        End Get
    End Property


    ReadOnly Property TotalHoras(ByVal tipo As TipoDeHoraTrabalhada) As Double
        Get
            If _TotalHoras.ContainsKey(tipo) Then
                Return _TotalHoras(tipo)
            Else
                Return 0
            End If
        End Get
    End Property

    Public ReadOnly Property TotalHoras() As Double
        Get
            ' Sum over every type added. It is 0 when nothing was added.
            Dim vTotal As Double = 0
            For Each vTipo In _TotalHoras
                vTotal += vTipo.Value
            Next
            Return vTotal
        End Get
    End Property
End Class
