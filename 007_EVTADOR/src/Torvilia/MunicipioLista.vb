' Wraps a Correios municipality together with accent-normalized copies of its name and locality
' name, computed once in the constructor. CarregaListaUF loads every entry for one state through
' the shared Operacoes and StringProvider. Callers must assign both shared properties before that
' call, and they are shared by every instance and caller.
Imports Correios.Modelo.V1
Imports Correios.Operacoes.V1
Imports Correios.Utils

Namespace Torvilia
Public Class MunicipioLista

    Public Shared Property Operacoes As Operacoes
    Public Shared Property StringProvider As StringProvider
    Private _nomeLocalidadeNormalizado As String
    Private _nomeNormalizado As String

    Public ReadOnly Municipio As Municipio

    Public ReadOnly Property NomeLocalidadeNormalizado As String
        Get
            Return _nomeLocalidadeNormalizado
        End Get
    End Property
    Public ReadOnly Property NomeNormalizado As String
        Get
            Return _nomeNormalizado
        End Get
    End Property
    Public Sub New(municipio As Municipio)
        Me.Municipio = municipio
        ' Normalization runs once here, so later comparisons can use the stored values without
        ' recomputing them.
        _nomeNormalizado = BOMisc.Normaliza(municipio.Nome)
        _nomeLocalidadeNormalizado = BOMisc.Normaliza(municipio.NomeLocalidade)
    End Sub

    Public Shared Function CarregaListaUF(UF As String) As List(Of MunicipioLista)
        ' Both shared properties are checked before querying, and an ApplicationException is
        ' thrown if either one is unset.
        If Operacoes Is Nothing Then Throw New ApplicationException("MunicipioLista: Propriedade Operacoes não inicializada.")
        If StringProvider Is Nothing Then Throw New ApplicationException("MunicipioLista: Propriedade StringProvider não inicializada.")
        ' SomenteMunicipios is False and the result is capped at 5000 records per state.
        Dim opcoes = New OpcoesPesquisaMunicipios(StringProvider) With {.UF = UF, .SomenteMunicipios = False, .LimiteRegistros = 5000}
        Return Operacoes.PesquisaMunicipios(opcoes).Select(Function(x) New MunicipioLista(x)).ToList
    End Function

    Public Overrides Function ToString() As String
        ' When the names are equal, the result is code, tab, name. Otherwise the locality follows
        ' in parentheses; for example, name A with locality B gives the code, a tab, then "A(B)".
        If Municipio.Nome = Municipio.NomeLocalidade Then
            Return $"{Municipio.CodigoMunicipio}{vbTab}{Municipio.Nome}"
        Else
            Return $"{Municipio.CodigoMunicipio}{vbTab}{Municipio.Nome}({Municipio.NomeLocalidade})"
        End If
    End Function
End Class
End Namespace
