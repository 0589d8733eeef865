''' <summary>
''' Selects a form control kind, with text box 1, combo box 2 and check box 3.
''' </summary>
Public Enum eParamForm
    FormTextBox = 1
    FormComboBox = 2
    FormCheckBox = 3
End Enum
