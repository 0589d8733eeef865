' Holds one "indique amigo" record, made of text, image and timestamp, and loads, saves and
' removes it by passing itself to the database layer. The object must carry text or an image
' before it can be saved. The record whose code is COD_UNICO cannot be removed.
Imports TeldeRex
Imports SyleNia.WOUtils

Namespace SOSDaldaren
Public Class BOSOSIndiqueAmigo
    ''' <summary>
    ''' Remove refuses the record with this code.
    ''' </summary>
    Public Const COD_UNICO As Integer = 1

#Region "Propriedades básicas"
    ''' <summary>
    ''' The constructor sets this to production, and ZeraObjeto leaves it unchanged.
    ''' </summary>
    Protected Friend _DefaultDB As eDatabases
    Property CurrentDB() As eDatabases
        Get
            Return _DefaultDB
        End Get
        Set(value As eDatabases)
            _DefaultDB = value
        End Set
    End Property

    Protected Friend _CodIndiqueAmigo As Integer?
    Property CodIndiqueAmigo() As Integer?
        Get
            Return _CodIndiqueAmigo
        End Get
        Set(value As Integer?)
            _CodIndiqueAmigo = value
        End Set
    End Property

    Protected Friend _Imagem As Byte()
    Property Imagem() As Byte()
        Get
            Return _Imagem
        End Get
        Set(value As Byte())
            _Imagem = value
        End Set
    End Property

    Protected Friend _Texto As String
    Property Texto() As String
        Get
            Return _Texto
        End Get
        Set(value As String)
            ' A value of exactly 200 characters is accepted. A Nothing value fails on Length
            ' before this check.
            If value.Length > 200 Then
                Throw New ApplicationException("Texto só pode aceitar valores de até 200 caracteres. O valor '" + value + "' não é válido.")
            Else
                _Texto = value
            End If
        End Set
    End Property

    Protected Friend _Tstamp As Integer?
    Property Tstamp() As Integer?
        Get
            Return _Tstamp
        End Get
        Set(value As Integer?)
            _Tstamp = value
        End Set
    End Property
#End Region

    Public Sub New()
        _DefaultDB = eDatabases.Producao
    End Sub

    ''' <summary>
    ''' Texto is reset to an empty string rather than Nothing.
    ''' </summary>
    Protected Sub ZeraObjeto()
        _CodIndiqueAmigo = Nothing
        _Texto = String.Empty
        _Imagem = Nothing
        _Tstamp = Nothing
    End Sub

    ''' <summary>
    ''' The database layer fills this same instance, and the Boolean it returns is passed straight
    ''' back.
    ''' </summary>
    Public Function Carrega(ByVal CodIndiqueAmigo As Int32, Optional Trans As Object = Nothing) As Boolean ' Função que carrega as propriedades do objeto
        Return DBSOSIndiqueAmigo.Carrega(Me, CodIndiqueAmigo, Trans)
    End Function


    Public Sub Salva(Optional ByVal Trans As Object = Nothing)
        ' Blank text is allowed only if an image with at least one byte is present. For example,
        ' text "  " together with a zero-length image throws.
        If String.IsNullOrWhiteSpace(_Texto) Then
            If _Imagem Is Nothing OrElse _Imagem.Length = 0 Then
                Throw New ApplicationException($"É necessário definir {ML.Valor("frmIndiqueAmigoTexto")} ou {ML.Valor("frmIndiqueAmigoImagem")}.")
            End If
        End If

        DBSOSIndiqueAmigo.Salva(Me, Trans)
    End Sub

    Public Sub Remove(Optional Trans As Object = Nothing)
        ' This check runs first, so the comparison with COD_UNICO below always has a value to
        ' compare.
        If Not _CodIndiqueAmigo.HasValue Then
            Throw New ApplicationException("Esta questao ainda não foi salva e portanto não pode ser removida.")
        End If

        If _CodIndiqueAmigo = COD_UNICO Then
            Throw New ApplicationException("Esta questao não pode ser removida.")
        End If

        DBSOSIndiqueAmigo.Remove(Me, Trans)
    End Sub

    Public Function DeepClone() As BOSOSIndiqueAmigo
        ' MemberwiseClone shares the array reference, so the image is copied separately to keep
        ' changes to the clone's bytes away from the original.
        Dim clone As BOSOSIndiqueAmigo = Me.MemberwiseClone()

        If Me.Imagem IsNot Nothing Then
            clone.Imagem = Me.Imagem.Clone
        End If

        Return clone
    End Function
End Class
End Namespace
