''' <summary>
''' Contract for controls that reapply their visual style via AjustaLayOut.
''' </summary>
Public Interface ILayOut
    Sub AjustaLayOut()
End Interface
