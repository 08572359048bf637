''' <summary>
''' The part's embedded folder images and its messages (Messages.resx).
''' </summary>
Friend NotInheritable Class ResCode
  ''' <summary>
  ''' Messages come from the resources named KHDocFolderTree.Messages in this assembly.
  ''' </summary>
  Private Shared ReadOnly moMessages As New Resources.ResourceManager("KHDocFolderTree.Messages", GetType(ResCode).Assembly)

  Public Shared Function GetPNGBitmapImage(ByVal sName As String) As BitmapImage
    Dim oImage As New BitmapImage
    oImage.BeginInit()
    ' OnLoad reads the whole stream at EndInit, so the image keeps no hold on it afterwards.
    oImage.CacheOption = BitmapCacheOption.OnLoad
    oImage.StreamSource = GetType(ResCode).Assembly.GetManifestResourceStream("KHDocFolderTree." & sName & ".png")
    oImage.EndInit()
    Return oImage
  End Function

  Public Shared Function GetResourceString(ByVal sName As String) As String
    ' Returns Nothing when no message has this name.
    Return moMessages.GetString(sName)
  End Function
End Class
