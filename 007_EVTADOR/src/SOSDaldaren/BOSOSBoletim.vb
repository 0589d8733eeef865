' Describes one boletim row: the chamado code, the patient's code and name, and a date. The only
' behaviour is the shared Consulta, which hands the filter, the row cap and the target database
' straight to DBSOSBoletim.Consulta and returns the array it builds.
Imports SAPHPBO

Namespace SOSDaldaren

    <System.Serializable()> Public Class BOSOSBoletim

        Public Property CodChamado() As Integer
            Get
                Return _CodChamado
            End Get
            Set(ByVal Value As Integer)
                _CodChamado = Value
            End Set
        End Property
        Public Property CodPaciente() As Integer
            Get
                Return _CodPaciente
            End Get
            Set(ByVal Value As Integer)
                _CodPaciente = Value
            End Set
        End Property
        Public Property NomePaciente() As String
            Get
                Return _NomePaciente
            End Get
            Set(ByVal Value As String)
                _NomePaciente = Value
            End Set
        End Property
        Private _CodChamado As Integer
        Public Property Data() As System.DateTime
            Get
                Return _Data
            End Get
            Set(ByVal Value As System.DateTime)
                _Data = Value
            End Set
        End Property
        Private _CodPaciente As Integer
        Private _NomePaciente As String
        Private _Data As System.DateTime


        ''' <summary>
        ''' nMaxReg defaults to 0 and database defaults to Producao. Both are passed through
        ''' unchanged, so DBSOSBoletim alone decides what a cap of 0 means.
        ''' </summary>
        Public Shared Function Consulta(ByVal Filtro As FiltroSOSBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal database As eDatabases = eDatabases.Producao) As BOSOSBoletim()
            Return DBSOSBoletim.Consulta(Filtro, nMaxReg, database)
        End Function

    End Class
End Namespace
