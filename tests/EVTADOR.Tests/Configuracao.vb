''' <summary>
''' Settings that a test changes for itself, through the program's own BOParametro (DBParametro for a rule whose
''' switch-on check looks further than the test), and puts back afterwards.
''' </summary>
Friend Module Configuracao

    ''' <summary>
    ''' Saves the global PARAMETROS row of the type with this value (in the column of its TipoValor) and gives back
    ''' what puts the row as it was: the earlier value, or no row.
    ''' </summary>
    Friend Function DefineParametro(tipo As eParametros, tipoValor As eTiposValorParametro, valor As Object) As Action
        Dim p As New BOParametro
        Dim existia As Boolean = p.CarregaAK1(tipo)
        Dim anterior = (p.TipoValor, p.ValorInt, p.ValorBit, p.ValorString, p.ValorText)
        If Not existia Then
            p.TipoParametro = tipo
            p.Nome = tipo.ToString()
            p.Especifico = False
        End If
        Escreve(p, tipoValor, valor)
        p.Salva()
        Return Sub()
                   Dim atual As New BOParametro
                   atual.CarregaAK1(tipo)
                   If existia Then
                       atual.TipoValor = anterior.TipoValor
                       atual.ValorInt = anterior.ValorInt
                       atual.ValorBit = anterior.ValorBit
                       atual.ValorString = anterior.ValorString
                       atual.ValorText = anterior.ValorText
                       atual.Salva()
                   Else
                       atual.Remove()
                   End If
               End Sub
    End Function

    Private Sub Escreve(p As BOParametro, tipoValor As eTiposValorParametro, valor As Object)
        p.TipoValor = tipoValor
        p.ValorInt = Nothing
        p.ValorBit = Nothing
        p.ValorString = String.Empty
        p.ValorText = String.Empty
        Select Case tipoValor
            Case eTiposValorParametro.Inteiro
                p.ValorInt = CInt(valor)
            Case eTiposValorParametro.Bit
                p.ValorBit = CBool(valor)
            Case eTiposValorParametro.TextoLongo
                p.ValorText = CStr(valor)
            Case Else
                p.ValorString = CStr(valor)
        End Select
    End Sub

    ''' <summary>
    ''' The team/vehicle rule of that parameter (128, 129, seeded switched off) switched on or off in its row, as it stands
    ''' in an installation: DBParametro, since BOParametro's switch-on check looks at every team of the database.
    ''' </summary>
    Friend Sub DefineRegra(tipo As eParametros, ligada As Boolean)
        Dim p As New BOParametro
        p.CarregaAK1(tipo)
        p.ValorBit = ligada
        DBParametro.Salva(p)
    End Sub

    ''' <summary>A secret as the code stores it: encrypted with the reading class's own Cryptography password.</summary>
    Friend Function Cifra(senha As String, texto As String) As String
        Dim c As New Cryptography With {.SetPassword = senha}
        Return c.EncryptString(texto)
    End Function

End Module
