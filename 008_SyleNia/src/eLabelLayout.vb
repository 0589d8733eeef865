' Enumerates label layout kinds, including panel variants of label and title.
Imports System.Windows.Forms

Public Enum eLabelLayout As Short
    Label = 1
    Info = 2
    Title = 3
    LabelPanel = 4
    TitlePanel = 5
End Enum
