Imports System.Data.SqlClient

Public Class DBConsultaTrecho_ConsultaCustomizada
    Inherits DB_Generico

    ' Construtor
    Sub New()
        ' Five fields at indices 0 to 4, each mapping a property name to its column, SQL type,
        ' nullability and allowed filter operators; keys filter by equality and TrechoSQL by like.
        ReDim Campos(4)
        Campos(0) = New DB_Generico.Campo("CodConsultaTrecho", "COD_CONSULTA_TRECHO", SqlDbType.Int, False, New String() {"igual"}, "Código do Tipo do Trecho")
        Campos(1) = New DB_Generico.Campo("CodConsulta", "COD_CONSULTA", SqlDbType.Int, False, New String() {"igual"}, "Código da Consulta")
        Campos(2) = New DB_Generico.Campo("CodTrecho", "COD_TRECHO", SqlDbType.Int, False, New String() {"igual"}, "Código do Trecho")
        Campos(3) = New DB_Generico.Campo("TrechoSQL", "TRECHO_SQL", SqlDbType.VarChar, True, New String() {"like"}, "Trecho - SQL")
        Campos(4) = New DB_Generico.Campo("TStamp", "TSTAMP", SqlDbType.Timestamp, False, arrFiltroVazio, "")

        CampoChavePrimaria = Campos(0)

        ' The alternate key is the pair of consultation code and trecho code, the lookup used by
        ' CarregaAK1.
        ReDim CamposAK(1)
        CamposAK(0) = Campos(1)
        CamposAK(1) = Campos(2)

        CampoUltimaAlteracao = Nothing
        ' TSTAMP is the row-version column; no last-changed column is used.
        CampoTimeStamp = Campos(4)

        NomeDoBO = "Trechos de SQL de Consulta Customizada"
        NomeDaTabela = "CONSULTAS_TRECHOS"
    End Sub

    Public Function CarregaAK1(ByRef obj As BOConsultaTrecho_ConsultaCustomizada, ByVal prmCodConsulta As Integer, ByVal prmCodTrecho As Integer, Optional ByVal Trans As Object = Nothing) As Boolean
        Dim arrayValorCamposAK(1) As Object

        ' Values must follow CamposAK order, consultation code first and trecho code second.
        arrayValorCamposAK(0) = prmCodConsulta
        arrayValorCamposAK(1) = prmCodTrecho

        CarregaAK1 = CarregaAK1_(obj, arrayValorCamposAK, Trans, Nothing)
    End Function
End Class
