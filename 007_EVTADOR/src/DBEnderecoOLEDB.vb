' Loads a client's addresses from the database into BOEndereco objects. CarregaList opens a
' connection through DBControlOLEDB and sets the Oracle session options. It then builds its SQL
' from a stored parameter text in which the piece MONTAFILTROS is replaced by the clause that
' MontaFiltros writes. CarregaDR turns each row into an object. The connection is released before
' any error is rethrown, and every failure reaches the caller wrapped in an ApplicationException.
Imports System.Text
Imports System.Data.OleDb
Imports TeldeRex

Public Class DBEnderecoOLEDB
    ''' <summary>
    ''' An nMaxReg of 0 or less reads every row. With 5, reading stops right after the fifth object
    ''' is added.
    ''' </summary>
    Public Shared Function CarregaList(ByVal Filtro As FiltroEnderecoOLEDB, Optional nMaxReg As Integer = 0) As List(Of BOEndereco)
        Dim Conn As OleDbConnection = Nothing
        Dim CmdTxt As StringBuilder
        Dim aex As ApplicationException = Nothing
        Dim oL As New List(Of BOEndereco)

        'Abre uma conexao com o banco
        Try
            Conn = DBControlOLEDB.GetDBConnection
            DBControlOLEDB.InicializaVariavesOracle(Conn)
        Catch ex As Exception
            ' Conn is still Nothing if GetDBConnection itself failed. ReleaseDBConnection checks
            ' for that and only closes and disposes a connection that exists.
            DBControlOLEDB.ReleaseDBConnection(Conn)
            Throw New ApplicationException(String.Format(ML.Valor("WErroDeConexaoBD"), ML.Valor("TabENDERECOSOLEDBSingular")), ex)
        End Try

        CmdTxt = New StringBuilder()
        Try
            Using Cmd As New OleDbCommand
                Dim oParam As New BOParametro
                ' The stored SQL is split on '|'. Each piece is copied as it is, except the piece
                ' MONTAFILTROS, so 'A|MONTAFILTROS|B' gives A, then the client clause, then B. If
                ' the parameter is not loaded, the command text stays empty.
                If (oParam.CarregaAK1(eParametros.SFEnderecosCarregaLista)) Then
                    For Each c As String In oParam.ValorString.Split("|"c)
                        If (c.Equals("MONTAFILTROS")) Then
                            ' True is passed for bWhere, so an added clause always starts with
                            ' AND. The stored text before the marker must therefore already hold
                            ' its own WHERE.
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
            ' The error is stored rather than thrown so that the connection below is released
            ' first. The message carries the built SQL and the client code, which is empty when
            ' Filtro is Nothing.
            aex = New ApplicationException(String.Format("Erro durante a carga da lista de EnderecoOLEDB.{0}{2}{0}{1} ", vbNewLine, CmdTxt.ToString, If(Filtro Is Nothing, String.Empty, Filtro.CodCliente)), ex)
        End Try
        DBControlOLEDB.ReleaseDBConnection(Conn)
        If aex IsNot Nothing Then
            Throw aex
        End If
        Return oL
    End Function
    Private Shared Sub MontaFiltros(ByVal Filtro As FiltroEnderecoOLEDB, ByRef sb As StringBuilder, ByRef oCmd As OleDbCommand, ByRef bWhere As Boolean)
        'Realiza a montagem do restante do comando SQL
        If (Not Filtro Is Nothing) Then
            ' In VB, a CodCliente of Nothing compares equal to String.Empty, so it adds no filter
            ' either.
            If Filtro.CodCliente <> String.Empty Then 'Se o código do cliente estiver preenchido então filtra pelo cliente
                If Not bWhere Then
                    sb.Append(" WHERE ")
                    bWhere = True
                Else
                    sb.Append(" AND ")
                End If
                'Filtra pelo cliente
                sb.Append(vbTab + "P.COD_CLIENTE = ? ")
                ' OLE DB binds '?' markers by position, not by parameter name. Parameters must be
                ' added in the same order as their markers appear in the text.
                oCmd.Parameters.Add("@pCodCliente", OleDbType.VarChar, 26)
                oCmd.Parameters.Item("@pCodCliente").Value = Filtro.CodCliente
            End If
        End If
    End Sub

    Private Shared Function CarregaDR(ByVal dr As OleDbDataReader) As BOEndereco
        Dim o As New BOEndereco

        ' Type text starting with an upper-case 'R' maps to Residencial and any other text maps to
        ' Comercial. So 'RES' gives Residencial, while 'res' or 'COM' give Comercial.
        If dr("TIPO_ENDERECO") IsNot DBNull.Value Then
            If dr("TIPO_ENDERECO").ToString.StartsWith("R") Then
                o._TipoEndereco = eTiposEnderecos.Residencial
            Else
                o._TipoEndereco = eTiposEnderecos.Comercial
            End If
        Else
            o._TipoEndereco = Nothing
        End If

        ' Every column read here must be in the stored query's result, or the reader's indexer
        ' throws. A NULL column becomes String.Empty instead of DBNull.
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
        If dr("CEP") IsNot DBNull.Value Then
            o._Cep = dr("CEP")
        Else
            o._Cep = String.Empty
        End If
        If dr("DESCRICAO") IsNot DBNull.Value Then
            o._Descricao = dr("DESCRICAO")
        Else
            o._Descricao = String.Empty
        End If
        If dr("REFERENCIA") IsNot DBNull.Value Then
            o._Referencia = dr("REFERENCIA")
        Else
            o._Referencia = String.Empty
        End If

        If dr("BAIRRO") IsNot DBNull.Value Then
            o.BairroStr = dr("BAIRRO")
        Else
            o.BairroStr = String.Empty
        End If

        If dr("CIDADE") IsNot DBNull.Value Then
            o.CidadeStr = dr("CIDADE")
        Else
            o.CidadeStr = String.Empty
        End If

        If dr("UF") IsNot DBNull.Value Then
            o.UF = dr("UF")
        Else
            o.UF = String.Empty
        End If

        If dr("PAIS") IsNot DBNull.Value Then
            o.Pais = dr("PAIS")
        Else
            o.Pais = String.Empty
        End If

        CarregaDR = o
    End Function
End Class
