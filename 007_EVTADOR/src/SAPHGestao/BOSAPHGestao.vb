' Reports whether the SAPHGestao module is installed. DBSAPHGestao is asked only on the first
' read, and the answer is kept in a shared field for the rest of the process.
Namespace SAPHGestao
Public Class BOSAPHGestao

    ''' <summary>
    ''' Empty until the first read. If the check throws, the field stays empty, so the next read
    ''' asks again.
    ''' </summary>
    Private Shared _moduloInstalado As Boolean?

    Public Shared ReadOnly Property ModuloSAPHGestaoInstalado As Boolean
        Get
            If Not _moduloInstalado.HasValue Then
                _moduloInstalado = TestaInstalacaoModuloSAPHGestao()
            End If
            Return _moduloInstalado
        End Get
    End Property

    Private Shared Function TestaInstalacaoModuloSAPHGestao() As Boolean

        Return DBSAPHGestao.TestaInstalacaoModuloSAPHGestao()

    End Function

End Class
End Namespace
