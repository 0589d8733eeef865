' Brings the stored type-of-help codes (CodTS) and CID-10 codes linked to a TORVILIA specialty,
' habilitation or habilitation group into line with the code lists the caller passes. The three
' methods share one pattern. Each opens a transaction, loads the records already linked to that
' owner's Id, removes those whose code is missing from the requested list, and saves a new record
' for each requested code not yet stored. Type-of-help codes are handled before CID-10 codes, and
' all loads, removals and saves pass the same transaction object. Every new record sets exactly
' one of the three owner ids and leaves the other two Nothing.
Namespace Torvilia
Public Class BOTorviliaHabilitacao

    ''' <summary>
    ''' The two lists are the complete desired state, not additions. An empty ListaCodTS therefore
    ''' removes every type-of-help link of this specialty, and an empty ListaCid10 does the same for
    ''' its CID-10 links.
    ''' </summary>
    Public Shared Sub SalvaEspecialidade(Especialidade As RedeAssistencial.Modelo.Habilitacao.V1.Especialidade, ListaCodTS As List(Of Integer), ListaCid10 As List(Of Integer))
        Dim objTransacao As Object = Nothing
        Try
            ' Both a missing object and one without an Id are rejected, because the Id is the only
            ' key used to filter and create links.
            If Especialidade Is Nothing OrElse Not Especialidade.Id.HasValue Then
                Throw New ApplicationException("Especialidade TORVILIA não informada.")
            End If

            ' This transaction is handed to every CarregaArray, Remove and Salva call below, so
            ' all changes for this specialty run in it.
            objTransacao = DBControl.CriaTransacao(eDatabases.Producao)

            ' Only records whose IdEspecialidade matches are loaded. Records belonging to
            ' habilitations or groups are never touched here.
            Dim ListTipoSocorro As List(Of BOTorviliaTipoSocorro) = BOTorviliaTipoSocorro.CarregaArray(New FiltroTorviliaTipoSocorro With {
                                                                                                        .IdEspecialidade = Especialidade.Id
                                                                                                    }, 0, objTransacao).ToList()

            ' Stored codes {1,2,3} with a request of {2,4} remove the records for 1 and 3.
            ' CodTS.Value throws if a loaded record has no CodTS, and the catch below handles
            ' that.
            For Each ObjTipoSocorro In ListTipoSocorro.Where(Function(x) Not ListaCodTS.Contains(x.CodTS.Value))
                ObjTipoSocorro.Remove(objTransacao)
            Next

            ' Continuing the example, only 4 is created and 2 is left as it is. The check runs
            ' against the list loaded before the removals, which is correct because removed codes
            ' are by definition absent from ListaCodTS.
            For Each CodTS In ListaCodTS.Where(Function(x) Not ListTipoSocorro.Any(Function(y) y.CodTS.Value = x))
                Dim ObjTipoSocorro = New BOTorviliaTipoSocorro With {.CodTS = CodTS, .IdHabilitacao = Nothing, .IdHabilitacaoGrupo = Nothing, .IdEspecialidade = Especialidade.Id}
                ObjTipoSocorro.Salva(objTransacao)
            Next

            ' The same remove-then-add pass is repeated for CID-10 links, inside the same
            ' transaction.
            Dim ListCid10 As List(Of BOTorviliaCid10) = BOTorviliaCid10.CarregaArray(New FiltroTorviliaCid10 With {
                                                                                                       .IdEspecialidade = Especialidade.Id
                                                                                                   }, 0, objTransacao).ToList()

            For Each ObjCid10 In ListCid10.Where(Function(x) Not ListaCid10.Contains(x.CodCid10.Value))
                ObjCid10.Remove(objTransacao)
            Next

            ' Each occurrence of a requested code that is not yet stored is saved, so a code
            ' repeated in ListaCid10 is saved once per occurrence.
            For Each CodCid in ListaCid10.Where(Function(x) Not ListCid10.Any(Function(y) y.CodCid10.Value = x))
                Dim ObjCid10 = New BOTorviliaCid10 With {.CodCid10 = CodCid, .IdHabilitacao = Nothing, .IdHabilitacaoGrupo = Nothing, .IdEspecialidade = Especialidade.Id}
                ObjCid10.Salva(objTransacao)
            Next

            ' The transaction is finalized with True only after both kinds of links have been
            ' processed.
            DBControl.FinalizaTransacao(objTransacao, True)
        Catch ex As Exception
            ' Any failure, including the validation above, finalizes with False and rethrows with
            ' the original exception as InnerException.
            DBControl.FinalizaTransacao(objTransacao, False)
            Throw New ApplicationException("Não foi possível salvar os vínculos da especialidade do TORVILIA.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as SalvaEspecialidade, but filters by IdHabilitacao and stamps new
    ''' records with the habilitation's Id.
    ''' </summary>
    Public Shared Sub SalvaHabilitacao(Habilitacao As RedeAssistencial.Modelo.Habilitacao.V1.Habilitacao, ListaCodTS As List(Of Integer), ListaCid10 As List(Of Integer))
        Dim objTransacao As Object = Nothing
        Try
            If Habilitacao Is Nothing OrElse Not Habilitacao.Id.HasValue Then
                Throw New ApplicationException("Especialidade TORVILIA não informada.")
            End If

            objTransacao = DBControl.CriaTransacao(eDatabases.Producao)

            Dim ListTipoSocorro As List(Of BOTorviliaTipoSocorro) = BOTorviliaTipoSocorro.CarregaArray(New FiltroTorviliaTipoSocorro With {
                                                                                                        .IdHabilitacao = Habilitacao.Id
                                                                                                    }, 0, objTransacao).ToList()

            For Each ObjTipoSocorro In ListTipoSocorro.Where(Function(x) Not ListaCodTS.Contains(x.CodTS.Value))
                ObjTipoSocorro.Remove(objTransacao)
            Next

            For Each CodTS In ListaCodTS.Where(Function(x) Not ListTipoSocorro.Any(Function(y) y.CodTS.Value = x))
                ' Only IdHabilitacao is filled, so this link is loaded by the habilitation filter
                ' and not by the specialty or group filters.
                Dim ObjTipoSocorro = New BOTorviliaTipoSocorro With {.CodTS = CodTS, .IdHabilitacao = Habilitacao.Id, .IdHabilitacaoGrupo = Nothing, .IdEspecialidade = Nothing}
                ObjTipoSocorro.Salva(objTransacao)
            Next

            Dim ListCid10 As List(Of BOTorviliaCid10) = BOTorviliaCid10.CarregaArray(New FiltroTorviliaCid10 With {
                                                                                                       .IdHabilitacao = Habilitacao.Id
                                                                                                   }, 0, objTransacao).ToList()

            For Each ObjCid10 In ListCid10.Where(Function(x) Not ListaCid10.Contains(x.CodCid10.Value))
                ObjCid10.Remove(objTransacao)
            Next

            For Each CodCid in ListaCid10.Where(Function(x) Not ListCid10.Any(Function(y) y.CodCid10.Value = x))
                ' The CID-10 link is also owned solely by the habilitation.
                Dim ObjCid10 = New BOTorviliaCid10 With {.CodCid10 = CodCid, .IdHabilitacao = Habilitacao.Id, .IdHabilitacaoGrupo = Nothing, .IdEspecialidade = Nothing}
                ObjCid10.Salva(objTransacao)
            Next

            DBControl.FinalizaTransacao(objTransacao, True)
        Catch ex As Exception
            DBControl.FinalizaTransacao(objTransacao, False)
            Throw New ApplicationException("Não foi possível salvar os vínculos da habilitação do TORVILIA.", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps for a habilitation group, keyed by IdHabilitacaoGrupo.
    ''' </summary>
    Public Shared Sub SalvaHabilitacaoGrupo(HabilitacaoGrupo As RedeAssistencial.Modelo.Habilitacao.V1.HabilitacaoGrupo, ListaCodTS As List(Of Integer), ListaCid10 As List(Of Integer))
        Dim objTransacao As Object = Nothing
        Try
            If HabilitacaoGrupo Is Nothing OrElse Not HabilitacaoGrupo.Id.HasValue Then
                Throw New ApplicationException("Especialidade TORVILIA não informada.")
            End If

            objTransacao = DBControl.CriaTransacao(eDatabases.Producao)

            ' Links owned by individual habilitations are not part of this list, so they are
            ' neither removed nor counted as already present.
            Dim ListTipoSocorro As List(Of BOTorviliaTipoSocorro) = BOTorviliaTipoSocorro.CarregaArray(New FiltroTorviliaTipoSocorro With {
                                                                                                        .IdHabilitacaoGrupo = HabilitacaoGrupo.Id
                                                                                                    }, 0, objTransacao).ToList()

            For Each ObjTipoSocorro In ListTipoSocorro.Where(Function(x) Not ListaCodTS.Contains(x.CodTS.Value))
                ObjTipoSocorro.Remove(objTransacao)
            Next

            For Each CodTS In ListaCodTS.Where(Function(x) Not ListTipoSocorro.Any(Function(y) y.CodTS.Value = x))
                ' Only the group Id is set on the new type-of-help record.
                Dim ObjTipoSocorro = New BOTorviliaTipoSocorro With {.CodTS = CodTS, .IdHabilitacaoGrupo = HabilitacaoGrupo.Id, .IdHabilitacao = Nothing, .IdEspecialidade = Nothing}
                ObjTipoSocorro.Salva(objTransacao)
            Next

            Dim ListCid10 As List(Of BOTorviliaCid10) = BOTorviliaCid10.CarregaArray(New FiltroTorviliaCid10 With {
                                                                                                       .IdHabilitacaoGrupo = HabilitacaoGrupo.Id
                                                                                                   }, 0, objTransacao).ToList()

            For Each ObjCid10 In ListCid10.Where(Function(x) Not ListaCid10.Contains(x.CodCid10.Value))
                ObjCid10.Remove(objTransacao)
            Next

            For Each CodCid in ListaCid10.Where(Function(x) Not ListCid10.Any(Function(y) y.CodCid10.Value = x))
                ' The new CID-10 record is owned only by the group, matching the filter used to
                ' load ListCid10.
                Dim ObjCid10 = New BOTorviliaCid10 With {.CodCid10 = CodCid, .IdHabilitacaoGrupo = HabilitacaoGrupo.Id, .IdHabilitacao = Nothing, .IdEspecialidade = Nothing}
                ObjCid10.Salva(objTransacao)
            Next

            ' This is reached only when all removals and saves for both lists have completed
            ' without an exception.
            DBControl.FinalizaTransacao(objTransacao, True)
        Catch ex As Exception
            DBControl.FinalizaTransacao(objTransacao, False)
            Throw New ApplicationException("Não foi possível salvar os vínculos do grupo de habilitações do TORVILIA.", ex)
        End Try
    End Sub

End Class
End Namespace
