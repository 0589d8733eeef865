''' <summary>
''' Holds a removal record keyed by CodChecklist together with Datahora and Tstamp, and routes every
''' database action through DBChecklistRemocao. Carrega, Salva and Remove act on this instance,
''' while CarregaArray, CarregaDT and RemoveAll take a FiltroChecklistRemocao. Salva and Remove both
''' refuse to run without CodChecklist, and RemoveAll refuses a filter that has no date field set.
''' </summary>
Public Class BOChecklistRemocao

    Protected Friend _CodChecklist As Global.System.Nullable(Of Integer)
    Protected Friend _Datahora As Global.System.Nullable(Of Date)
    Protected Friend _Tstamp As Global.System.Nullable(Of Integer)


    Public Property CodChecklist() As Global.System.Nullable(Of Integer)
        Get
            Return _CodChecklist
        End Get
        Set(ByVal value As Global.System.Nullable(Of Integer))
            _CodChecklist = value
        End Set
    End Property


    Public Property Datahora() As Global.System.Nullable(Of Date)
        Get
            Return _Datahora
        End Get
        Set(ByVal value As Global.System.Nullable(Of Date))
            _Datahora = value
        End Set
    End Property


    Public Property Tstamp() As Global.System.Nullable(Of Integer)
        Get
            Return _Tstamp
        End Get
        Set(ByVal value As Global.System.Nullable(Of Integer))
            _Tstamp = value
        End Set
    End Property


    ''' <summary>
    ''' Resets every field to Nothing, leaving a blank record.
    ''' </summary>
    Protected Sub ZeraObjeto()

        _CodChecklist = nothing
        _Datahora = nothing
        _Tstamp = nothing

    End Sub

    ''' <summary>
    ''' Passes the key and options through and returns the database layer's Boolean unchanged.
    ''' </summary>
    Public Function Carrega(ByVal CodChecklist As Integer, Optional ByVal Opcoes As BOOpcoes = nothing)As Boolean

        Return DBChecklistRemocao.Carrega(Me, CodChecklist, Opcoes)

    End Function

	 Public Shared Function CarregaArray(ByVal Filtro As FiltroChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = nothing, Optional ByVal MaxReg As Integer = 0)As BOChecklistRemocao()

        Return DBChecklistRemocao.CarregaArray(Filtro, Opcoes, MaxReg)

    End Function

    ''' <summary>
    ''' Takes the same filter and MaxReg as CarregaArray but returns the rows as a DataTable instead
    ''' of objects.
    ''' </summary>
    Public Shared Function CarregaDT(ByVal Filtro As FiltroChecklistRemocao, Optional ByVal Opcoes As BOOpcoes = nothing, Optional ByVal MaxReg As Integer = 0)As DataTable

        Return DBChecklistRemocao.CarregaDT(Filtro, Opcoes, MaxReg)

    End Function

    Public Sub Salva(Optional ByVal Opcoes As BOOpcoes = nothing)

		' CodChecklist is the only field checked before saving; Datahora and Tstamp may be empty.
		If Not _CodChecklist.HasValue Then
			Throw New ApplicationException("Cod Checklist: Campo obrigatório não preenchido.")
		End If

        DBChecklistRemocao.Salva(Me, Opcoes)

    End Sub

    Public Overloads Sub Remove(Optional ByVal Opcoes As BOOpcoes = nothing)

		' The same key that Salva requires is needed here, so an unkeyed object can never reach
		' DBChecklistRemocao.Remove.
		If Not _CodChecklist.HasValue Then
			Throw New ApplicationException("Este checklistremocao ainda não foi salvo no banco de dados para poder ser removido.")
		End If

        DBChecklistRemocao.Remove(Me, Opcoes)

    End Sub

    Public Shared Sub RemoveAll(ByVal Filtro As FiltroChecklistRemocao, Optional  ByVal Opcoes As BOOpcoes = nothing)

		' Any one of the three date fields is enough; a Nothing Filtro fails with
		' NullReferenceException before this message is raised.
		If Not (Filtro.Datahora.HasValue OrElse Filtro.DatahoraI.HasValue OrElse Filtro.DatahoraF.HasValue) Then
			Throw New ApplicationException("Data hora é um filtro obrigatório.")
		End If

        DBChecklistRemocao.RemoveAll(Filtro, Opcoes)

    End Sub

    Public Sub New()

    End Sub

End Class
