' ComboBox subclass carrying one public Boolean flag, initially True.
Imports Microsoft.VisualBasic

Public Class DataGridComboBox
    Inherits ComboBox
    Public isInEditOrNavigateMode As Boolean = True
End Class
