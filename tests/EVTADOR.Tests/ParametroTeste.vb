''' <summary>
''' Writes the default PARAMETROS row of a type, as an administrator sets it, in the column of its kind
''' (Nothing removes the row; bTextoLongo for the ones read as ValorText). BOParametro.CacheValor* keep what they first loaded for the process, so this
''' serves the parameters read through CarregaAK1. Tests put back what they change in a Finally.
''' </summary>
Friend Module ParametroTeste

    Public Sub Define(nTipo As eParametros, Optional oValor As Object = Nothing, Optional bTextoLongo As Boolean = False)
        DBControl.ExecuteSQL("DELETE FROM PARAMETROS WHERE COD_CENTRAL IS NULL AND TIPO_PARAMETRO = " & CInt(nTipo), eDatabases.Producao)
        If oValor Is Nothing Then Return
        Dim nTipoValor As eTiposValorParametro = If(TypeOf oValor Is Boolean, eTiposValorParametro.Bit, If(TypeOf oValor Is Integer, eTiposValorParametro.Inteiro,
            If(bTextoLongo, eTiposValorParametro.TextoLongo, eTiposValorParametro.Texto)))
        Dim sColuna As String = If(nTipoValor = eTiposValorParametro.Bit, "VALOR_BIT", If(nTipoValor = eTiposValorParametro.Inteiro, "VALOR_INT",
            If(nTipoValor = eTiposValorParametro.TextoLongo, "VALOR_TEXT", "VALOR_STRING")))
        Dim oConexao As SqlConnection = DBControl.GetDBConnection(eDatabases.Producao)
        Try
            Using oCmd As New SqlCommand("INSERT INTO PARAMETROS (TIPO_PARAMETRO, NOME, TIPO_VALOR, " & sColuna & ") VALUES (@TIPO, @NOME, @TIPO_VALOR, @VALOR)", oConexao)
                oCmd.Parameters.AddWithValue("@TIPO", CInt(nTipo))
                oCmd.Parameters.AddWithValue("@NOME", nTipo.ToString())
                oCmd.Parameters.AddWithValue("@TIPO_VALOR", CInt(nTipoValor))
                oCmd.Parameters.AddWithValue("@VALOR", oValor)
                oCmd.ExecuteNonQuery()
            End Using
        Finally
            DBControl.ReleaseDBConnection(oConexao)
        End Try
    End Sub

End Module
