''' <summary>
''' The matter picker's dialog, shown by KHWPFMatSearch.MatSearch.
''' </summary>
Public Class MatSearchWindow

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
        If lbMatters.SelectedItem Is Nothing Then Return
        DialogResult = True
    End Sub

End Class
