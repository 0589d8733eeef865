''' <summary>
''' The licence check stays in force. No key is made for it: with none, and with one that the
''' project's Cryptography does not take, BOUtil.Valida answers -1.
''' </summary>
Public Class LicencaTests

    <Fact>
    Public Sub ValidaSemChaveOuComChaveInvalidaDaMenosUm()
        Banco.Inicializa()
        Assert.Equal(-1, BOUtil.Valida())
        Try
            ' A key written in plain text, as a forger would try it.
            DBControl.ExecuteSQL("INSERT INTO PARAMETROS (TIPO_PARAMETRO, NOME, TIPO_VALOR, VALOR_STRING) VALUES (45, 'ChaveAtivacao', 2, 'CENTRAL E02-31/12/2099')", eDatabases.Producao)
            Assert.Equal(-1, BOUtil.Valida())
        Finally
            DBControl.ExecuteSQL("DELETE FROM PARAMETROS WHERE TIPO_PARAMETRO = 45", eDatabases.Producao)
        End Try
    End Sub

End Class
