' Saves a BOPaciente with a BOAndamento within a transaction passed as Object.
Namespace SuporteOperacoes.Decisao
    Public Interface IProntuarioControlador
        Sub SalvaPaciente(paciente As BOPaciente, andamento As BOAndamento, transacao As Object)
    End Interface
End Namespace
