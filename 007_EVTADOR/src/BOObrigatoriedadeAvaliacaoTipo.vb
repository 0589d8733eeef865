' Lists the three ways an assessment requirement can be handled (ignore, warn, require) with
' localized text. It also returns a team's matching decisions about a patient in a call.
' EquipeDeveResponderObrigatoriedade fetches the rows through DBObrigatoriedadeAvaliacaoTipo, and
' MontaLista turns each row into one instance carrying the team, patient and event codes.
Imports System.Data.SqlClient
Imports SyleNia
Imports TeldeRex
Imports SAPHPBO.Enumeradores.BoletimAPH

Public Class BOObrigatoriedadeAvaliacaoTipo

    'Variaveis Locais para armazenamento do estado do Objeto após Carrega / Salva
    Protected Friend _DefaultDB As eDatabases = eDatabases.Producao
    Public SaveAs As Boolean = False

    ''' ''' CodPaciente
    ''' ''' Int
    Public Property CodPaciente As Nullable(Of Integer)

    ''' ''' CodChamado
    ''' ''' Int
    Public Property CodChamado As Nullable(Of Integer)

    ''' ''' CodEquipe
    ''' ''' Int
    Public Property CodEquipe As Nullable(Of Integer)

    ''' ''' Evento
    ''' ''' Int
    Public Property Evento As Nullable(Of Integer)

    ''' <summary>
    ''' oList is late bound and needs an Items collection with Clear and Add; it ends with exactly
    ''' three entries, in the order Ignorar, Avisar, Obrigar, each with text taken from ML.Valor.
    ''' </summary>
    Public Shared Sub CarregaLista(ByRef oList As Object)
        'Remove todos os itens da lista
        oList.Items.Clear()
        'Adiciona os itens na lista
        oList.Items.Add(New ListItem(ML.Valor("eObrigatoriedadeAvaliacaoTipo_Ignorar"), eObrigatoriedadeAvaliacaoTipo.Ignorar))
        oList.Items.Add(New ListItem(ML.Valor("eObrigatoriedadeAvaliacaoTipo_Avisar"), eObrigatoriedadeAvaliacaoTipo.Avisar))
        oList.Items.Add(New ListItem(ML.Valor("eObrigatoriedadeAvaliacaoTipo_Obrigar"), eObrigatoriedadeAvaliacaoTipo.Obrigar))
    End Sub

    ''' <summary>
    ''' Maps each of the three values to the same localized text CarregaLista shows; any other value
    ''' yields String.Empty.
    ''' </summary>
    Public Shared Function Valor2Texto(Valor As eAvaliacaoTipo) As String
        Select Case Valor
            Case eObrigatoriedadeAvaliacaoTipo.Ignorar
                Return ML.Valor("eObrigatoriedadeAvaliacaoTipo_Ignorar")
            Case eObrigatoriedadeAvaliacaoTipo.Avisar
                Return ML.Valor("eObrigatoriedadeAvaliacaoTipo_Avisar")
            Case eObrigatoriedadeAvaliacaoTipo.Obrigar
                Return ML.Valor("eObrigatoriedadeAvaliacaoTipo_Obrigar")
            Case Else
                Return String.Empty
        End Select
    End Function

    Shared Function EquipeDeveResponderObrigatoriedade(codEquipe As Integer, codChamado As Integer, codPaciente As Integer) As List(Of BOObrigatoriedadeAvaliacaoTipo)
        ' The data layer runs on its default database without a transaction; when no rows match,
        ' the result is an empty list, never Nothing.
        Dim dt As DataTable = DBObrigatoriedadeAvaliacaoTipo.VerificaEstadoDaEquipeComPaciente(codEquipe, codChamado, codPaciente)
        Return MontaLista(dt)
    End Function

    Private Shared Function MontaLista(dt As DataTable) As List(Of BOObrigatoriedadeAvaliacaoTipo)
        Dim oRetorno As New List(Of BOObrigatoriedadeAvaliacaoTipo)
        If dt.Rows.Count >= 1 Then
            For Each row As DataRow In dt.Rows()
                Dim oRole As New BOObrigatoriedadeAvaliacaoTipo
                With oRole
                    For Each oCol As DataColumn In dt.Columns()
                        ' A decision without an event for its team has no EVENTO: it stays Nothing.
                        If row.IsNull(oCol) Then Continue For
                        ' Column names are compared in upper case, so letter case in the query
                        ' does not matter; NOME and any other column are ignored, and CodChamado
                        ' is never set from a row.
                        If oCol.ColumnName.ToUpper = "COD_EQUIPE" Then
                            .CodEquipe = row(oCol)
                        ElseIf oCol.ColumnName.ToUpper = "COD_PACIENTE" Then
                            .CodPaciente = row(oCol)
                        ElseIf oCol.ColumnName.ToUpper = "EVENTO" Then
                            .Evento = row(oCol)
                        End If
                    Next
                End With
                oRetorno.Add(oRole)
            Next
        End If

        Return oRetorno

    End Function

End Class
