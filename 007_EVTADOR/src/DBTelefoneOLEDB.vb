' Loads a client's phone numbers into BOTelefone objects by the same path as address loading. It
' opens and prepares an OLE DB connection, then builds SQL from a stored parameter text with
' MONTAFILTROS replaced by the client filter. CarregaDR maps each row, and the connection is
' released before any error is rethrown. Of the filter, only CodCliente is applied.
Imports System.Text
Imports System.Data.OleDb
Imports TeldeRex

Public Class DBTelefoneOLEDB
    Friend BOTelefoneOLEDB As Object

    ''' <summary>
    ''' An nMaxReg of 0 or less reads all rows. A positive value stops the loop once the list holds
    ''' that many entries.
    ''' </summary>
    Public Shared Function CarregaLista(ByVal Filtro As FiltroTelefoneOLEDB, Optional nMaxReg As Integer = 0) As List(Of BOTelefone)
        Dim Conn As OleDbConnection = Nothing
        Dim CmdTxt As StringBuilder
        Dim aex As ApplicationException = Nothing
        Dim oL As New List(Of BOTelefone)

        'Abre uma conexao com o banco
        Try
            Conn = DBControlOLEDB.GetDBConnection
            DBControlOLEDB.InicializaVariavesOracle(Conn)
        Catch ex As Exception
            DBControlOLEDB.ReleaseDBConnection(Conn)
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabTELEFONESOLEDBSingular")), ex)
        End Try

        CmdTxt = New StringBuilder()
        Try
            Using Cmd As New OleDbCommand
                Dim oParam As New BOParametro
                ' Pieces between '|' are appended in order, and only the MONTAFILTROS piece is
                ' replaced. If the parameter is not loaded, CommandText stays empty.
                If (oParam.CarregaAK1(eParametros.SFTelefonesCarregaLista)) Then
                    For Each c As String In oParam.ValorString.Split("|"c)
                        If (c.Equals("MONTAFILTROS")) Then
                            ' Passing True means the client clause is joined with AND. The stored
                            ' text before the marker has to supply its own WHERE.
                            MontaFiltros(Filtro, CmdTxt, Cmd, True)
                        Else
                            CmdTxt.Append(c)
                        End If
                    Next
                End If

                Cmd.CommandText = CmdTxt.ToString
                Cmd.Connection = Conn
                Using dr = Cmd.ExecuteReader()
                    While (dr.Read())
                        oL.Add(CarregaDR(dr))
                        If nMaxReg > 0 AndAlso oL.Count >= nMaxReg Then Exit While
                    End While
                    dr.Close()
                End Using
            End Using
        Catch ex As Exception
            ' When Filtro is Nothing, the client code slot in the message prints empty. The built
            ' SQL is included so that a failing stored query can be read from the error.
            aex = New ApplicationException(String.Format("Erro durante a carga da lista de TelefoneOLEDB.{0}{2}{0}{1} ", vbNewLine, CmdTxt.ToString, If(Filtro Is Nothing, Nothing, Filtro.CodCliente)), ex)
        End Try
        DBControlOLEDB.ReleaseDBConnection(Conn)
        If aex IsNot Nothing Then
            Throw aex
        End If
        Return oL
    End Function
    Protected Shared Sub MontaFiltros(ByVal Filtro As FiltroTelefoneOLEDB, ByRef sb As StringBuilder, ByRef oCmd As OleDbCommand, ByRef bWhere As Boolean)
        'Realiza a montagem do restante do comando SQL
        If (Not Filtro Is Nothing) Then
            ' A CodCliente of Nothing equals String.Empty under VB string comparison, so no clause
            ' is added.
            If Filtro.CodCliente <> String.Empty Then 'Se o código do cliente estiver preenchido então filtra pelo cliente
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                'Filtra pelo cliente
                sb.Append(vbTab + "P.COD_CLIENTE = ? ")
                ' The '?' marker is matched by position. The value is sent as a VarChar parameter
                ' declared with size 26.
                oCmd.Parameters.Add("@pCodCliente", OleDbType.VarChar, 26)
                oCmd.Parameters.Item("@pCodCliente").Value = Filtro.CodCliente
            End If
        End If
    End Sub

    Private Shared Function CarregaDR(ByVal dr As OleDbDataReader) As BOTelefone
        Dim o As New BOTelefone

        ' The stored query must return each column named here, or the indexer throws. NULL values
        ' become String.Empty.
        If dr("DDD") IsNot DBNull.Value Then
            o._Ddd = dr("DDD")
        Else
            o._Ddd = String.Empty
        End If
        If dr("NUMERO") IsNot DBNull.Value Then
            o.Numero = dr("NUMERO")
        Else
            o.Numero = String.Empty
        End If
        If dr("ENDERECO") IsNot DBNull.Value Then
            o._Endereco = dr("ENDERECO")
        Else
            o._Endereco = String.Empty
        End If
        If dr("NUMERAL") IsNot DBNull.Value Then
            o._Numeral = dr("NUMERAL")
        Else
            o._Numeral = String.Empty
        End If
        If dr("COMPLEMENTO") IsNot DBNull.Value Then
            o._Complemento = dr("COMPLEMENTO")
        Else
            o._Complemento = String.Empty
        End If
        If dr("DESCRICAO") IsNot DBNull.Value Then
            o._Descricao = dr("DESCRICAO")
        Else
            o._Descricao = String.Empty
        End If
        ' BAIRRO6 and CIDADE6 are read under these exact column names, so the stored query must
        ' return them as written.
        If dr("BAIRRO6") IsNot DBNull.Value Then
            o.Bairro6 = dr("BAIRRO6")
        Else
            o.Bairro6 = String.Empty
        End If
        If dr("CIDADE6") IsNot DBNull.Value Then
            o.Cidade6 = dr("CIDADE6")
        Else
            o.Cidade6 = String.Empty
        End If
        CarregaDR = o
    End Function

End Class
