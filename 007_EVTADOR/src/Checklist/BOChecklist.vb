' Exposes two cached parameter values as read-only shared properties; an unset parameter falls
' back to False or 0.
Namespace Checklist
    Public Class BOChecklist

        Public Shared ReadOnly Property UtilizarChecklist As Boolean
            Get
                Return BOParametro.CacheValorBit(eParametros.ChecklistUtilizar).GetValueOrDefault()
            End Get
        End Property

        Public Shared ReadOnly Property AlertaDemora As Integer
            Get
                Return BOParametro.CacheValorInt(eParametros.ChecklistAlertaDemora).GetValueOrDefault()
            End Get
        End Property

    End Class
End Namespace
