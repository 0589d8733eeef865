Namespace Checklist
    Public Class DBChecklistTipoPermissao
        ''' <summary>
        ''' CHECKLIST_PERMISSOES.TIPO_PERMISSAO as the queries name it. Avaliar, filling in an
        ''' inspection, is the Responder permission of eChecklistTipoPermissao.
        ''' </summary>
        Public Enum eTipoPermissao
            Avaliar = eChecklistTipoPermissao.Responder
        End Enum
    End Class
End Namespace
