''' <summary>
''' Gathers the fields needed for automatic regulation from a BOFatoCausador, falling back to values
''' passed by the caller, and records in CumpriuRegras whether every required field was found.
''' RegrasRegAutomatica fills the properties, and which fields are required depends on motivo and
''' the two diagnosis flags. After the call, the properties hold the chosen values for the caller to
''' read.
''' </summary>
Public Class RegrasRegulacaoAutomatica

    ''' <summary>
    ''' Starts True and is only ever set to False, so a single missing field is enough to fail.
    ''' Nothing resets it or the other fields, so a reused instance keeps an earlier False and
    ''' earlier values.
    ''' </summary>
    Private _CumpriuRegras As Boolean = True
    Private _Fluxo As Nullable(Of Integer)
    Private _Gravidade As Nullable(Of Integer)
    Private _CodTs As Nullable(Of Integer)
    Private _CodCid10 As Nullable(Of Integer)
    Private _CodTipoTransporte As Nullable(Of Integer)
    Private _CodMotivoTransporte As Nullable(Of Integer)
    Private _CodMotivoManterReg As Nullable(Of Integer)

    Public Property CumpriuRegras As Boolean
        Get
            Return _CumpriuRegras
        End Get
        Set(value As Boolean)
            _CumpriuRegras = value
        End Set
    End Property

    Public Property Fluxo As Nullable(Of Integer)
        Get
            Return _Fluxo
        End Get
        Set(value As Nullable(Of Integer))
            _Fluxo = value
        End Set
    End Property

    Public Property Gravidade As Nullable(Of Integer)
        Get
            Return _Gravidade
        End Get
        Set(value As Nullable(Of Integer))
            _Gravidade = value
        End Set
    End Property

    Public Property CodTs As Nullable(Of Integer)
        Get
            Return _CodTs
        End Get
        Set(value As Nullable(Of Integer))
            _CodTs = value
        End Set
    End Property

    Public Property CodCid10 As Nullable(Of Integer)
        Get
            Return _CodCid10
        End Get
        Set(value As Nullable(Of Integer))
            _CodCid10 = value
        End Set
    End Property

    Public Property CodTipoTransporte As Nullable(Of Integer)
        Get
            Return _CodTipoTransporte
        End Get
        Set(value As Nullable(Of Integer))
            _CodTipoTransporte = value
        End Set
    End Property

    Public Property CodMotivoTransporte As Nullable(Of Integer)
        Get
            Return _CodMotivoTransporte
        End Get
        Set(value As Nullable(Of Integer))
            _CodMotivoTransporte = value
        End Set
    End Property
    Public Property CodMotivoManterReg As Nullable(Of Integer)
        Get
            Return _CodMotivoManterReg
        End Get
        Set(value As Nullable(Of Integer))
            _CodMotivoManterReg = value
        End Set
    End Property

    ''' <summary>
    ''' For each field, a value on fCausador wins over the matching argument. Fluxo,
    ''' CodTipoTransporte and CodMotivoTransporte have no argument to fall back on.
    ''' </summary>
    Public Sub RegrasRegAutomatica(fCausador As BOFatoCausador, codigoGravidade As Nullable(Of Integer),
                                   codigoTs As Nullable(Of Integer), codigoCID10 As Nullable(Of Integer), codigoMotivoManterRegulacao As Nullable(Of Integer),
                                   motivo As Integer, diagnosticoPrimeira As Boolean, diagnosticoTransporte As Boolean)

        If fCausador.Fluxo.HasValue Then
            Fluxo = fCausador.Fluxo
        Else
            CumpriuRegras = False
        End If

        If fCausador.Gravidade.HasValue Then
            Gravidade = fCausador.Gravidade

        ElseIf codigoGravidade.HasValue Then
            Gravidade = codigoGravidade

        Else
            CumpriuRegras = False
        End If

        ' A motive for keeping regulation is required for every motivo, as are Fluxo and
        ' Gravidade.
        If fCausador.MotivoManterRegulacao.CodMotMReg.HasValue Then
            CodMotivoManterReg = fCausador.MotivoManterRegulacao.CodMotMReg
        ElseIf codigoMotivoManterRegulacao.HasValue Then
            CodMotivoManterReg = codigoMotivoManterRegulacao
        Else
            CumpriuRegras = False
        End If

        ' Socorro and SocorroMultiplo need a diagnosis: CodTs when diagnosticoPrimeira is True,
        ' otherwise CodCid10. For example, with diagnosticoPrimeira True, fCausador.CodTS Nothing
        ' and codigoTs 5, CodTs becomes 5, CodCid10 is left untouched and CumpriuRegras is not
        ' changed here. Any other motivo besides Transporte checks only the three common fields.
        If motivo = eMotivo.Socorro Or motivo = eMotivo.SocorroMultiplo Then
            If diagnosticoPrimeira Then
                If fCausador.CodTS.HasValue Then
                    CodTs = fCausador.CodTS
                ElseIf codigoTs.HasValue Then
                    CodTs = codigoTs
                Else
                    CumpriuRegras = False
                End If
            Else
                ' Without diagnosticoPrimeira only CodCid10 is looked for, and a CodTS present on
                ' fCausador is ignored.
                If fCausador.CodCid10.HasValue Then
                    CodCid10 = fCausador.CodCid10
                ElseIf codigoCID10.HasValue Then
                    CodCid10 = codigoCID10
                Else
                    CumpriuRegras = False
                End If
            End If

        ElseIf motivo = eMotivo.Transporte Then
            ' Transporte chooses between CodTs and CodCid10 by diagnosticoTransporte instead, and
            ' it also needs the transport type and motive.
            If diagnosticoTransporte Then
                If fCausador.CodTS.HasValue Then
                    CodTs = fCausador.CodTS
                ElseIf codigoTs.HasValue Then
                    CodTs = codigoTs
                Else
                    CumpriuRegras = False
                End If
            Else
                If fCausador.CodCid10.HasValue Then
                    CodCid10 = fCausador.CodCid10
                ElseIf codigoCID10.HasValue Then
                    CodCid10 = codigoCID10
                Else
                    CumpriuRegras = False
                End If
            End If

            If fCausador.CodTipoTransporte.HasValue Then
                CodTipoTransporte = fCausador.CodTipoTransporte
            Else
                CumpriuRegras = False
            End If

            If fCausador.CodMotivoTransporte.HasValue Then
                CodMotivoTransporte = fCausador.CodMotivoTransporte
            Else
                CumpriuRegras = False
            End If

        End If

    End Sub

End Class
