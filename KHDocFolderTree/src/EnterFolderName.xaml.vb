''' <summary>
''' Asks for a folder's name. Cancelled stays True unless OK is pressed.
''' </summary>
Public Class EnterFolderName
  Public Property Cancelled As Boolean = True
  Public Property FolderName As String

  Public Sub New(ByVal sFolderName As String)
    InitializeComponent()
    FolderName = sFolderName
    tbFolderName.Text = sFolderName
    tbFolderName.SelectAll()
    tbFolderName.Focus()
  End Sub

  Private Sub btnOK_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles btnOK.Click
    FolderName = tbFolderName.Text
    Cancelled = False
    Close()
  End Sub
End Class
