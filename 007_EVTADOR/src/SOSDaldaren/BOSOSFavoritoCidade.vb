' Loads and saves the list of favorite city codes, always against the production database and with
' no transaction.
Imports SyleNia.WOUtils
Imports SAPHPBO.Enumeradores

Namespace SOSDaldaren
Public Class BOSOSFavoritoCidade

    Public Shared Function CarregaLista() As List(Of Integer)
        Return DBSOSFavoritoCidade.CarregaLista(eDatabases.Producao, Nothing)
    End Function

    Public Shared Sub SalvaLista(lista As List(Of Integer))
        DBSOSFavoritoCidade.SalvaLista(lista, eDatabases.Producao, Nothing)
    End Sub


End Class
End Namespace
