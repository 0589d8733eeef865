' Report rows, each holding a code, a name and a count, produced by
' DBConsultaRelatorio.ExecutaRelatorio for the report chosen by eRelatorio and a filter. Most of
' the functions return the rows exactly as the database gives them. ConsultaDecisoes,
' ConsultaMissoesPorMotivo and ConsultaMissoesPorGravidade instead overwrite each row's Nome with
' the text from the matching enumeration's Valor2Texto, using Cod as the enumerated value.
Namespace SAPHGestao
Public Class BOConsultaRelatorio

#Region "Propriedades básicas"

    Public Property Cod As Integer
    Public Property Nome As String
    Public Property Quantidade As Integer

#End Region

#Region "Membros compartilhados"

    Public Shared Function TotalAtendimentos(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Return DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.Total, filtro)

    End Function

    Public Shared Function ConsultaDecisoes(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Dim resultado = DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.Decisoes, filtro)
        For Each item In resultado
            ' Any name read from the database is replaced. Cod is cast straight to eDecisoes, so
            ' the report's codes must use the same numbers as that enumeration.
            item.Nome = BODecisoes.Valor2Texto(CType(item.Cod, SAPHPBO.Enumeradores.eDecisoes))
        Next
        Return resultado

    End Function

    Public Shared Function ConsultaMissoesPorTipoEquipe(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Return DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.MissoesPorTipoEquipe, filtro)

    End Function

    Public Shared Function ConsultaMissoesPorEquipe(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Return DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.MissoesPorEquipe, filtro)

    End Function

    Public Shared Function ConsultaMissoesPorMotivo(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Dim resultado = DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.MissoesPorMotivo, filtro)
        For Each item In resultado
            item.Nome = BOMotivo.Valor2Texto(CType(item.Cod, eMotivo))
        Next
        Return resultado

    End Function

    Public Shared Function ConsultaMissoesPorTipoSocorro(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Return DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.MissoesPorTipoSocorro, filtro)

    End Function

    Public Shared Function ConsultaMissoesPorSexo(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Return DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.MissoesPorSexo, filtro)

    End Function

    Public Shared Function ConsultaMissoesPorGravidade(ByVal filtro As FiltroConsultaRelatorio) As BOConsultaRelatorio()

        Dim resultado = DBConsultaRelatorio.ExecutaRelatorio(eRelatorio.MissoesPorGravidade, filtro)
        For Each item In resultado
            ' CByte narrows Cod before the enum cast. A code outside 0 to 255 throws an
            ' OverflowException.
            item.Nome = BOGravidades.Valor2Texto(CType(CByte(item.Cod), eGravidades))
        Next
        Return resultado

    End Function

#End Region

#Region "Enumeradores"

    ''' <summary>
    ''' Integer selectors sent to ExecutaRelatorio, one for each shared report function above.
    ''' </summary>
    Public Enum eRelatorio As Integer
        Total = 1
        Decisoes = 2
        MissoesPorTipoEquipe = 3
        MissoesPorEquipe = 4
        MissoesPorMotivo = 5
        MissoesPorTipoSocorro = 6
        MissoesPorSexo = 7
        MissoesPorGravidade = 8
    End Enum

#End Region

End Class
End Namespace
