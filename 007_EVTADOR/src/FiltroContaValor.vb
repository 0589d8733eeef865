Imports System.Data.SqlClient

''' <summary>
''' Holds only public fields and no logic; each value-type field is Nullable, so Nothing leaves it
''' unset, apart from zero.
''' </summary>
Public Class FiltroContaValor
    Public CodCentral As Integer?
    Public CodCentralI As Integer?
    Public CodCentralF As Integer?
    Public CodMaterial As Integer?
    Public CodMaterialI As Integer?
    Public CodMaterialF As Integer?
    Public CodProcedimento As Integer?
    Public CodProcedimentoI As Integer?
    Public CodProcedimentoF As Integer?
    Public CodTipoCl As Integer?
    Public CodTipoClI As Integer?
    Public CodTipoClF As Integer?
    Public CodTipoEquipe As Integer?
    Public CodTipoEquipeI As Integer?
    Public CodTipoEquipeF As Integer?
    Public CodUsuario As Integer?
    Public CodUsuarioI As Integer?
    Public CodUsuarioF As Integer?
    Public CodValor As Integer?
    Public CodValorI As Integer?
    Public CodValorF As Integer?
    Public DataAtualizacao As Date?
    Public DataAtualizacaoI As Date?
    Public DataAtualizacaoF As Date?
    Public Descricao As String
    Public TipoInsumo As Integer?
    Public TipoInsumoI As Integer?
    Public TipoInsumoF As Integer?
    Public Valor As Double?
    Public ValorI As Double?
    Public ValorF As Double?
    ''' <summary>
    ''' CodInsumo is a String, unlike the other Cod fields, which are nullable integers.
    ''' </summary>
    Public CodInsumo As String
End Class
