' Holds rows from a read-only query over term acceptances, with the term, acceptance and user
' codes and the timestamp found in BOChecklistTermoAceito, plus a Nome text. It has no Tstamp,
' validation, save or remove. Instances are produced only in bulk by CarregaArray, which passes
' the filter straight to DBChecklistConsultaTermoAceito and returns its array.
Namespace Checklist
    Public Class BOChecklistConsultaTermoAceito

#Region "Variáveis Internas"

        Private _CodChecklistTermo As Nullable(Of Int32)
        Private _CodChecklistTermoAceito As Nullable(Of Int32)
        Private _CodUsuario As Nullable(Of Int32)
        Private _Datahora As Nullable(Of DateTime)
        ''' <summary>
        ''' Nome has no length check and no matching field in BOChecklistTermoAceito; nothing in
        ''' this class sets it except its own setter.
        ''' </summary>
        Private _Nome As String

#End Region
#Region "Propriedades"

        Public Property CodChecklistTermo() As Nullable(Of Int32)
            Get
                Return _CodChecklistTermo
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodChecklistTermo = Value
            End Set
        End Property

        Public Property CodChecklistTermoAceito() As Nullable(Of Int32)
            Get
                Return _CodChecklistTermoAceito
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodChecklistTermoAceito = Value
            End Set
        End Property

        Public Property CodUsuario() As Nullable(Of Int32)
            Get
                Return _CodUsuario
            End Get
            Set(ByVal Value As Nullable(Of Int32))
                _CodUsuario = Value
            End Set
        End Property

        Public Property Datahora() As Nullable(Of DateTime)
            Get
                Return _Datahora
            End Get
            Set(ByVal Value As Nullable(Of DateTime))
                _Datahora = Value
            End Set
        End Property

        Public Property Nome() As String
            Get
                Return _Nome
            End Get
            Set(ByVal Value As String)
                _Nome = Value
            End Set
        End Property

#End Region
#Region "CarregaLista"

        ''' <summary>
        ''' nMaxReg defaults to Nothing, which for Integer is 0. That value and the optional
        ''' transaction reach the data layer unchanged.
        ''' </summary>
        Public Shared Function CarregaArray(Filtro As FiltroChecklistTermoAceito, Optional nMaxReg As Integer = Nothing, Optional Trans As Object = Nothing) As BOChecklistConsultaTermoAceito()
            Return DBChecklistConsultaTermoAceito.CarregaArray(Filtro, nMaxReg, Trans)
        End Function

#End Region

    End Class
End Namespace
