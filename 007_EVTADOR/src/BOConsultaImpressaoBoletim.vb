''' <summary>
''' Holds one result row of a bulletin-print lookup: the call code, patient and team names, user
''' text fields, and the linked BOImpressaoBoletim. Status values are read from that linked object.
''' Consulta fills an array of these rows through DBConsultaImpressaoBoletim. DatahoraSolicitacao
''' and Situacao are computed on each read and handle a missing ImpressaoBoletim themselves.
''' </summary>
Public Class BOConsultaImpressaoBoletim
    Property CodChamado As Nullable(Of Integer)

    Private _ImpressaoBoletim As BOImpressaoBoletim
    Property ImpressaoBoletim() As BOImpressaoBoletim
        Get
            Return _ImpressaoBoletim
        End Get
        Set(value As BOImpressaoBoletim)
            _ImpressaoBoletim = value
        End Set
    End Property

    Private _PacienteNome As String = String.Empty

    Property PacienteNome() As String
        Get
            Return _PacienteNome
        End Get
        Set(value As String)
            _PacienteNome = value
        End Set
    End Property

    Private _EquipeNome As String = String.Empty

    Property EquipeNome() As String
        Get
            Return _EquipeNome
        End Get
        Set(value As String)
            _EquipeNome = value
        End Set
    End Property

    ''' <summary>
    ''' Passes through the linked print request's time, or Nothing when no request is attached.
    ''' </summary>
    Public ReadOnly Property DatahoraSolicitacao() As Nullable(Of DateTime)
        Get
            If ImpressaoBoletim IsNot Nothing Then
                Return ImpressaoBoletim.DatahoraSolicitacao
            Else
                Return Nothing
            End If
        End Get
    End Property

    Public UsuarioCopiaFisica As String = String.Empty

    Public UsuarioEmail As String = String.Empty

    ''' <summary>
    ''' Returns "Ok" only when every delivery channel that was requested (download, physical copy,
    ''' email) has its matching completion time.
    ''' </summary>
    Public ReadOnly Property Situacao As String
        Get
            Dim entregue As Boolean = True

            If Not ImpressaoBoletim Is Nothing Then
                With ImpressaoBoletim
                    ' A channel that was not requested, or whose request flag is empty, never
                    ' blocks delivery. For example, a request for email only, with DatahoraEmail
                    ' set, gives "Ok" even though no download time exists.
                    If .SolicitacaoDownload.GetValueOrDefault(False) Then
                        If Not .DatahoraDownload.HasValue Then
                            entregue = False
                        End If
                    End If

                    If .SolicitacaoCopiaFisica.GetValueOrDefault(False) Then
                        If Not .DatahoraCopiaFisica.HasValue Then
                            entregue = False
                        End If
                    End If

                    If .SolicitacaoEmail.GetValueOrDefault(False) Then
                        If Not .DatahoraEmail.HasValue Then
                            entregue = False
                        End If
                    End If
                End With
            Else
                ' With no print request attached, the row is reported as pending, not delivered.
                entregue = False
            End If
            ' IIf returns Object, and the result is converted to String on return.
            Return IIf(entregue, "Ok", "Pendente")
        End Get
    End Property

    ''' <summary>
    ''' Delegates the lookup to DBConsultaImpressaoBoletim. The bare Throw passes any exception up
    ''' unchanged, with its original stack trace.
    ''' </summary>
    Public Shared Function Consulta(ByVal Filtro As FiltroConsultaImpressaoBoletim, Optional ByVal nMaxReg As Integer = 0, Optional ByVal UseDB As eDatabases = eDatabases.Producao) As BOConsultaImpressaoBoletim()
        Try
            Consulta = DBConsultaImpressaoBoletim.Consulta(Filtro, nMaxReg, UseDB)
        Catch ex As Exception
            Throw
        End Try
    End Function

End Class
