''' <summary>
''' One folder of the tree, as the control builds it and its item template binds it. The template
''' shows no icon, so the folder's colour is the text's background and a deleted folder's text is
''' grey.
''' </summary>
Public Class DocFolderItem
  Public Property id As Integer
  Public Property parent As DocFolderItem
  Public Property foldername As String
  Public Property SubFolders As New List(Of DocFolderItem)
  Public Property IsNew As Boolean
  Public Property IsDeleted As Boolean
  Public Property FolderIconId As Integer = 1
  Public Property FolderIsShared As String
  Public Property FolderIsOurs As String
  Public Property MultiSelectEnabled As Boolean
  Public Property IsMultiSelected As Boolean

  ' The built-in icons in the order of their ids, 1 (yellow) to 9 (red), as in LoadIconID.
  Private Shared ReadOnly msIconNames As String() = {"FolderIconYellow", "FolderIconBlue", "FolderIconCyan", "FolderIconGreen", "FolderIconLime", "FolderIconOrange", "FolderIconPink", "FolderIconPurple", "FolderIconRed"}
  Private Shared ReadOnly moIconColours As Color() = {Colors.Yellow, Colors.Blue, Colors.Cyan, Colors.Green, Colors.Lime, Colors.Orange, Colors.Pink, Colors.Purple, Colors.Red}

  ''' <summary>
  ''' Setting the name of a built-in icon sets its id, which is what SaveChanges writes.
  ''' </summary>
  Public Property FolderIconName As String
    Get
      If FolderIconId < 1 OrElse FolderIconId > 9 Then Return ""
      Return msIconNames(FolderIconId - 1)
    End Get
    Set(ByVal value As String)
      FolderIconId = Array.IndexOf(msIconNames, value) + 1
    End Set
  End Property

  Public ReadOnly Property MultiSelectVisibility As Visibility
    Get
      If MultiSelectEnabled Then Return Visibility.Visible
      Return Visibility.Collapsed
    End Get
  End Property

  ''' <summary>
  ''' The folder's colour, lightened so that the text stays readable. Other ids below 100 show
  ''' yellow, as their icon does; an uploaded icon (100 and above) has no colour.
  ''' </summary>
  Public ReadOnly Property TextBackColour As Brush
    Get
      If FolderIconId >= 100 Then Return Brushes.Transparent
      Dim oColour As Color = Colors.Yellow
      If FolderIconId >= 1 AndAlso FolderIconId <= 9 Then oColour = moIconColours(FolderIconId - 1)
      Return New SolidColorBrush(Color.FromArgb(96, oColour.R, oColour.G, oColour.B))
    End Get
  End Property

  Public ReadOnly Property TextForeColour As Brush
    Get
      If IsDeleted Then Return Brushes.Gray
      Return Brushes.Black
    End Get
  End Property
End Class

Public Enum DocFolderMaintenanceMode
  Unspecified
  Matter
End Enum

Public Enum DocFolderDocumentDragDropButton
  LeftButton
  RightButton
End Enum

Public Enum DocFolderDropOption
  Copy
  Move
  Link
End Enum

''' <summary>
''' The target folder and the dragged documents, kept while the drop options are shown.
''' </summary>
Public Class DocFolderDropContainer
  Public oDFOver As DocFolderItem
  Public oDocs As Object
End Class
