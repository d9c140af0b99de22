''' <summary>
''' Checks that a new DataGridComboBox starts in edit-or-navigate mode and is a Windows Forms
''' ComboBox.
''' </summary>
Public Class DataGridComboBoxTests

    <Fact>
    Public Sub StartsInEditOrNavigateMode()
        Dim oComboBox As New ZenleVio.DataGridComboBox

        Assert.True(oComboBox.isInEditOrNavigateMode)
        Assert.IsAssignableFrom(Of System.Windows.Forms.ComboBox)(oComboBox)
    End Sub

End Class
