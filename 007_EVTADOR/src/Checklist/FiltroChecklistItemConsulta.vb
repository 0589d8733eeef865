' Holds the optional criteria for a checklist item query, with unset nullable or blank fields
' meaning no restriction.
Namespace Checklist
Public Class FiltroChecklistItemConsulta
    Public DatahoraI, DatahoraF As Date?
    Public CodChecklistResposta, CodTipoEquipe, CodEquipe, CodBase, CodChecklistPermissao As Integer?
    Public Questao, Grupo As String
    Public SomenteNaoConformes, IncluirSolucionados As Boolean?
    Public CodUsuario As Integer?

    ''' <summary>
    ''' True when no date, team, base, user, permission or text criterion is set.
    ''' CodChecklistResposta and the two boolean flags are not checked, so a filter with only those
    ''' set still counts as empty.
    ''' </summary>
    Public Function FiltroVazio() As Boolean
        Return Not Me.CodBase.HasValue AndAlso
               Not Me.DatahoraI.HasValue AndAlso
               Not Me.DatahoraF.HasValue AndAlso
               Not Me.CodTipoEquipe.HasValue AndAlso
               Not Me.CodEquipe.HasValue AndAlso
               Not Me.CodBase.HasValue AndAlso
               Not Me.CodUsuario.HasValue AndAlso
               Not Me.CodChecklistPermissao.HasValue AndAlso
               String.IsNullOrWhiteSpace(Me.Questao) AndAlso
               String.IsNullOrWhiteSpace(Me.Grupo)
    End Function
End Class
End Namespace
