''' <summary>
''' Runs a bulk RemoveAll on each class in a fixed list of removal-record business classes, giving
''' each one a new filter whose DatahoraF is the supplied date-time. The calls run one after another
''' in the order written, and each sits inside its own Try block. An exception from one table is
''' written to the event log as an error entry with a table-specific event ID, and execution moves
''' on to the next table. Exceptions are not rethrown, so the log is the only record of which tables
''' failed. The Mobile, Estoques and PGO regions only group the calls and add no condition.
''' </summary>
Public Class BOMatRemocoes

    ''' <summary>
    ''' Datahora is copied unchanged into every filter. No Opcoes argument is passed to any
    ''' RemoveAll, so each call relies on its own default for that parameter.
    ''' </summary>
    Public Shared Sub RemoveAll(ByVal Datahora As DateTime)
        Try
            BOApresentacaoRemocao.RemoveAll(New FiltroApresentacaoRemocao With _
                                            {.DatahoraF = Datahora})
        Catch ex As Exception
            ' ex.ToString is logged rather than just the message, so the stack trace and inner
            ' exceptions reach the event log. The event ID is what tells one table's failure apart
            ' from another's.
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Apresentacoes_Remocoes)
        End Try

        Try
            BOFabricanteRemocao.RemoveAll(New FiltroFabricanteRemocao With _
                                          {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Fabricantes_Remocoes)
        End Try

        Try
            BOMaterialFabricanteRemocao.RemoveAll(New FiltroMaterialFabricanteRemocao With _
                                                  {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Fabricantes_Remocoes)
        End Try

        Try
            BOMaterialInsumoRemocao.RemoveAll(New FiltroMaterialInsumoRemocao With _
                                              {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Insumos_Remocoes)
        End Try

        Try
            BOMaterialTipoComposicaoRemocao.RemoveAll(New FiltroMaterialTipoComposicaoRemocao With _
                                                      {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Tipos_Composicao_Remocoes)
        End Try

        Try
            BOMaterialTipoPrimarioRemocao.RemoveAll(New FiltroMaterialTipoPrimarioRemocao With _
                                                    {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Tipos_Primarios_Remocoes)
        End Try

        Try
            ' For this class, RemoveAll throws unless Datahora, DatahoraI or DatahoraF is set, so
            ' setting DatahoraF here is what lets the call go ahead. Its ApplicationException
            ' would be caught and logged below like any other failure.
            BOMaterialTipoRemocao.RemoveAll(New FiltroMaterialTipoRemocao With _
                                            {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Tipos_Remocoes)
        End Try

        Try
            BOProcedimentoTipoRemocao.RemoveAll(New FiltroProcedimentoTipoRemocao With _
                                                {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Procedimentos_Tipos_Remocoes)
        End Try

        Try
            BOUnidadeMetricaRemocao.RemoveAll(New FiltroUnidadeMetricaRemocao With _
                                              {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Unidades_Metricas_Remocoes)
        End Try

#Region "Mobile"
        ' The Mobile calls follow the same pattern. Adding a table means adding another Try block
        ' with its own filter and event ID, so that its failure cannot stop the others.
        Try
            BOProtocoloProcedimentoRemocao.RemoveAll(New FiltroProtocoloProcedimentoRemocao With _
                                            {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Protocolos_Procedimentos_Remocoes)
        End Try
        Try
            BOProtocoloPrescricaoRemocao.RemoveAll(New FiltroProtocoloPrescricaoRemocao With _
                                        {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Protocolos_Prescricoes_Remocoes)
        End Try
#End Region

#Region "Estoques"
        ' The order of these independent Try blocks only decides what runs first; a failure in an
        ' earlier table does not skip the stock tables.
        Try
            BOEstoqueRemocao.RemoveAll(New FiltroEstoqueRemocao With _
                                        {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Estoques_Remocoes)
        End Try
        Try
            BOMaterialEstoqueRemocao.RemoveAll(New FiltroMaterialEstoqueRemocao With _
                                               {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Estoques_Remocoes)
        End Try
#End Region

#Region "PGO"
        Try
            BOChecklistRemocao.RemoveAll(New FiltroChecklistRemocao With _
                                        {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Checklist_Remocoes)
        End Try

        Try
            BOPrescricaoRemocao.RemoveAll(New FiltroPrescricaoRemocao With _
                                        {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Prescricoes_Remocoes)
        End Try

        Try
            BOPrescricaoProcedimentoRemocao.RemoveAll(New FiltroPrescricaoProcedimentoRemocao With _
                                                      {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Prescricoes_Procedimentos_Remocoes)
        End Try

        Try
            BOJustificativaChecagemPrescricaoRemocao.RemoveAll(New FiltroJustificativaChecagemPrescricaoRemocao With _
                                                      {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Justificativas_Checagens_Prescricoes_Remocoes)
        End Try

        Try
            ' This is the last call. After it the method returns normally even if every call above
            ' failed.
            BOMaterialChecklistRemocao.RemoveAll(New FiltroMaterialChecklistRemocao With _
                                        {.DatahoraF = Datahora})
        Catch ex As Exception
            BOUtil.EventMsg(ex.ToString, EventLogEntryType.Error, BOUtil.eEventID.DWManager_Tabela_Materiais_Checklist_Remocoes)
        End Try
#End Region

    End Sub

End Class
