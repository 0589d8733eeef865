''' <summary>
''' Keeps a public list of threads and tears them down. RemoveThreadsExecucao first collects
''' distinct thread references, compared by identity. It then aborts each one that is not Nothing,
''' ignoring any exception from Abort, and removes it from ListaThreadExecucao. A non-empty list
''' ends as Nothing, as it also does if anything else throws. Callers must therefore assign a new
''' list before adding threads again. An empty list is left in place.
''' </summary>
Public Class BOThread
    Public ListaThreadExecucao As Generic.List(Of System.Threading.Thread)

    #Region "Construtores"
    Sub New()
        ListaThreadExecucao = New Generic.List(Of System.Threading.Thread)()
    End Sub
    #End Region

    ''' <summary>
    ''' Each tracked thread is aborted once and removed, even when several share a Name.
    ''' Abort errors are ignored.
    ''' </summary>
    Public Sub RemoveThreadsExecucao()
        Dim lt As New Generic.List(Of System.Threading.Thread)
        Try
            If ListaThreadExecucao IsNot Nothing AndAlso ListaThreadExecucao.Count > 0 Then

                For Each t As System.Threading.Thread In ListaThreadExecucao
                    If Not lt.Exists(Function(x) x Is t) Then
                        lt.Add(t)
                    End If
                Next


                If lt IsNot Nothing AndAlso lt.Count > 0 Then
                    For Each tt As System.Threading.Thread In lt
                        Try
                            If tt IsNot Nothing Then
                                tt.Abort()
                            End If

                        Catch ex As Exception

                        End Try

                        ListaThreadExecucao.Remove(tt)
                    Next
                End If
                lt = Nothing
                ListaThreadExecucao = Nothing
            End If

        Catch ex As Exception
            lt = Nothing
            ListaThreadExecucao = Nothing
        End Try

    End Sub

End Class
