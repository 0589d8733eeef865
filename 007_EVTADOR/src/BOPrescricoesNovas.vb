''' <summary>
''' Keeps, per patient, a record with a Lido flag for new prescriptions, linked to a call and a
''' patient. NovaPrecricao and PrescricaoLida are the public paths that change the flag. The first
''' looks the patient up through CarregaAK1 and marks the record unread, creating one if none loads.
''' The second marks an existing record read. Salva is private, so outside code persists only
''' through those two. Chamado and Paciente load their related objects on demand, and all data
''' access goes through DBPrescricoesNovas.
''' </summary>
Public Class BOPrescricoesNovas
  Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
  Protected Friend _CodPrescricaoNovas As System.Nullable(Of Integer)
  Protected Friend _CodChamado As System.Nullable(Of Integer)
  ''' <summary>
  ''' Cached call for _CodChamado; the Chamado getter replaces or reloads it whenever the codes stop
  ''' matching.
  ''' </summary>
  Protected Friend _refCodChamado As BOChamado
  Protected Friend _CodPaciente As System.Nullable(Of Integer)
  Protected Friend _refCodPaciente As BOPaciente
  Protected Friend _Lido As System.Nullable(Of Boolean)
  Protected Friend _Tstamp As System.Nullable(Of Integer)
 
 
  Public Property CurrentDB() As eDatabases
    Get
      Return _DefaultDB
    End Get
    Set(ByVal value As eDatabases)
      _DefaultDB = value
    End Set
  End Property
  
  Public Property CodPrescricaoNovas() As System.Nullable(Of Integer)
    Get
      Return _CodPrescricaoNovas
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodPrescricaoNovas = value
    End Set
  End Property
  Public Property CodChamado() As System.Nullable(Of Integer)
    Get
      Return _CodChamado
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodChamado = value
    End Set
  End Property


  ''' <summary>
  ''' Reloads when nothing is cached, when either code is empty, or when the cached CodChamado
  ''' differs from _CodChamado. Otherwise it returns the cached object with no database call. Each
  ''' reload copies _DefaultDB into the related object first.
  ''' </summary>
  Public ReadOnly Property Chamado() As BOChamado
    Get
      Dim bReload As Boolean = False
      If _refCodChamado Is Nothing Then
        _refCodChamado = New BOChamado
        _refCodChamado.CurrentDB = _DefaultDB
        bReload = True
      End If

      If Not bReload And Not _CodChamado.HasValue Then
        bReload = True
      End If

      If Not bReload And Not _refCodChamado.CodChamado.HasValue Then
        bReload = True
      End If

      If Not bReload Then
        If _refCodChamado.CodChamado.Value <> _CodChamado.Value Then
          bReload = True
        End If
      End If

      If bReload Then
        If Not _CodChamado.HasValue Then
          _refCodChamado = New BOChamado
          _refCodChamado.CurrentDB = _DefaultDB
        Else

          _refCodChamado.CurrentDB = _DefaultDB
          _refCodChamado.Carrega(_CodChamado.Value)
        End If
      End If

      Return _refCodChamado
    End Get
  End Property

  Public Property CodPaciente() As System.Nullable(Of Integer)
    Get
      Return _CodPaciente
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _CodPaciente = value
    End Set
  End Property


  ''' <summary>
  ''' Same reload rules as Chamado, keyed on _CodPaciente and the cached patient's CodPaciente.
  ''' </summary>
  Public ReadOnly Property Paciente() As BOPaciente
    Get
      Dim bReload As Boolean = False
      If _refCodPaciente Is Nothing Then
        _refCodPaciente = New BOPaciente
        _refCodPaciente.CurrentDB = _DefaultDB
        bReload = True
      End If

      If Not bReload And Not _CodPaciente.HasValue Then
        bReload = True
      End If

      If Not bReload And Not _refCodPaciente.CodPaciente.HasValue Then
        bReload = True
      End If

      If Not bReload Then
        If _refCodPaciente.CodPaciente.Value <> _CodPaciente.Value Then
          bReload = True
        End If
      End If

      If bReload Then
        If Not _CodPaciente.HasValue Then
          _refCodPaciente = New BOPaciente
          _refCodPaciente.CurrentDB = _DefaultDB
        Else

          _refCodPaciente.CurrentDB = _DefaultDB
          _refCodPaciente.Carrega(_CodPaciente.Value)
        End If
      End If

      Return _refCodPaciente
    End Get
  End Property

  Public Property Lido() As System.Nullable(Of Boolean)
    Get
      Return _Lido
    End Get
    Set(ByVal value As System.Nullable(Of Boolean))
      _Lido = value
    End Set
  End Property
 
  Public Property Tstamp() As System.Nullable(Of Integer)
    Get
      Return _Tstamp
    End Get
    Set(ByVal value As System.Nullable(Of Integer))
      _Tstamp = value
    End Set
  End Property
 
  
  ''' <summary>
  ''' Clears every field except _DefaultDB.
  ''' </summary>
  Protected Sub ZeraObjeto()
    _CodPrescricaoNovas = Nothing
    _CodChamado = Nothing
    _refCodChamado = Nothing
    _CodPaciente = Nothing
    _refCodPaciente = Nothing
    _Lido = Nothing
    _Tstamp = Nothing
  End Sub
 
  
  Public Function Carrega(CodAvaliacaoNova As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
    Return DBPrescricoesNovas.Carrega(Me, CodAvaliacaoNova, Trans)
  End Function
  
  
  ''' <summary>
  ''' Loads by patient code alone. NovaPrecricao and PrescricaoLida use its True result to tell an
  ''' existing record from none.
  ''' </summary>
  Public Function CarregaAK1(CodPaciente As System.Nullable(Of Integer),  Optional ByVal Trans As Object = Nothing) As Boolean
    Return DBPrescricoesNovas.CarregaAK1(Me, CodPaciente, Trans)
  End Function
 
  
  Public Shared Sub CarregaListaAK1(ByVal oList As Object, ByVal Filtro As FiltroPrescricaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    DBPrescricoesNovas.CarregaListaAK1Excecao(oList, Filtro, Nothing, nMaxReg, Trans, UseDB)
  End Sub
  
  Public Shared Sub CarregaListaAK1Excecao(ByVal oList As Object, ByVal Filtro As FiltroPrescricaoNova, ByVal oExceptionList As Object, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao)
    DBPrescricoesNovas.CarregaListaAK1Excecao(oList, Filtro, oExceptionList, nMaxReg, Trans, UseDB)
  End Sub
  
  Public Shared Function CarregaArray(ByVal Filtro As FiltroPrescricaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As BOPrescricoesNovas()
    Return DBPrescricoesNovas.CarregaArray(Filtro, nMaxReg, Trans, UseDB)
  End Function
  
  Public Shared Function CarregaDT(ByVal Filtro As FiltroPrescricaoNova, Optional ByVal nMaxReg As Integer = 0, Optional ByVal Trans As Object = Nothing, Optional UseDB As eDatabases = eDatabases.Producao) As Data.DataTable
    Return DBPrescricoesNovas.CarregaDT(Filtro, nMaxReg, Trans, UseDB)
  End Function
  
  ''' <summary>
  ''' Private, so it is reached only from NovaPrecricao and PrescricaoLida. It throws before
  ''' reaching DBPrescricoesNovas unless both the call and patient codes are set.
  ''' </summary>
  Private Sub Salva( Optional ByVal Trans As Object = Nothing)
    If Not _CodChamado.HasValue Then
      Throw new ApplicationException("Chamado : Campo obrigatório não preenchido.")
    End If
    If Not _CodPaciente.HasValue Then
      Throw new ApplicationException("Paciente : Campo obrigatório não preenchido.")
    End If
    
    DBPrescricoesNovas.Salva(Me, Trans)
  End Sub
 
  
  ''' <summary>
  ''' Needs both the record code and the timestamp; either one missing throws.
  ''' </summary>
  Public Sub Remove(Optional ByVal Trans As Object = Nothing)
    If Not _CodPrescricaoNovas.HasValue Then
      Throw new ApplicationException("Esta prescrição nova ainda não foi salva no banco de dados para poder ser removido.")
    End If
    If Not _Tstamp.HasValue Then
      Throw new ApplicationException("Este avaliacaonova ainda não foi salvo no banco de dados para poder ser removido.")
    End If
    
    DBPrescricoesNovas.Remove( Me, Trans)
  End Sub
  
  ''' <summary>
  ''' When the patient already has a record, it is only reset to unread and saved, so the CodChamado
  ''' argument is not applied. Otherwise the fresh object gets both codes and Lido False before
  ''' saving.
  ''' </summary>
  Public Shared Sub NovaPrecricao(CodChamado As Integer, CodPaciente As Integer, Optional ByVal Trans As Object = Nothing)
    Dim prescricao = New BOPrescricoesNovas()

    If prescricao.CarregaAK1(CodPaciente, Trans) Then
      prescricao.Lido = False
      prescricao.Salva(Trans)
      Exit Sub
    End If

    prescricao.CodChamado = CodChamado
    prescricao.CodPaciente = CodPaciente
    prescricao.Lido = False

    prescricao.Salva(Trans)
  End Sub
  
  ''' <summary>
  ''' Saves only on a change to read: it returns early when the patient has no record or the record
  ''' is already read.
  ''' </summary>
  Public Shared Sub PrescricaoLida(CodPaciente As Integer, Optional ByVal trans As Object = Nothing)
    Dim prescricao = New BOPrescricoesNovas()

    If Not prescricao.CarregaAK1(CodPaciente, trans) Then
      Exit Sub
    End If

    ' Lido is nullable; a Nothing value counts as False here, so such a record is marked read and
    ' saved.
    If prescricao.Lido Then
      Exit Sub
    End If

    prescricao.Lido = True
    prescricao.Salva(trans)
  End Sub
  
End Class
