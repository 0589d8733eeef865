Imports System.Data.SqlClient

Public Class FiltroEscala
    Public Chave As String
    Public CodEscalas As Integer?
    Public CodEscalasI As Integer?
    Public CodEscalasF As Integer?
    Public CodTurno As Integer?
    Public CodTurnoI As Integer?
    Public CodTurnoF As Integer?
    ''' <summary>
    ''' Duracao is a non-nullable TimeSpan, so unlike the other members it cannot be left unset. It
    ''' defaults to TimeSpan.Zero, and a zero duration looks the same as no value.
    ''' </summary>
    Public Duracao As TimeSpan
    Public HorarioInicio As Date?
    Public HorarioInicioI As Date?
    Public HorarioInicioF As Date?
    Public LotacaoCodBase As Integer?
    Public LotacaoCodBaseI As Integer?
    Public LotacaoCodBaseF As Integer?
    Public LotacaoCodCentral As Integer?
    Public LotacaoCodCentralI As Integer?
    Public LotacaoCodCentralF As Integer?
    Public LotacaoCodEquipe As Integer?
    Public LotacaoCodEquipeI As Integer?
    Public LotacaoCodEquipeF As Integer?
    Public LotacaoCodHospital As Integer?
    Public LotacaoCodHospitalI As Integer?
    Public LotacaoCodHospitalF As Integer?
    Public TipoLotacao As Integer?
    Public TipoLotacaoI As Integer?
    Public TipoLotacaoF As Integer?
    Public CodGeracao As Nullable(Of Integer)
End Class
