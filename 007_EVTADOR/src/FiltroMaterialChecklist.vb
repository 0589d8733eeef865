''' <summary>
''' Conforme and OrdebyDesc are Boolean?, so each can be left unset as well as set to True or False.
''' </summary>
Public Class FiltroMaterialChecklist
#Region "Declarações"
    Public CodChecklist As Nullable(Of Integer)
    Public CodChecklistI As Nullable(Of Integer)
    Public CodChecklistF As Nullable(Of Integer)
    Public CodMaterialChecklist As Nullable(Of Integer)
    Public CodMaterialChecklistI As Nullable(Of Integer)
    Public CodMaterialChecklistF As Nullable(Of Integer)
    Public CodMaterialEstoque As Nullable(Of Integer)
    Public CodMaterialEstoqueI As Nullable(Of Integer)
    Public CodMaterialEstoqueF As Nullable(Of Integer)
    Public Conforme As Nullable(Of Boolean)
    ''' <summary>
    ''' The EstoqueObservado fields are Decimal, so fractional stock amounts compare exactly.
    ''' </summary>
    Public EstoqueObservado As Nullable(Of Decimal)
    Public EstoqueObservadoI As Nullable(Of Decimal)
    Public EstoqueObservadoF As Nullable(Of Decimal)
    Public Timestamp As Nullable(Of Integer)
    Public CodEstoque As Nullable(Of Integer)
    Public OrdebyDesc As Nullable(Of Boolean)
#End Region
End Class
