Option Strict On
Option Explicit On

Namespace My.Resources

    ''' <summary>
    ''' Os recursos do projeto: o ícone dos formulários e a figura de espera, guardados como recursos embutidos
    ''' (My Project\true_LifeStar_9.ico e My Project\Spin_1s_200px.gif, imagens em branco no lugar das originais).
    ''' </summary>
    Friend Module Resources

        Private Function Recurso(nome As String) As IO.Stream
            Return GetType(Resources).Assembly.GetManifestResourceStream("SyleNia." & nome)
        End Function

        Friend ReadOnly Property true_LifeStar_9() As System.Drawing.Icon
            Get
                Return New System.Drawing.Icon(Recurso("true_LifeStar_9.ico"))
            End Get
        End Property

        Friend ReadOnly Property Spin_1s_200px() As System.Drawing.Bitmap
            Get
                Return New System.Drawing.Bitmap(Recurso("Spin_1s_200px.gif"))
            End Get
        End Property

    End Module

End Namespace
