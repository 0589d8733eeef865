Imports SAPHPBO.DB
Imports System.Data.Common
''' <summary>
''' Read-only client record. Public members can only read. Values are set through the Protected
''' Friend fields, which are open to this assembly and to subclasses.
''' </summary>
Public Class BOClienteOLEDB
#Region "Campos"
   ''' <summary>
   ''' Nullable types mark values the source may leave empty. Each String field is Nothing until
   ''' something sets it.
   ''' </summary>
   Protected Friend _CodCl As Nullable(Of Integer)
   ''' <summary>
   ''' Text code, kept apart from the numeric _CodCl. Nothing in this class keeps the two in step.
   ''' Carrega's parameter has the same name and is also a String.
   ''' </summary>
   Protected Friend _CodCliente As String
   Protected Friend _Bandeiras As String
   Protected Friend _Nome As String
   Protected Friend _Profissao As String
   ''' <summary>
   ''' Nothing here means no birth date. That is distinct from Date.MinValue, which a plain Date
   ''' field would hold by default. No age is derived in this class.
   ''' </summary>
   Protected Friend _DataNasc As Nullable(Of Date)
   ''' <summary>
   ''' This is free text. No set of allowed codes is enforced here, so whatever value is loaded is
   ''' returned unchanged; the same holds for _EstCivil below.
   ''' </summary>
   Protected Friend _Sexo As String
   Protected Friend _EstCivil As String
   ''' <summary>
   ''' Held as a String, so no digit count or check-digit test is made. Any punctuation or spacing
   ''' in the source value passes through unchanged.
   ''' </summary>
   Protected Friend _CpfCnpj As String
   ''' <summary>
   ''' Weight and height are kept as text, so this class does no numeric parsing or unit check on
   ''' them.
   ''' </summary>
   Protected Friend _Peso As String
   Protected Friend _Altura As String
   ''' <summary>
   ''' These history fields are each a single String. Several medicines, surgeries, allergies or
   ''' doctors must therefore travel inside one text value, and this class never splits or joins
   ''' them.
   ''' </summary>
   Protected Friend _Hospitalizacao As String
   Protected Friend _Religiao As String
   Protected Friend _MedicamentosUso As String
   Protected Friend _CirurgiasRealizadas As String
   Protected Friend _Alergias As String
   Protected Friend _MedicosAtendimento As String
   Protected Friend _HospitaisAtendimento As String
   ''' <summary>
   ''' Parent names are stored as two separate texts, and neither is required when the other is
   ''' present.
   ''' </summary>
   Protected Friend _FiliacaoPai As String
   Protected Friend _FiliacaoMae As String
   Protected Friend _Doencas As String
   ''' <summary>
   ''' These are generic slots whose meaning is not fixed anywhere in this class. Their types differ
   ''' from slot to slot, as the note at _Campo3 explains.
   ''' </summary>
   Protected Friend _Campo1 As String
   Protected Friend _Campo2 As String
   ''' <summary>
   ''' Campo3 is an Integer and Campo4 to Campo7 are dates; the other Campo fields are text. A type
   ''' change here reaches ConverteParaBOCliente, which passes this whole object on.
   ''' </summary>
   Protected Friend _Campo3 As Nullable(Of Integer)
   Protected Friend _Campo4 As Nullable(Of Date)
   Protected Friend _Campo5 As Nullable(Of Date)
   Protected Friend _Campo6 As Nullable(Of Date)
   Protected Friend _Campo7 As Nullable(Of Date)
   Protected Friend _Campo8 As String
   Protected Friend _Campo9 As String
   Protected Friend _Campo10 As String
   Protected Friend _Campo11 As String
   Protected Friend _Campo12 As String
   ''' <summary>
   ''' These are the overall dates for the record. This class never compares them with each other or
   ''' with the band pairs below.
   ''' </summary>
   Protected Friend _DataInclusao As Nullable(Of Date)
   Protected Friend _DataExclusao As Nullable(Of Date)
   ''' <summary>
   ''' Ten numbered bands, each with its own inclusion and exclusion date pair, kept apart from the
   ''' overall DataInclusao and DataExclusao.
   ''' </summary>
   Protected Friend _DataInclusao_Band1 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band1 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band2 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band2 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band3 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band3 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band4 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band4 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band5 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band5 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band6 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band6 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band7 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band7 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band8 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band8 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band9 As Nullable(Of Date)
   Protected Friend _DataExclusao_Band9 As Nullable(Of Date)
   Protected Friend _DataInclusao_Band10 As Nullable(Of Date)
   ''' <summary>
   ''' Band10 is the last pair. An eleventh band would need a new field pair and a new property
   ''' pair, since nothing here loops over bands.
   ''' </summary>
   Protected Friend _DataExclusao_Band10 As Nullable(Of Date)
#End Region
#Region "Propriedades e métodos"
   ''' <summary>
   ''' Each property below only returns its field, with no defaulting, trimming or formatting.
   ''' </summary>
   Public ReadOnly Property CodCliente() As String
      Get
         ' This returns Nothing until _CodCliente has been set. Without a setter, outside callers
         ' cannot change the value, but code in this assembly and subclasses can still write the
         ' field directly, so a value read earlier may differ later.
         Return Me._CodCliente
      End Get
   End Property
   Public ReadOnly Property Alergias() As String
      Get
         Return Me._Alergias
      End Get
   End Property
   Public ReadOnly Property Altura() As String
      Get
         Return Me._Altura
      End Get
   End Property
   Public ReadOnly Property Bandeiras() As String
      Get
         Return Me._Bandeiras
      End Get
   End Property
   Public ReadOnly Property Campo1() As String
      Get
         Return Me._Campo1
      End Get
   End Property
   Public ReadOnly Property Campo2() As String
      Get
         Return Me._Campo2
      End Get
   End Property
   Public ReadOnly Property Campo8() As String
      Get
         Return Me._Campo8
      End Get
   End Property
   Public ReadOnly Property Campo9() As String
      Get
         Return Me._Campo9
      End Get
   End Property
   Public ReadOnly Property Campo10() As String
      Get
         Return Me._Campo10
      End Get
   End Property
   Public ReadOnly Property Campo11() As String
      Get
         Return Me._Campo11
      End Get
   End Property
   Public ReadOnly Property Campo12() As String
      Get
         Return Me._Campo12
      End Get
   End Property
   Public ReadOnly Property Campo3() As Nullable(Of Integer)
      Get
         ' Test HasValue before reading Value. When no number was set, reading Value throws
         ' InvalidOperationException, and comparing against Nothing with = yields Nothing rather
         ' than False.
         Return Me._Campo3
      End Get
   End Property
   Public ReadOnly Property Campo4() As Nullable(Of Date)
      Get
         ' The same HasValue rule applies to every Nullable(Of Date) property in this class,
         ' Campo4 through Campo7 and all the Data properties included.
         Return Me._Campo4
      End Get
   End Property
   Public ReadOnly Property Campo5() As Nullable(Of Date)
      Get
         Return Me._Campo5
      End Get
   End Property
   Public ReadOnly Property Campo6() As Nullable(Of Date)
      Get
         Return Me._Campo6
      End Get
   End Property
   Public ReadOnly Property Campo7() As Nullable(Of Date)
      Get
         Return Me._Campo7
      End Get
   End Property
   Public ReadOnly Property CirurgiasRealizadas() As String
      Get
         Return Me._CirurgiasRealizadas
      End Get
   End Property
   Public ReadOnly Property CodCl() As Nullable(Of Integer)
      Get
         ' Nothing here means no numeric code was set. A caller can tell that apart from a real
         ' code of 0, which an Integer field could not show.
         Return Me._CodCl
      End Get
   End Property
   Public ReadOnly Property CpfCnpj() As String
      Get
         Return Me._CpfCnpj
      End Get
   End Property
   Public ReadOnly Property DataInclusao() As Nullable(Of Date)
      Get
         Return Me._DataInclusao
      End Get
   End Property
   Public ReadOnly Property DataNasc() As Nullable(Of Date)
      Get
         Return Me._DataNasc
      End Get
   End Property
   Public ReadOnly Property Doencas() As String
      Get
         Return Me._Doencas
      End Get
   End Property
   Public ReadOnly Property EstCivil() As String
      Get
         Return Me._EstCivil
      End Get
   End Property
   Public ReadOnly Property FiliacaoMae() As String
      Get
         Return Me._FiliacaoMae
      End Get
   End Property
   Public ReadOnly Property FiliacaoPai() As String
      Get
         Return Me._FiliacaoPai
      End Get
   End Property
   Public ReadOnly Property HospitaisAtendimento() As String
      Get
         Return Me._HospitaisAtendimento
      End Get
   End Property
   Public ReadOnly Property Hospitalizacao() As String
      Get
         Return Me._Hospitalizacao
      End Get
   End Property
   Public ReadOnly Property MedicamentosUso() As String
      Get
         Return Me._MedicamentosUso
      End Get
   End Property
   Public ReadOnly Property MedicosAtendimento() As String
      Get
         Return Me._MedicosAtendimento
      End Get
   End Property
   Public ReadOnly Property Nome() As String
      Get
         ' This returns Nothing if the name was never set. Concatenating with & treats Nothing as
         ' an empty string, but calling a method such as Trim on the result throws
         ' NullReferenceException.
         Return Me._Nome
      End Get
   End Property
   Public ReadOnly Property Peso() As String
      Get
         ' The stored text is returned as is. Turning it into a number is the caller's job, and
         ' the caller must cope with Nothing or non-numeric content.
         Return Me._Peso
      End Get
   End Property
   Public ReadOnly Property Profissao() As String
      Get
         Return Me._Profissao
      End Get
   End Property
   Public ReadOnly Property Religiao() As String
      Get
         Return Me._Religiao
      End Get
   End Property
   Public ReadOnly Property Sexo() As String
      Get
         Return Me._Sexo
      End Get
   End Property
   Public ReadOnly Property DataExclusao() As Nullable(Of Date)
      Get
         ' No active or excluded flag is derived from this date. A caller must decide that itself,
         ' and it also has the per-band exclusion dates to weigh.
         Return Me._DataExclusao
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band1() As Nullable(Of Date)
      Get
         ' Each band pair is read on its own. Nothing checks that inclusion comes before
         ' exclusion, so a pair holding only an exclusion date, or dates in reverse order, comes
         ' back exactly as stored.
         Return Me._DataInclusao_Band1
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band1() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band1
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band2() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band2
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band2() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band2
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band3() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band3
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band3() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band3
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band4() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band4
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band4() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band4
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band5() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band5
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band5() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band5
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band6() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band6
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band6() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band6
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band7() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band7
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band7() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band7
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band8() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band8
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band8() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band8
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band9() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band9
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band9() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band9
      End Get
   End Property
   Public ReadOnly Property DataInclusao_Band10() As Nullable(Of Date)
      Get
         Return Me._DataInclusao_Band10
      End Get
   End Property
   Public ReadOnly Property DataExclusao_Band10() As Nullable(Of Date)
      Get
         Return Me._DataExclusao_Band10
      End Get
   End Property

   ''' <summary>
   ''' Fills this same instance for the given code. The Boolean is whatever DBClienteOLEDB.Carrega
   ''' returns.
   ''' </summary>
   Public Function Carrega(ByVal CodCliente As String) As Boolean
      ' Me is passed, so the loader works on this very object and no new record is returned.
      ' Inside this method, CodCliente names the parameter rather than the property, so the
      ' argument is sent even when _CodCliente already holds a different code.
      Return DBClienteOLEDB.Carrega(Me, CodCliente)
   End Function
   ''' <summary>
   ''' Creates a new BOCliente with CodTipoCl already 1. It passes that object, this record and a
   ''' list of property names to DBControlOLEDB.PublicInstancePropertiesEqual and returns the
   ''' result. CodTipoCl and CodCl are both in the list, so when a property is added to either
   ''' class, check whether its name belongs in the list too. Friend limits callers to this
   ''' assembly.
   ''' </summary>
   Friend Function ConverteParaBOCliente() As BOCliente
      ' The With initializer runs after BOCliente's constructor, so CodTipoCl is 1 when the helper
      ' receives the object, whatever the constructor assigned. The generic arguments list the
      ' target type first and this class second, in the same order as the two objects passed. The
      ' name array is built fresh on each call from the literal, so editing it changes only this
      ' conversion.
      Return DBControlOLEDB.PublicInstancePropertiesEqual(Of BOCliente, BOClienteOLEDB)(New BOCliente With {.CodTipoCl = 1}, Me, {"CurrentDB", "CodCl", "CodTipoCl", "TipoCliente", "DataAtualizacao", "NomeAlt", "NroVidas", "CodSingular", "Singular"})
   End Function
#End Region
End Class
