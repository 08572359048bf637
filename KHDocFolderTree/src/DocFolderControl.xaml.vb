' A WPF user control that shows a tree of document folders, lets the user edit it in memory, and
' exchanges all data with its host through events. ReloadTreeview asks the host for rows through
' GetTreeView and links them into a DocFolderItem graph. LoadItems then binds that graph to
' tvFolders and fills two id-keyed dictionaries with the items and their TreeViewItem containers,
' and every menu handler finds the selected folder through these dictionaries. Add, rename,
' delete, colour and drag-move change the items in place, set mbDirty and rebind. SaveChanges
' writes the whole tree to XML for the host, and document drops become XML passed to the copy,
' move or duplicate events.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Imaging


Partial Public Class DocFolderControl
  ''' <summary>
  ''' Shared, so setting FileSharingEnabled on any instance turns the sharing menu on or off for
  ''' every DocFolderControl in the process.
  ''' </summary>
  Shared mbFileSharingEnabled As Boolean = False
  ''' <summary>
  ''' Applies the same shared flag as ShowSharingOption, but other types in the assembly can read it
  ''' without an instance: Visible when sharing is enabled, otherwise Collapsed.
  ''' </summary>
  Friend Shared ReadOnly Property FriendShowSharingOption() As Visibility
    Get
      Dim oReturn As Visibility = Visibility.Collapsed
      If mbFileSharingEnabled = True Then
        oReturn = Visibility.Visible
      End If
      Return oReturn
    End Get
  End Property

  ''' <summary>
  ''' Bound to the collaboration menu entry when the context menu opens, and also decides whether
  ''' the share, visit and permission entries are considered at all.
  ''' </summary>
  Public ReadOnly Property ShowSharingOption() As Visibility
    Get
      Dim oReturn As Visibility = Visibility.Collapsed
      If mbFileSharingEnabled = True Then
        oReturn = Visibility.Visible
      End If
      Return oReturn
    End Get
  End Property

  Public Property FileSharingEnabled() As Boolean
    Get
      Return mbFileSharingEnabled
    End Get
    Set(ByVal value As Boolean)
      mbFileSharingEnabled = value
    End Set
  End Property


  ''' <summary>
  ''' The setter ignores null, empty and whitespace-only values and stores the value trimmed. For
  ''' example, "  Files " becomes "Files", while "   " keeps the previous name ("Documents" by
  ''' default).
  ''' </summary>
  Public Property DefaultRootName() As String
    Get
      Return msDefaultRootName
    End Get
    Set(ByVal value As String)
      If String.IsNullOrEmpty(value) = False Then
        If String.IsNullOrEmpty(value.Trim()) = False Then
          msDefaultRootName = value.Trim()
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' CheckDrop compares this with LeftButton: documents dropped with that setting are moved
  ''' straight away, and any other value opens the tvDrop popup offering move, copy and link.
  ''' </summary>
  Public Property DocumentDragButton() As DocFolderDocumentDragDropButton
    Get
      Return mnDocumentButtonUsed
    End Get
    Set(ByVal value As DocFolderDocumentDragDropButton)
      mnDocumentButtonUsed = value
    End Set
  End Property

  ''' <summary>
  ''' Only the binding is replaced here; moFolderItems and moFolderContainers keep their entries
  ''' until the next LoadItems rebuilds them.
  ''' </summary>
  Public Sub Clear()
    ' Clears tree
    tvFolders.ItemsSource = New List(Of DocFolderItem)
  End Sub

  ''' <summary>
  ''' Read when items are created, so a change shows after the next ReloadTreeview. While True, drop
  ''' is disabled, right-click menus and drags exit early, and selection changes clear the tree
  ''' selection.
  ''' </summary>
  Public Property MultiSelectMode() As Boolean
    Set(value As Boolean)
      mbMultiSelectMode = value
    End Set
    Get
      Return mbMultiSelectMode
    End Get
  End Property

  ''' <summary>
  ''' When True, ReloadTreeview puts a synthetic "All" node with id 0 at the head of the roots.
  ''' Documents cannot be dropped on that node, and it never becomes the FolderID.
  ''' </summary>
  Public Property IncludeAllNode() As Boolean
    Set(value As Boolean)
      mbIncludeAllNode = value
    End Set
    Get
      Return mbIncludeAllNode
    End Get
  End Property

  ''' <summary>
  ''' When True, ReloadTreeview disables drop, TryDrag refuses to start, and right-click only
  ''' selects the folder without opening the options menu.
  ''' </summary>
  Public Property SelectionOnlyMode() As Boolean
    Set(value As Boolean)
      mbSelectionOnlyMode = value
    End Set
    Get
      Return mbSelectionOnlyMode
    End Get
  End Property

  ''' <summary>
  ''' Both an input and an output: it is passed to GetTreeView, then overwritten with the first
  ''' returned row's id, or 0 when nothing usable comes back or the All node is included.
  ''' </summary>
  Public Property FolderID() As Integer
    Set(value As Integer)
      miFolderID = value
    End Set
    Get
      Return miFolderID
    End Get
  End Property
  Private miFolderID As Integer
  ''' <summary>
  ''' Passed to GetTreeView. Outside Unspecified mode, an empty key with no rows yields no default
  ''' root at all.
  ''' </summary>
  Public Property KeyValue() As String
    Set(value As String)
      msKey = value
    End Set
    Get
      Return msKey
    End Get
  End Property
  Private msKey As String
  ''' <summary>
  ''' Unspecified mode always gets a default root when no rows come back. Matter mode additionally
  ''' offers Reset on top-level folders.
  ''' </summary>
  Public Property MaintenanceMode() As DocFolderMaintenanceMode
    Set(value As DocFolderMaintenanceMode)
      miMaintenanceMode = value
    End Set
    Get
      Return miMaintenanceMode
    End Get
  End Property
  Private miMaintenanceMode As DocFolderMaintenanceMode = DocFolderMaintenanceMode.Unspecified
  ''' <summary>
  ''' Id-to-item map. ReloadTreeview uses it to resolve parent ids while linking rows, then
  ''' LoadItems replaces it with only the items that have containers.
  ''' </summary>
  Private moFolderItems As Dictionary(Of Integer, DocFolderItem)
  ''' <summary>
  ''' Id-to-container map, filled by ListFolderItems. Menu handlers scan it for IsSelected to find
  ''' the folder the user acted on.
  ''' </summary>
  Private moFolderContainers As Dictionary(Of Integer, TreeViewItem)

  ''' <summary>
  ''' Rebuilds the folder graph from the host's DataSet and rebinds it. Clearing mbDirty here means
  ''' a reload discards any unsaved in-memory edits.
  ''' </summary>
  Public Sub ReloadTreeview()
    ' Clears existing tree and reloads it from tables
    mbDirty = False
    ' Dropping is allowed only when neither selection-only nor multi-select mode is on.
    If mbSelectionOnlyMode = True Then
      tvFolders.AllowDrop = False
    Else
      If mbMultiSelectMode = True Then
        tvFolders.AllowDrop = False
      Else
        tvFolders.AllowDrop = True
      End If
    End If
    Dim oOverallRoot As DocFolderItem = Nothing
    Dim ds As DataSet = Nothing
    ' Any exception thrown by the host handler is swallowed and FolderID is reset to 0, so the
    ' tree falls back to a default root instead of failing.
    Try
      RaiseEvent GetTreeView(MaintenanceMode, msKey, miFolderID, ds)
    Catch ex As Exception
      miFolderID = 0
    End Try
    ' A positive requested id with no DataSet returned is treated as "nothing found".
    If miFolderID > 0 Then
      If ds Is Nothing Then
        miFolderID = 0
      End If
    End If
    ' A DataSet with no tables counts as no data. With several tables, only the last survives,
    ' e.g. with three tables, tables 0 and 1 are removed.
    If ds IsNot Nothing Then
      If ds.Tables.Count = 0 Then
        ds.Dispose()
        ds = Nothing
        miFolderID = 0
      Else
        While ds.Tables.Count > 1
          ds.Tables.RemoveAt(0)
        End While
      End If
    End If
    ' FolderID becomes the first row's id, so the row order the host returns decides which folder
    ' this reports.
    If ds IsNot Nothing Then
      If ds.Tables(0).Rows.Count = 0 Then
        miFolderID = 0
      Else
        miFolderID = CInt(ds.Tables(0).Rows(0)("id"))
      End If
    End If
    ' oRootList collects the top-level items in order; the All node, when present, is always
    ' first.
    Dim oRootList As New List(Of DocFolderItem)
    If mbIncludeAllNode = True Then
      oOverallRoot = New DocFolderItem
      oOverallRoot.MultiSelectEnabled = mbMultiSelectMode
      oOverallRoot.id = 0
      oOverallRoot.parent = Nothing
      oOverallRoot.foldername = "All"
      oOverallRoot.IsNew = False
      oOverallRoot.IsDeleted = False
      oOverallRoot.FolderIconName = "FolderIconYellow"
      oRootList.Add(oOverallRoot)
    End If
    ' With no usable rows, a placeholder root is made with a temporary id above one billion (the
    ' first is 1000000001) and IsNew set, so SaveChanges sends it to the host as a folder to
    ' create.
    If miFolderID = 0 Then
      ' Displays only a Defaultname root if just root required or nothing if only one folder under a KeyValue
      If MaintenanceMode = DocFolderMaintenanceMode.Unspecified Then
        oOverallRoot = New DocFolderItem
        oOverallRoot.MultiSelectEnabled = mbMultiSelectMode
        mMax += 1
        oOverallRoot.id = mMax
        oOverallRoot.parent = Nothing
        oOverallRoot.foldername = msDefaultRootName
        oOverallRoot.IsNew = True
        oOverallRoot.IsDeleted = False
        oOverallRoot.FolderIconName = "FolderIconYellow"
        oRootList.Add(oOverallRoot)
      Else
        ' Outside Unspecified mode, the placeholder root appears only when a key is set; otherwise
        ' the tree stays empty apart from any All node.
        If String.IsNullOrEmpty(msKey) = False Then
          oOverallRoot = New DocFolderItem
          oOverallRoot.MultiSelectEnabled = mbMultiSelectMode
          mMax += 1
          oOverallRoot.id = mMax
          oOverallRoot.parent = Nothing
          oOverallRoot.foldername = msDefaultRootName
          oOverallRoot.IsNew = True
          oOverallRoot.IsDeleted = False
          oOverallRoot.FolderIconName = "FolderIconYellow"
          oRootList.Add(oOverallRoot)
        End If
      End If
    Else
      ' Rows must list every parent before its children: the parent lookup throws if a parent id
      ' has not been added yet, and a duplicate id makes Add throw.
      moFolderItems = New Dictionary(Of Integer, DocFolderItem)
      For Each oDataRow As DataRow In ds.Tables(0).Rows
        oOverallRoot = New DocFolderItem
        oOverallRoot.MultiSelectEnabled = mbMultiSelectMode
        oOverallRoot.id = CInt(oDataRow("id"))
        oOverallRoot.foldername = CStr(oDataRow("foldername"))
        ' The stored icon id passes through LoadIconID, which may replace an id it cannot load
        ' with 1 (yellow).
        oOverallRoot.FolderIconId = LoadIconID(CInt(oDataRow("foldericon")))
        ' Sharing and ownership are kept as the column text; the context menu tests them against
        ' the exact string "Yes".
        oOverallRoot.FolderIsShared = oDataRow("foldershared").ToString()
        oOverallRoot.FolderIsOurs = oDataRow("folderisours").ToString()
        moFolderItems.Add(oOverallRoot.id, oOverallRoot)
        ' A parent value of 0 or less marks a top-level folder. Otherwise the item is linked both
        ' ways, with its parent reference set and itself added to the parent's SubFolders.
        If oDataRow("parent") > 0 Then
          oOverallRoot.parent = moFolderItems.Item(CInt(oDataRow("parent")))
          oOverallRoot.parent.SubFolders.Add(oOverallRoot)
        Else
          oOverallRoot.parent = Nothing
          oRootList.Add(oOverallRoot)
        End If
        oOverallRoot.IsNew = False
        oOverallRoot.IsDeleted = False
      Next
    End If
    ' The DataSet is only read here and is disposed once the graph is built.
    If ds IsNot Nothing Then
      ds.Dispose()
      ds = Nothing
    End If
    ' LoadItems rebuilds both dictionaries from the generated containers, raises
    ' DirtyStatusChanged(False) and refreshes the multi-select XML.
    LoadItems(oRootList)
    ' Done after LoadItems so that, with the All node present, the control never reports the first
    ' row's id as the current folder.
    If mbIncludeAllNode = True Then
      ' Do not make all node the current selection
      miFolderID = 0
    End If
  End Sub

  ''' <summary>
  ''' Returns the icon id to store on a folder and makes sure moFolderIcons holds an image for it.
  ''' Cached ids return at once without any event. Ids below 100 are built-in colours: 1 to 9 map to
  ''' named images, and any other value under 100, including 0 or negatives, gets the yellow image
  ''' but keeps its own id. Ids of 100 and above are fetched from the host through GetFolderIcon; if
  ''' no bytes come back, or they fail to decode, the result is 1.
  ''' </summary>
  Private Function LoadIconID(ByVal iIconId As Integer) As Integer

    Dim oImageBytes As Byte() = Nothing
    Dim oFolderImage As BitmapImage
    Dim oMS As MemoryStream = Nothing
    If moFolderIcons Is Nothing Then
      moFolderIcons = New Dictionary(Of Integer, BitmapImage)
    End If
    If moFolderIcons.ContainsKey(iIconId) = False Then
      If iIconId < 100 Then
        Select Case iIconId
          Case 1
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconYellow")
          Case 2
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconBlue")
          Case 3
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconCyan")
          Case 4
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconGreen")
          Case 5
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconLime")
          Case 6
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconOrange")
          Case 7
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconPink")
          Case 8
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconPurple")
          Case 9
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconRed")
          Case Else
            oFolderImage = ResCode.GetPNGBitmapImage("FolderIconYellow")
        End Select
        moFolderIcons.Add(iIconId, oFolderImage)
        Return iIconId
      End If
      RaiseEvent GetFolderIcon(iIconId, oImageBytes)
      If oImageBytes Is Nothing Then
        Return 1
      End If
      Try
        oMS = New MemoryStream(oImageBytes)
        oFolderImage = New BitmapImage
        oFolderImage.BeginInit()
        ' OnLoad makes the bitmap read all its data during EndInit, which is what allows the
        ' stream to be closed immediately afterwards.
        oFolderImage.CacheOption = BitmapCacheOption.OnLoad
        oFolderImage.StreamSource = oMS
        oFolderImage.EndInit()
        oMS.Close()
        oMS.Dispose()
        oMS = Nothing
        moFolderIcons.Add(iIconId, oFolderImage)
      Catch ex As Exception
        If oMS IsNot Nothing Then
          Try
            oMS.Dispose()
            oMS = Nothing
          Catch ex2 As Exception
          End Try
        End If
      End Try
    End If
    If moFolderIcons.ContainsKey(iIconId) = False Then
      Return 1
    End If
    Return iIconId
  End Function

  ''' <summary>
  ''' Shared cache from icon id to image, so icons fetched by one control are reused by every
  ''' instance in the process.
  ''' </summary>
  Friend Shared moFolderIcons As Dictionary(Of Integer, BitmapImage)

  ''' <summary>
  ''' Public so the host can stop the one-second error-hide timer before discarding the control.
  ''' </summary>
  Public Sub KillMyTimers()

    If dpError IsNot Nothing Then
      dpError.Stop()
      dpError.Enabled = False
      dpError = Nothing
    End If
  End Sub

  ''' <summary>
  ''' Opens the folder options menu for the folder under the mouse, first making that folder the
  ''' only selected one. Nothing happens in multi-select mode or on an empty tree.
  ''' </summary>
  Private Sub tvFolders_MouseRightButtonUp(ByVal sender As Object, ByVal e As MouseButtonEventArgs) Handles tvFolders.MouseRightButtonUp

    If mbMultiSelectMode = True Then
      Exit Sub
    End If
    Dim oTarget As TextBlock = Nothing
    ' Display options if on root element
    Try
      ' A right-click may land on the folder's text, its icon image or the row grid; whichever
      ' element is hit, its DataContext is tried as the folder.
      oTarget = TryCast(e.OriginalSource, TextBlock)
    Catch ex As Exception
    End Try
    Dim oFI As DocFolderItem = Nothing
    If oTarget IsNot Nothing Then
      Try
        oFI = TryCast(oTarget.DataContext, DocFolderItem)
      Catch ex As Exception

      End Try
    Else
      Dim oImg As Image = Nothing
      oImg = TryCast(e.OriginalSource, Image)
      If oImg IsNot Nothing Then
        Try
          oFI = TryCast(oImg.DataContext, DocFolderItem)
        Catch ex As Exception

        End Try
      Else
        Dim oGrid As Grid = Nothing
        oGrid = TryCast(e.OriginalSource, Grid)
        If oGrid IsNot Nothing Then
          Try
            oFI = TryCast(oGrid.DataContext, DocFolderItem)
          Catch ex As Exception

          End Try

        End If
      End If
    End If

    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    ' Holds the id of the first container found to have keyboard focus, or -1 if none does. It
    ' decides below whether the host should hear about the new selection.
    Dim iCurrentSelect As Integer = -1
    ' In edit mode, every selection is cleared even when no folder was hit. The handler is
    ' detached meanwhile, so the clearing does not raise SelectedFolderChanged.
    If mbSelectionOnlyMode = False Then
      RemoveHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
      For Each kvp As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
        If iCurrentSelect = -1 Then
          If moFolderContainers(kvp.Key).IsFocused = True Then
            iCurrentSelect = moFolderItems(kvp.Key).id
          End If
        End If
        moFolderContainers(kvp.Key).IsSelected = False
      Next
      AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
    End If
    ' Only a right-click on an actual folder goes on to select it and build the menu.
    If oFI IsNot Nothing Then
      RemoveHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
      ' In selection-only mode, the old selection is cleared only once a folder has been hit, so a
      ' click on empty space keeps it.
      If mbSelectionOnlyMode = True Then
        For Each kvp As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
          If iCurrentSelect = -1 Then
            If moFolderContainers(kvp.Key).IsFocused = True Then
              iCurrentSelect = moFolderItems(kvp.Key).id
            End If
          End If
          moFolderContainers(kvp.Key).IsSelected = False
        Next
      End If
      ' If the clicked folder is not the focused one, the handler is reattached before selecting
      ' so the host is told. Clicking the focused one selects it silently. E.g. focus on 5,
      ' right-click 7 raises SelectedFolderChanged for 7; right-click 5 raises nothing.
      If iCurrentSelect <> oFI.id Then
        AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
        moFolderContainers(oFI.id).IsSelected = True
      Else
        moFolderContainers(oFI.id).IsSelected = True
        AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
      End If
      ' A deleted folder whose parent is also deleted gets no menu, so Undo Delete is offered only
      ' at the top of a deleted branch.
      If oFI.IsDeleted = True Then
        If oFI.parent IsNot Nothing Then
          If oFI.parent.IsDeleted = True Then
            Exit Sub
          End If
        End If
        tvDeleteOption.Visibility = Windows.Visibility.Collapsed
        tvUndoDeleteOption.Visibility = Windows.Visibility.Visible
        tvRenameOption.Visibility = Windows.Visibility.Collapsed
        tvFolderColourOption.Visibility = Windows.Visibility.Collapsed
        tvAddOption.Visibility = Windows.Visibility.Collapsed
      Else
        tvUndoDeleteOption.Visibility = Windows.Visibility.Collapsed
        ' Top-level folders never offer Delete; FindAndDeleteFolder also ignores saved roots.
        If oFI.parent Is Nothing Then
          tvDeleteOption.Visibility = Windows.Visibility.Collapsed
        Else
          tvDeleteOption.Visibility = Windows.Visibility.Visible
        End If
        tvRenameOption.Visibility = Windows.Visibility.Visible
        tvFolderColourOption.Visibility = Windows.Visibility.Visible
        tvAddOption.Visibility = Windows.Visibility.Visible
      End If
      tvResetOption.Visibility = Visibility.Collapsed
      ' Reset appears only in Matter mode and only on top-level folders, including the All node
      ' when present.
      If MaintenanceMode = DocFolderMaintenanceMode.Matter Then
        If oFI.parent Is Nothing Then
          tvResetOption.Visibility = Visibility.Visible
        End If
      End If
      ' In selection-only mode the menu is never opened, although the selection above has already
      ' changed.
      If mbSelectionOnlyMode = False Then
        tvFolderColourList.Visibility = Windows.Visibility.Collapsed
        ' The menu opens under the clicked element, or at the mouse when the source is not a
        ' UIElement.
        Dim oUIe As UIElement = TryCast(e.OriginalSource, UIElement)
        If oUIe IsNot Nothing Then
          tvOptions.PlacementTarget = oUIe
          tvOptions.Placement = Primitives.PlacementMode.Bottom
        Else
          tvOptions.PlacementTarget = Nothing
          tvOptions.Placement = Primitives.PlacementMode.Mouse
        End If

        Dim IsToBePasted As Boolean = False
        ' The host decides through DocumentsToPaste whether Paste is shown; the control holds no
        ' clipboard state of its own.
        RaiseEvent DocumentsToPaste(IsToBePasted)
        If IsToBePasted = True Then
          tvPasteOption.Visibility = Visibility.Visible
        Else
          tvPasteOption.Visibility = Visibility.Collapsed
        End If
        tvCollaborationOption.Visibility = ShowSharingOption
        If ShowSharingOption <> Visibility.Visible Then
          tvFolderShare.Visibility = Visibility.Collapsed
          tvFolderVisit.Visibility = Visibility.Collapsed
          tvFolderPermissions.Visibility = Visibility.Collapsed
        Else
          If oFI Is Nothing Then
            tvFolderShare.Visibility = Visibility.Collapsed
            tvFolderVisit.Visibility = Visibility.Collapsed
            tvFolderPermissions.Visibility = Visibility.Collapsed
          Else
            ' The All node (id 0) has no stored folder, so the share, visit and permission entries
            ' are hidden for it.
            If oFI.id = 0 Then
              tvFolderShare.Visibility = Visibility.Collapsed
              tvFolderVisit.Visibility = Visibility.Collapsed
              tvFolderPermissions.Visibility = Visibility.Collapsed
            Else
              ' Exactly "Yes" switches the share entry's text to Unshare; any other value,
              ' including empty, offers Share.
              If oFI.FolderIsShared = "Yes" Then
                txtShareFolder.Visibility = Visibility.Collapsed
                txtUnShareFolder.Visibility = Visibility.Visible
              Else
                txtShareFolder.Visibility = Visibility.Visible
                txtUnShareFolder.Visibility = Visibility.Collapsed
              End If
              ' Permissions can only be maintained on folders whose "ours" text is exactly "Yes".
              If oFI.FolderIsOurs = "Yes" Then
                tvFolderPermissions.Visibility = Visibility.Visible
              Else
                tvFolderPermissions.Visibility = Visibility.Collapsed
              End If
              tvFolderShare.Visibility = Visibility.Visible
              tvFolderVisit.Visibility = Visibility.Visible
            End If
          End If
        End If
        tvOptions.IsOpen = True
      End If
    End If

  End Sub

  ''' <summary>
  ''' Registers a container and its item under the folder id, then recurses into the children.
  ''' ExpandSubtree makes WPF generate the child containers so ContainerFromIndex can return them. A
  ''' child without a generated container is skipped together with its whole branch, so it is
  ''' missing from both dictionaries.
  ''' </summary>
  Private Sub ListFolderItems(ByVal oTreeItem As TreeViewItem, ByVal oFolderItem As DocFolderItem)

    ' A folder id that appears twice in the tree makes these Add calls throw.
    moFolderContainers.Add(oFolderItem.id, oTreeItem)
    moFolderItems.Add(oFolderItem.id, oFolderItem)
    If oTreeItem.IsExpanded = False Then
      oTreeItem.ExpandSubtree()
    End If
    Dim iCount As Integer = oTreeItem.Items.Count
    For iIndex As Integer = 0 To iCount - 1
      Dim oFolder As DocFolderItem = Nothing
      Dim oContainer As TreeViewItem = Nothing
      oFolder = TryCast(oTreeItem.Items(iIndex), DocFolderItem)
      oContainer = TryCast(oTreeItem.ItemContainerGenerator.ContainerFromIndex(iIndex), TreeViewItem)
      If oFolder IsNot Nothing Then
        If oContainer IsNot Nothing Then
          ListFolderItems(oContainer, oFolder)
        End If
      End If
    Next
  End Sub

  ''' <summary>
  ''' Binds the given roots and rebuilds both dictionaries from the top-level containers down.
  ''' Callers that edit the tree first set ItemsSource to a new empty list and then call this with
  ''' the same list: assigning an identical reference again would not count as a property change,
  ''' and the tree would not regenerate.
  ''' </summary>
  Public Sub LoadItems(ByVal oFolders As List(Of DocFolderItem))

    tvFolders.ItemsSource = oFolders
    moFolderItems = New Dictionary(Of Integer, DocFolderItem)
    moFolderContainers = New Dictionary(Of Integer, TreeViewItem)
    Dim iCount As Integer = tvFolders.Items.Count
    For iIndex As Integer = 0 To iCount - 1
      Dim oFolder As DocFolderItem = Nothing
      Dim oContainer As TreeViewItem = Nothing
      oFolder = TryCast(tvFolders.Items(iIndex), DocFolderItem)
      oContainer = TryCast(tvFolders.ItemContainerGenerator.ContainerFromIndex(iIndex), TreeViewItem)
      If oFolder IsNot Nothing Then
        If oContainer IsNot Nothing Then
          ListFolderItems(oContainer, oFolder)
        End If
      End If
    Next
    ' Reports the current mbDirty on every load: ReloadTreeview has cleared it, while edit
    ' handlers set it just before calling here.
    RaiseEvent DirtyStatusChanged(mbDirty)
    ' Rebuilds the multi-select XML from the freshly registered items, which also raises
    ' MultiSelectChanged.
    SetMultiSelect()
  End Sub

  ''' <summary>
  ''' Renames the selected folder through the EnterFolderName dialog. A cancelled dialog keeps the
  ''' old name, but the tree is still marked dirty and rebound. With no selection, the menu is just
  ''' closed.
  ''' </summary>
  Private Sub tvRenameClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        Dim oFolders As List(Of DocFolderItem) = Nothing
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing Then
          Exit Sub
        End If
        If oFolders.Count = 0 Then
          Exit Sub
        End If
        Dim oFI As DocFolderItem
        oFI = moFolderItems.Item(kvp.Key)
        Dim oEwin As New KHDocFolderTree.EnterFolderName(oFI.foldername)
        ' The dialog takes the font, size, background and text-box height the host supplied
        ' through GetDisplaySettings, or the field defaults (13 and 25) if it supplied none.
        oEwin.Background = moWindowBackground
        oEwin.FontFamily = moFontFamily
        oEwin.FontSize = mdFontSize
        oEwin.tbFolderName.Height = mnDefaultTextBoxHeight
        oEwin.Owner = Window.GetWindow(Me)
        oEwin.ShowDialog()
        If oEwin.Cancelled = False Then
          oFI.foldername = oEwin.FolderName
        End If
        oEwin = Nothing
        StopMenuTimers()
        tvOptions.IsOpen = False
        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False

  End Sub

  ''' <summary>
  ''' Pasting is left entirely to the host: only the selected folder's id is passed on, and nothing
  ''' in the tree changes here.
  ''' </summary>
  Private Sub tvPasteClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    StopMenuTimers()
    tvOptions.IsOpen = False
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        RaiseEvent DocumentsPasted(kvp.Key)
        Exit Sub
      End If
    Next
  End Sub

  ''' <summary>
  ''' Adds a child folder under the selected folder, rebinds so it appears selected, and then asks
  ''' for its name. The new folder gets the next temporary id, e.g. 1000000002 if the placeholder
  ''' root took 1000000001, so it cannot clash with stored ids and is saved as new.
  ''' </summary>
  Private Sub tvAddClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        Dim oFolders As List(Of DocFolderItem) = Nothing
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing Then
          Exit Sub
        End If
        If oFolders.Count = 0 Then
          Exit Sub
        End If
        Dim oNew As DocFolderItem
        Dim oFIparent As DocFolderItem = moFolderItems.Item(kvp.Key)
        oNew = New DocFolderItem
        oNew.MultiSelectEnabled = mbMultiSelectMode
        mMax += 1
        oNew.id = mMax
        oNew.IsDeleted = False
        oNew.IsNew = True
        oNew.parent = oFIparent
        oNew.foldername = "(New Folder)"
        oNew.FolderIconName = "FolderIconYellow"
        oFIparent.SubFolders.Add(oNew)
        StopMenuTimers()
        tvOptions.IsOpen = False
        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
        ' The new folder is selected only if its container was generated and registered by
        ' LoadItems.
        If moFolderItems.ContainsKey(oNew.id) = True Then
          moFolderContainers(oNew.id).IsSelected = True
        Else
          ' Otherwise, the first registered folder still named "(New Folder)" is selected and
          ' handed to tvRenameClicked, which shows its own dialog and rebinds, so the rest of this
          ' method is skipped.
          For ix As Integer = 0 To moFolderItems.Keys.Count - 1
            If moFolderItems(moFolderItems.Keys(ix)).foldername = "(New Folder)" Then
              oNew = moFolderItems(moFolderItems.Keys(ix))
              moFolderContainers(oNew.id).IsSelected = True
              tvRenameClicked(sender, e)
              Exit Sub
            End If
          Next
        End If
        Dim oEwin As New KHDocFolderTree.EnterFolderName(oNew.foldername)
        oEwin.Background = moWindowBackground
        oEwin.FontFamily = moFontFamily
        oEwin.FontSize = mdFontSize
        oEwin.tbFolderName.Height = mnDefaultTextBoxHeight
        oEwin.Owner = Window.GetWindow(Me)
        oEwin.ShowDialog()
        If oEwin.Cancelled = False Then
          oNew.foldername = oEwin.FolderName
        End If
        oEwin = Nothing
        ' The second rebind shows the chosen name; a cancelled dialog leaves "(New Folder)" as the
        ' name.
        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub

  ''' <summary>
  ''' Delete acts on the first selected container found; FindAndDeleteFolder decides between
  ''' removing the folder and marking it deleted.
  ''' </summary>
  Private Sub tvDeleteClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        FindAndDeleteFolder(moFolderItems.Item(kvp.Key))
        StopMenuTimers()
        tvOptions.IsOpen = False
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub

  Private Sub tvFolderShareClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        FolderShare(moFolderItems.Item(kvp.Key))
        StopMenuTimers()
        tvOptions.IsOpen = False
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub

  ''' <summary>
  ''' Sync needs no selected folder; the host handles it entirely.
  ''' </summary>
  Private Sub tvFolderShareSyncClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    StopMenuTimers()
    tvOptions.IsOpen = False
    RaiseEvent FolderShareSync()
  End Sub
  Private Sub tvFolderVisitClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        FolderVisit(moFolderItems.Item(kvp.Key))
        StopMenuTimers()
        tvOptions.IsOpen = False
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub
  Private Sub tvFolderMaintainClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        FolderPrivileges(moFolderItems.Item(kvp.Key))
        StopMenuTimers()
        tvOptions.IsOpen = False
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub

  ''' <summary>
  ''' The menu closes before the host's CheckResetRequest runs, and DoReset is raised only if the
  ''' handler set GoAhead to True.
  ''' </summary>
  Private Sub tvResetClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    Dim GoAhead As Boolean = False
    StopMenuTimers()
    tvOptions.IsOpen = False
    RaiseEvent CheckResetRequest(GoAhead)
    If GoAhead = False Then
      Exit Sub
    End If
    RaiseEvent DoReset()
  End Sub
  ''' <summary>
  ''' Unsaved folders are ignored because the host has no stored folder for them. After the host's
  ''' ShareFolderID handler runs, the tree is marked dirty and rebound so any changed sharing fields
  ''' are shown.
  ''' </summary>
  Private Sub FolderShare(ByVal oFI As DocFolderItem)

    If oFI Is Nothing Then
      Exit Sub
    End If
    If oFI.IsNew = True Then
      Exit Sub
    End If
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    ShareExistingFolder(oFI)
    tvFolders.ItemsSource = New List(Of DocFolderItem)
    mbDirty = True
    LoadItems(oFolders)
  End Sub

  ''' <summary>
  ''' Same guards as FolderShare, but visiting does not change the tree, so there is no rebind.
  ''' </summary>
  Private Sub FolderVisit(ByVal oFI As DocFolderItem)

    If oFI Is Nothing Then
      Exit Sub
    End If
    If oFI.IsNew = True Then
      Exit Sub
    End If
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    ViewExistingFolderInBrowser(oFI)
  End Sub

  Private Sub FolderPrivileges(ByVal oFI As DocFolderItem)
    If oFI Is Nothing Then
      Exit Sub
    End If
    If oFI.IsNew = True Then
      Exit Sub
    End If
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    MaintainExistingFolderPrivilegesInBrowser(oFI)
  End Sub
  Private Sub FolderRequestFiles(ByVal oFI As DocFolderItem)
    If oFI Is Nothing Then
      Exit Sub
    End If
    If oFI.IsNew = True Then
      Exit Sub
    End If
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    ExistingFolderRequestFiles(oFI)
  End Sub
  Private Sub FolderNotifyUsers(ByVal oFI As DocFolderItem)
    If oFI Is Nothing Then
      Exit Sub
    End If
    If oFI.IsNew = True Then
      Exit Sub
    End If
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    ExistingFolderNotifyUsers(oFI)
  End Sub

  ''' <summary>
  ''' Unsaved folders are removed from the graph outright, searching every root's subtree. Saved
  ''' folders below the top level are instead marked deleted, along with their descendants, so
  ''' SaveChanges can report them. Saved top-level folders are left untouched.
  ''' </summary>
  Private Sub FindAndDeleteFolder(ByVal oFI As DocFolderItem)
    If oFI Is Nothing Then
      Exit Sub
    End If
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    If oFI.IsNew = True Then
      For Each oFolder As DocFolderItem In oFolders
        DeleteNewFolderFrom(oFolder, oFI)
      Next
    Else
      If oFI.parent Is Nothing Then
        Exit Sub
      End If
      DeleteExistingFolder(oFI)
    End If
    tvFolders.ItemsSource = New List(Of DocFolderItem)
    mbDirty = True
    LoadItems(oFolders)
  End Sub

  ''' <summary>
  ''' Removes every occurrence of oFI, matched by reference, from oFolder's subtree, depth first.
  ''' After a removal the index stays put because the next child shifts into that slot. E.g. in [A,
  ''' X, B], removing X leaves the index at 1, the count drops from 3 to 2, and B is tested next.
  ''' </summary>
  Private Sub DeleteNewFolderFrom(ByVal oFolder As DocFolderItem, ByVal oFI As DocFolderItem)
    If oFolder Is Nothing Then
      Exit Sub
    End If
    Dim iCount As Integer = oFolder.SubFolders.Count
    Dim iIndex As Integer = 0
    While iIndex < iCount
      If oFolder.SubFolders(iIndex) Is oFI Then
        oFolder.SubFolders.RemoveAt(iIndex)
        iCount = iCount - 1
      Else
        DeleteNewFolderFrom(oFolder.SubFolders(iIndex), oFI)
        iIndex = iIndex + 1
      End If
    End While
  End Sub

  ''' <summary>
  ''' Marks a saved folder and all its saved descendants as deleted. Unsaved children are dropped
  ''' from the list instead, since there is nothing stored to delete. Undo Delete later clears the
  ''' flag only on the folder it is chosen for.
  ''' </summary>
  Private Sub DeleteExistingFolder(ByVal oFolder As DocFolderItem)
    oFolder.IsDeleted = True
    Dim iCount As Integer = oFolder.SubFolders.Count
    Dim iIndex As Integer = 0
    While iIndex < iCount
      Dim oSubFolder As DocFolderItem = oFolder.SubFolders(iIndex)
      If oSubFolder.IsNew = True Then
        ' The index is not advanced after the removal because the following child has moved into
        ' this slot.
        DeleteNewFolderFrom(oFolder, oSubFolder)
        iCount = iCount - 1
      Else
        DeleteExistingFolder(oSubFolder)
        iIndex = iIndex + 1
      End If
    End While
  End Sub

  ''' <summary>
  ''' These wrappers only raise the matching host event with the folder item; the host does the
  ''' work.
  ''' </summary>
  Private Sub ShareExistingFolder(ByVal oFolder As DocFolderItem)
    RaiseEvent ShareFolderID(oFolder)
  End Sub

  Private Sub ViewExistingFolderInBrowser(ByVal oFolder As DocFolderItem)
    RaiseEvent ViewFolderInBrowser(oFolder)
  End Sub

  Private Sub MaintainExistingFolderPrivilegesInBrowser(ByVal oFolder As DocFolderItem)
    RaiseEvent MaintainFolderPrivilegesInBrowser(oFolder)
  End Sub
  Private Sub ExistingFolderRequestFiles(ByVal oFolder As DocFolderItem)
    RaiseEvent RequestFiles(oFolder)
  End Sub
  Private Sub ExistingFolderNotifyUsers(ByVal oFolder As DocFolderItem)
    RaiseEvent NotifyUsers(oFolder)
  End Sub

  ''' <summary>
  ''' Clears the deleted mark on the selected folder only; its descendants stay marked until each is
  ''' restored the same way.
  ''' </summary>
  Private Sub tvUndoDeleteClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        Dim oFolders As List(Of DocFolderItem) = Nothing
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing Then
          Exit Sub
        End If
        If oFolders.Count = 0 Then
          Exit Sub
        End If
        Dim oFI As DocFolderItem
        oFI = moFolderItems.Item(kvp.Key)
        oFI.IsDeleted = False
        oFI = Nothing
        StopMenuTimers()
        tvOptions.IsOpen = False
        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
        Exit Sub
      End If
    Next

  End Sub

  ''' <summary>
  ''' Serialises the whole tree, including deleted folders and the All node when present, into one
  ''' flat XML document and hands it to the host's SaveDocFolderTree handler. Nothing is sent when
  ''' the tree is empty.
  ''' </summary>
  Public Sub SaveChanges()
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    Dim oXML As New Xml.XmlDocument
    Dim oXMLRoot As Xml.XmlElement = oXML.CreateElement("folders")
    oXML.AppendChild(oXMLRoot)
    Dim iCount As Integer = oFolders.Count - 1
    For iIndex As Integer = 0 To iCount
      AppendFolderXML(oXML, oXMLRoot, oFolders(iIndex))
    Next
    Dim ds As DataSet = Nothing

    Try
      RaiseEvent SaveDocFolderTree(oXML.OuterXml, ds)
    Catch ex As Exception
      Throw
    End Try
    ' An exception from the save handler reaches the caller of SaveChanges. If the returned table
    ' has an id column, its first row becomes FolderID. The tree is not reloaded here, so new
    ' folders keep their temporary ids and IsNew until ReloadTreeview runs.
    If ds IsNot Nothing Then
      If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 AndAlso ds.Tables(0).Columns IsNot Nothing AndAlso _
            ds.Tables(0).Columns.Contains("id") = True Then
        If ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
          miFolderID = CInt(ds.Tables(0).Rows(0)("id"))
        End If
      End If
      Try
        ds.Dispose()
      Catch ex As Exception
      End Try
      ds = Nothing
    End If

  End Sub

  ''' <summary>
  ''' Writes one folder element, then its children, all as direct children of the same root element.
  ''' The hierarchy lives only in the parent attribute, and each parent is written before its
  ''' children. E.g. root 5 with child 8 gives folder id="5" parent="0", then folder id="8"
  ''' parent="5".
  ''' </summary>
  Private Sub AppendFolderXML(ByVal oXML As Xml.XmlDocument, ByVal oRoot As Xml.XmlElement, ByVal oFolder As DocFolderItem)
    Dim oXMLChild As Xml.XmlElement
    Dim oXmlA As Xml.XmlAttribute
    oXMLChild = oXML.CreateElement("folder")
    oRoot.AppendChild(oXMLChild)
    oXmlA = oXML.CreateAttribute("id")
    oXmlA.Value = oFolder.id.ToString
    oXMLChild.Attributes.SetNamedItem(oXmlA)
    oXmlA = oXML.CreateAttribute("parent")
    If oFolder.parent Is Nothing Then
      ' Top-level folders are written with parent "0", the same value ReloadTreeview treats as "no
      ' parent" when reading rows.
      oXmlA.Value = "0"
    Else
      oXmlA.Value = oFolder.parent.id.ToString
    End If
    oXMLChild.Attributes.SetNamedItem(oXmlA)
    oXmlA = oXML.CreateAttribute("foldername")
    oXmlA.Value = oFolder.foldername.ToString
    oXMLChild.Attributes.SetNamedItem(oXmlA)
    oXmlA = oXML.CreateAttribute("foldericon")
    oXmlA.Value = oFolder.FolderIconId.ToString
    oXMLChild.Attributes.SetNamedItem(oXmlA)
    oXmlA = oXML.CreateAttribute("newfolder")
    ' Boolean ToString yields "True" or "False", so the host sees which folders to create and
    ' which to delete.
    oXmlA.Value = oFolder.IsNew.ToString
    oXMLChild.Attributes.SetNamedItem(oXmlA)
    oXmlA = oXML.CreateAttribute("deletefolder")
    oXmlA.Value = oFolder.IsDeleted.ToString
    oXMLChild.Attributes.SetNamedItem(oXmlA)
    ' The shared and ours attributes are left out when the text is empty, e.g. for folders created
    ' in this session.
    If String.IsNullOrEmpty(oFolder.FolderIsShared) = False Then
      oXmlA = oXML.CreateAttribute("shared")
      oXmlA.Value = oFolder.FolderIsShared
      oXMLChild.Attributes.SetNamedItem(oXmlA)
    End If
    If String.IsNullOrEmpty(oFolder.FolderIsOurs) = False Then
      oXmlA = oXML.CreateAttribute("ours")
      oXmlA.Value = oFolder.FolderIsOurs
      oXMLChild.Attributes.SetNamedItem(oXmlA)
    End If
    Dim iCount As Integer = oFolder.SubFolders.Count - 1
    For iIndex As Integer = 0 To iCount
      AppendFolderXML(oXML, oRoot, oFolder.SubFolders(iIndex))
    Next
  End Sub

  ''' <summary>
  ''' Starts a move-drag of the folder whose name text was pressed, unless selection-only or
  ''' multi-select mode is on. The start time is recorded so DragDropCheckSourceAndTarget can ignore
  ''' the first drag-over events.
  ''' </summary>
  Private Sub TryDrag(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    If mbSelectionOnlyMode = True Then
      Exit Sub
    End If
    If mbMultiSelectMode = True Then
      Exit Sub
    End If
    Dim oTextBlock As TextBlock = Nothing
    oTextBlock = TryCast(sender, TextBlock)
    If oTextBlock Is Nothing Then
      Exit Sub
    End If
    Dim oFI As DocFolderItem = TryCast(oTextBlock.DataContext, DocFolderItem)
    If oFI Is Nothing Then
      Exit Sub
    End If
    mdtDragStarted = Date.Now
    DragDrop.DoDragDrop(oTextBlock, oFI, DragDropEffects.Move)

  End Sub

  ''' <summary>
  ''' Shows an error in gError and replaces any running hide timer, so the message stays for a full
  ''' second after the latest error. dpError is declared WithEvents, so dpError_Tick handles
  ''' whichever timer instance is current.
  ''' </summary>
  Private Sub SetTimedError(ByVal sError As String)
    If dpError IsNot Nothing Then
      dpError.Stop()
      dpError.Enabled = False
      dpError = Nothing
    End If
    gError.Visibility = Windows.Visibility.Visible
    tbError.Text = sError
    dpError = New System.Windows.Forms.Timer
    dpError.Interval = 1000
    dpError.Enabled = True
  End Sub

  ''' <summary>
  ''' Acts as a one-shot: the timer is stopped and released on its first tick, then the error panel
  ''' is hidden.
  ''' </summary>
  Private Sub dpError_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dpError.Tick

    If dpError IsNot Nothing Then
      dpError.Stop()
      dpError.Enabled = False
      dpError = Nothing
    End If
    gError.Visibility = Windows.Visibility.Collapsed
  End Sub

  ''' <summary>
  ''' Drag-over handling only: the checker sets e.Effects and e.Handled so the cursor shows whether
  ''' a drop is allowed, and the returned items are discarded.
  ''' </summary>
  Private Sub CheckDrag(ByVal sender As Object, ByVal e As DragEventArgs)

    Dim oDFI As DocFolderItem = Nothing
    Dim oDFOver As DocFolderItem = Nothing
    Dim oDocs As Object = Nothing
    DragDropCheckSourceAndTarget(sender, e, oDFI, oDFOver, oDocs)

  End Sub

  ''' <summary>
  ''' A dragged folder is reparented under the target. Dragged documents are either moved at once
  ''' or, depending on DocumentDragButton, offered in the tvDrop popup as move, copy or link.
  ''' </summary>
  Private Sub CheckDrop(ByVal sender As Object, ByVal e As DragEventArgs)

    Dim oDFI As DocFolderItem = Nothing
    Dim oDFOver As DocFolderItem = Nothing
    Dim oDocs As Object = Nothing
    If DragDropCheckSourceAndTarget(sender, e, oDFI, oDFOver, oDocs) = False Then
      Exit Sub
    End If
    If oDFOver Is Nothing Then
      Exit Sub
    End If
    If oDFI IsNot Nothing Then
      DropFolder(oDFI, oDFOver)
    Else
      If mnDocumentButtonUsed = DocFolderDocumentDragDropButton.LeftButton Then
        DropDocuments(oDFOver, oDocs, DocFolderDropOption.Move)
      Else
        ' so we want the popup of options
        Dim oDFDC As New DocFolderDropContainer
        oDFDC.oDFOver = oDFOver
        oDFDC.oDocs = oDocs
        ' The target and the dragged documents ride on the popup's Tag until an option is clicked
        ' or the popup closes.
        tvDrop.Tag = oDFDC
        Dim oUIe As UIElement = TryCast(sender, UIElement)

        tbDropCopy.FontWeight = FontWeights.Normal
        tbDropLink.FontWeight = FontWeights.Normal
        tvDropMove.Visibility = Visibility.Visible
        tvDropLink.Visibility = Visibility.Visible
        ' Options depend on the currently selected folder. Dropping onto the selected folder
        ' itself hides Move and Link and bolds Copy; with the All node selected, Link is bolded
        ' and Move hidden. E.g. selected folder 12, drop on 12: only Copy remains, in bold.
        For Each kvp As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
          If moFolderContainers(kvp.Key).IsSelected = True Then
            If moFolderItems(kvp.Key) Is oDFOver Then
              tvDropLink.Visibility = Visibility.Collapsed
              tbDropCopy.FontWeight = FontWeights.Bold
              tvDropMove.Visibility = Visibility.Collapsed
            End If
            If moFolderItems(kvp.Key).id = 0 Then
              tbDropLink.FontWeight = FontWeights.Bold
              tvDropMove.Visibility = Visibility.Collapsed
            End If
          End If
        Next

        If oUIe IsNot Nothing Then
          tvDrop.PlacementTarget = oUIe
          tvDrop.Placement = Primitives.PlacementMode.Bottom
        Else
          tvDrop.PlacementTarget = Nothing
          tvDrop.Placement = Primitives.PlacementMode.Mouse
        End If
        tvDrop.IsOpen = True
      End If
    End If
  End Sub

  ''' <summary>
  ''' Detaches the folder by reference from its old parent's SubFolders, attaches it under the
  ''' target and rebinds. It relies on the checker having rejected top-level folders, whose parent
  ''' is Nothing.
  ''' </summary>
  Private Sub DropFolder(ByVal oDFI As DocFolderItem, ByVal oDFOver As DocFolderItem)

    Dim oOldParent As DocFolderItem = oDFI.parent
    Dim iCount As Integer = oOldParent.SubFolders.Count
    Dim iIndex As Integer = 0
    While iIndex < iCount
      If oOldParent.SubFolders(iIndex) Is oDFI Then
        oOldParent.SubFolders.RemoveAt(iIndex)
        iCount = iCount - 1
      Else
        iIndex = iIndex + 1
      End If
    End While
    oDFI.parent = oDFOver
    oDFOver.SubFolders.Add(oDFI)
    Dim oFolders As List(Of DocFolderItem) = Nothing
    oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
    If oFolders Is Nothing Then
      Exit Sub
    End If
    If oFolders.Count = 0 Then
      Exit Sub
    End If
    tvFolders.ItemsSource = New List(Of DocFolderItem)
    mbDirty = True
    LoadItems(oFolders)
  End Sub

  ''' <summary>
  ''' Builds one copy element per dragged document with a non-zero track reference, all pointing at
  ''' the target folder's id. E.g. three documents with references 41, 0 and 57 dropped on folder 12
  ''' give two elements. The XML is passed to the host event for the chosen option, even if no
  ''' element was written.
  ''' </summary>
  Private Sub DropDocuments(ByVal oDFOver As DocFolderItem, ByVal oDocs As Object, ByVal nOption As DocFolderDropOption)

    Dim iDFID As Integer
    If oDFOver Is Nothing Then
      Exit Sub
    End If
    iDFID = oDFOver.id
    If oDocs Is Nothing Then
      Exit Sub
    End If
    Dim iItems As Integer = 0
    ' The dragged document list is opaque to the control; the host reports its count and each
    ' item's track reference through events.
    RaiseEvent GetDraggedDocumentListCount(oDocs, iItems)
    If iItems = 0 Then
      Exit Sub
    End If
    Dim iItem As Integer = 0
    Dim oXML As New Xml.XmlDocument
    Dim oXMLRoot As Xml.XmlElement = oXML.CreateElement("copydocstofolders")
    oXML.AppendChild(oXMLRoot)
    While iItem < iItems
      Dim iTrackReference As Integer = 0
      RaiseEvent GetTrackReference(oDocs, iItem, iTrackReference)
      If iTrackReference <> 0 Then
        Dim oXMLChild As Xml.XmlElement = oXML.CreateElement("copy")
        oXMLRoot.AppendChild(oXMLChild)
        Dim oXmlA As Xml.XmlAttribute = oXML.CreateAttribute("trackreference")
        oXmlA.Value = iTrackReference.ToString
        oXMLChild.Attributes.SetNamedItem(oXmlA)
        oXmlA = oXML.CreateAttribute("tofolder")
        oXmlA.Value = iDFID.ToString
        oXMLChild.Attributes.SetNamedItem(oXmlA)
      End If
      iItem += 1
    End While
    Select Case nOption
      Case DocFolderDropOption.Copy
        RaiseEvent CopyDocsToFolder(oXML.OuterXml)
      Case DocFolderDropOption.Move
        RaiseEvent MoveDocsToFolder(oXML.OuterXml)
      Case DocFolderDropOption.Link
        ' We use the link option to really duplicate eg create a new version
        RaiseEvent DuplicateDocsToFolder(oXML.OuterXml)
    End Select
    ' Selecting the target afterwards raises SelectedFolderChanged, because SelectFolderId
    ' reattaches the handler before selecting.
    SelectFolderId(iDFID)
  End Sub

  ''' <summary>
  ''' Validates a drag over a folder and returns its parts ByRef: the target in oDFOver, a dragged
  ''' folder in oDFI, or dragged documents in oDocs. Every rejection sets Effects to None, marks the
  ''' event handled and returns False, several of them after showing a timed error. Documents are
  ''' checked first, so the 100 ms delay after a folder drag starts never delays document drops.
  ''' </summary>
  Private Function DragDropCheckSourceAndTarget(ByVal sender As Object, ByVal e As DragEventArgs, ByRef oDFI As DocFolderItem, _
                                                      ByRef oDFOver As DocFolderItem, ByRef oDocs As Object) As Boolean
    If mbMultiSelectMode = True Then
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    ' The dragged folder's data format is looked up as the DocFolderItem type, named from the
    ' running assembly's name.
    Dim sObjectName As String = System.Reflection.Assembly.GetExecutingAssembly.GetName.Name
    Dim oType As Type = Type.GetType(sObjectName & ".DocFolderItem")

    ' New method used 3 Dec 2014
    Dim oTxt As TextBlock = Nothing
    ' The drop target can be a row grid or a name text block; either way the folder comes from its
    ' DataContext.
    Dim oGrid As Grid = Nothing
    oGrid = TryCast(sender, Grid)
    If Not oGrid Is Nothing Then
      oDFOver = TryCast(oGrid.DataContext, DocFolderItem)
    End If

    ' Original method until 3 Dec 2014, before dropping lower down in the treeview was wanted
    If oDFOver Is Nothing Then
      oTxt = TryCast(sender, TextBlock)
      If oTxt Is Nothing Then
        e.Effects = DragDropEffects.None
        e.Handled = True
        Return False
      Else
        oDFOver = TryCast(oTxt.DataContext, DocFolderItem)
      End If
    End If
    If oDFOver Is Nothing Then
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If

    ' The document list type comes from the host's GetDocsType during Loaded; until it is set,
    ' only folder drags are recognised.
    If moDocumentListType IsNot Nothing Then
      If e.Data.GetDataPresent(moDocumentListType) = True Then
        ' Only documents can be copied to folders
        If oDFOver.id = 0 Then
          ' Cannot copy to AllNode
          SetTimedError(ResCode.GetResourceString("DocFolderCannotCopyToAllNode"))
          e.Effects = DragDropEffects.None
          e.Handled = True
          Return False
        End If
        e.Effects = DragDropEffects.Copy
        e.Handled = True
        gError.Visibility = Windows.Visibility.Collapsed
        oDocs = e.Data.GetData(moDocumentListType)
        Return True
      End If
    End If


    ' Ticks are 100-nanosecond units, so 1000000 ticks is 100 ms: drag-over events arriving within
    ' 100 ms of TryDrag starting are refused.
    Dim oTicks As Long = Date.Now.Ticks - mdtDragStarted.Ticks
    If oTicks < 1000000 Then
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    If e.Data.GetDataPresent(oType) = True Then
      oDFI = CType(e.Data.GetData(oType), DocFolderItem)
    End If
    If oDFI Is Nothing Then
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    ' Unsaved or deleted folders can neither be moved nor receive a moved folder.
    If oDFI.IsNew = True Then
      SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveUnsaved"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    If oDFI.IsDeleted = True Then
      SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveDeleted"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    If oDFOver.IsNew = True Then
      SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveIntoUnsaved"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    If oDFOver.IsDeleted = True Then
      SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveIntoDeleted"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    ' Top-level folders cannot move, and dropping on the current parent is reported as nothing
    ' moved.
    If oDFI.parent Is Nothing Then
      SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveRoot"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    If oDFOver Is oDFI.parent Then
      SetTimedError(ResCode.GetResourceString("DocFolderNothingMoved"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    If oDFOver Is oDFI Then
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    ' Make sure moving folder is not going under one of its descendants
    ' Search "DocFolderCannotMoveToChild"
    Dim bLoop As Boolean = False
    ' Walks up from the target through its parents. Meeting the dragged folder means the target
    ' lies inside it, and moving there would form a cycle.
    Dim oWork As DocFolderItem = oDFOver
    While oWork IsNot Nothing
      If oWork Is oDFI Then
        bLoop = True
        Exit While
      End If
      oWork = oWork.parent
    End While
    If bLoop = True Then
      SetTimedError(ResCode.GetResourceString("DocFolderCannotMoveToChild"))
      e.Effects = DragDropEffects.None
      e.Handled = True
      Return False
    End If
    gError.Visibility = Windows.Visibility.Collapsed
    Return True
  End Function

  ''' <summary>
  ''' Reports the selected folder's id, name and full path to the host, or (0, "", "") when nothing
  ''' is selected. In multi-select mode it instead clears the tree selection and reports nothing.
  ''' </summary>
  Private Sub tvFolders_SelectedItemChanged(ByVal sender As Object, ByVal e As RoutedPropertyChangedEventArgs(Of Object))

    If mbMultiSelectMode = True Then
      SelectFolderId(-1)
      Exit Sub
    End If
    Dim oFI As DocFolderItem = Nothing
    If tvFolders Is Nothing = False Then
      If tvFolders.SelectedItem Is Nothing = False Then
        Try
          oFI = TryCast(tvFolders.SelectedItem, DocFolderItem)
        Catch ex As Exception
        End Try
      End If
    End If
    If oFI Is Nothing Then
      RaiseEvent SelectedFolderChanged(0, "", "")
      Exit Sub
    End If
    Dim sPath As String = String.Empty
    Dim iID As Integer = oFI.id
    Dim sFolderName As String = oFI.foldername
    ' The path is built from the folder up to its root, joined with " >>> ", e.g. "Documents >>>
    ' Letters >>> Sent".
    While oFI IsNot Nothing
      If String.IsNullOrEmpty(sPath) = False Then
        sPath = " >>> " & sPath
      End If
      sPath = oFI.foldername & sPath
      oFI = oFI.parent
    End While
    RaiseEvent SelectedFolderChanged(iID, sFolderName, sPath)
  End Sub

  ''' <summary>
  ''' Clears every selection silently, then selects nId with the handler attached, so the host hears
  ''' about the new folder. An id that is not in the tree, such as -1, just leaves nothing selected
  ''' and raises no event.
  ''' </summary>
  Public Sub SelectFolderId(ByVal nId As Integer)
    If moFolderContainers Is Nothing Then
      Exit Sub
    End If
    If moFolderContainers.Count = 0 Then
      Exit Sub
    End If
    RemoveHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
    For Each kvp As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
      moFolderContainers(kvp.Key).IsSelected = False
    Next
    AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
    If moFolderContainers.ContainsKey(nId) = False Then
      Exit Sub
    End If
    Try
      moFolderContainers(nId).IsSelected = True
    Catch ex As Exception

    End Try
  End Sub

  ''' <summary>
  ''' One-time setup guarded by moDocumentListType: the host supplies the document drag type and
  ''' display settings. If the host leaves the type unset, the settings are requested again on every
  ''' Loaded.
  ''' </summary>
  Private Sub DocFolderControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles MyBase.Loaded

    If moDocumentListType Is Nothing Then
      RaiseEvent GetDocsType(moDocumentListType)
      RaiseEvent GetDisplaySettings(moFontFamily, mdFontSize, mnDefaultTextBoxHeight, moWindowBackground)
      If moFontFamily Is Nothing = False Then
        Me.FontFamily = moFontFamily
      End If
      ' ByRef values the host does not set keep the field defaults, so a size of 0 or less does
      ' not replace the control's font size.
      If mdFontSize > 0 Then
        Me.FontSize = mdFontSize
      End If
    End If
  End Sub


  Private Sub MultiSelectChange(ByVal sender As Object, ByVal e As RoutedEventArgs)
    SetMultiSelect()
  End Sub

  ''' <summary>
  ''' Rebuilds the selectedfolders XML exposed by MultiSelect from items flagged IsMultiSelected,
  ''' then raises MultiSelectChanged. Only folders registered in moFolderItems, meaning those with
  ''' generated containers, are considered.
  ''' </summary>
  Private Sub SetMultiSelect()
    moMultiSelect = New Xml.XmlDocument
    Dim oXMLRoot As Xml.XmlElement = moMultiSelect.CreateElement("selectedfolders")
    moMultiSelect.AppendChild(oXMLRoot)
    For Each kvpf As KeyValuePair(Of Integer, DocFolderItem) In moFolderItems
      Dim oFolder As DocFolderItem = kvpf.Value
      If oFolder.IsMultiSelected = True Then
        Dim oXMLChild As Xml.XmlElement = moMultiSelect.CreateElement("folder")
        oXMLRoot.AppendChild(oXMLChild)
        Dim oXmlA As Xml.XmlAttribute
        oXmlA = moMultiSelect.CreateAttribute("id")
        oXmlA.Value = oFolder.id.ToString
        oXMLChild.Attributes.SetNamedItem(oXmlA)
      End If
    Next
    RaiseEvent MultiSelectChanged()
  End Sub

  Public ReadOnly Property MultiSelect() As Xml.XmlDocument
    Get
      Return moMultiSelect
    End Get
  End Property

  ''' <summary>
  ''' Entering any menu option restarts two five-second timers; when they tick, the colour and
  ''' collaboration sub-lists are hidden.
  ''' </summary>
  Private Sub GenericEnterMenuOption(ByVal sender As Object, ByVal e As Input.MouseEventArgs)
    StopMenuTimers()
    dtHideFolderColours = New System.Windows.Forms.Timer
    dtHideFolderColours.Interval = 5000
    dtHideFolderColours.Start()
    dtHideCollab = New System.Windows.Forms.Timer
    dtHideCollab.Interval = 5000
    dtHideCollab.Start()
  End Sub

  ''' <summary>
  ''' Timers are disposed and released rather than reused, so each menu entry creates new ones and
  ''' at most one of each exists.
  ''' </summary>
  Private Sub StopMenuTimers()
    If dtHideFolderColours Is Nothing = False Then
      dtHideFolderColours.Stop()
      dtHideFolderColours.Dispose()
      dtHideFolderColours = Nothing
    End If
    If dtHideCollab Is Nothing = False Then
      dtHideCollab.Stop()
      dtHideCollab.Dispose()
      dtHideCollab = Nothing
    End If
  End Sub

  Private Sub HideFolderColours(ByVal sender As Object, ByVal e As Input.MouseEventArgs)

    tvFolderColourList.Visibility = Windows.Visibility.Collapsed

  End Sub

  Private Sub HideCollab(ByVal sender As Object, ByVal e As Input.MouseEventArgs)

    tvCollaborationList.Visibility = Windows.Visibility.Collapsed

  End Sub


  ''' <summary>
  ''' Opening one sub-list closes the other and cancels the pending hide timers, so it stays open
  ''' while in use.
  ''' </summary>
  Private Sub ShowFolderColours(ByVal sender As Object, ByVal e As MouseEventArgs)
    StopMenuTimers()
    tvCollaborationList.Visibility = Windows.Visibility.Collapsed
    tvFolderColourList.Visibility = Windows.Visibility.Visible
  End Sub

  Private Sub ShowCollab(ByVal sender As Object, ByVal e As MouseEventArgs)
    StopMenuTimers()
    tvFolderColourList.Visibility = Windows.Visibility.Collapsed
    tvCollaborationList.Visibility = Windows.Visibility.Visible
  End Sub

  Private WithEvents dtHideFolderColours As System.Windows.Forms.Timer
  Private WithEvents dtHideCollab As System.Windows.Forms.Timer

  ''' <summary>
  ''' Each tick stops both timers, so whichever fires first ends the countdown for both sub-lists.
  ''' </summary>
  Private Sub dtHideFolderColours_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dtHideFolderColours.Tick

    StopMenuTimers()
    tvFolderColourList.Visibility = Windows.Visibility.Collapsed

  End Sub

  Private Sub dtHideCollab_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles dtHideCollab.Tick

    StopMenuTimers()
    tvCollaborationList.Visibility = Windows.Visibility.Collapsed

  End Sub

  ''' <summary>
  ''' Applies a built-in colour (1 to 9, matching LoadIconID) to the selected folder, marks the tree
  ''' dirty and rebinds.
  ''' </summary>
  Private Sub SetFolderColour(ByVal sender As Object, ByVal e As MouseButtonEventArgs, ByVal nColourID As Integer)

    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        Dim oFolders As List(Of DocFolderItem) = Nothing
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing Then
          Exit Sub
        End If
        If oFolders.Count = 0 Then
          Exit Sub
        End If
        Dim oFI As DocFolderItem
        oFI = moFolderItems.Item(kvp.Key)
        oFI.FolderIconId = LoadIconID(nColourID)
        StopMenuTimers()
        tvOptions.IsOpen = False
        tvFolders.ItemsSource = New List(Of DocFolderItem)
        mbDirty = True
        LoadItems(oFolders)
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub

  Private Sub tvFolderColourYellowClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 1)
  End Sub

  Private Sub tvFolderColourBlueClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 2)
  End Sub

  Private Sub tvFolderColourCyanClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 3)
  End Sub

  Private Sub tvFolderColourGreenClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 4)
  End Sub

  Private Sub tvFolderColourLimeClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 5)
  End Sub

  Private Sub tvFolderColourOrangeClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 6)
  End Sub

  Private Sub tvFolderColourPinkClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 7)
  End Sub

  Private Sub tvFolderColourPurpleClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 8)
  End Sub

  Private Sub tvFolderColourRedClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    SetFolderColour(sender, e, 9)
  End Sub

  ''' <summary>
  ''' Lets the user choose a PNG, checks that it decodes, has the host store the bytes for a new
  ''' icon id, and applies that id to the selected folder.
  ''' </summary>
  Private Sub tvFolderColourUploadClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)

    Dim sFile As String = String.Empty
    StopMenuTimers()
    tvOptions.IsOpen = False
    Dim oFI As DocFolderItem = Nothing
    Dim oFolders As List(Of DocFolderItem) = Nothing
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        oFolders = TryCast(tvFolders.ItemsSource, List(Of DocFolderItem))
        If oFolders Is Nothing Then
          Exit Sub
        End If
        If oFolders.Count = 0 Then
          Exit Sub
        End If
        oFI = moFolderItems.Item(kvp.Key)
        ' GoTo leaves the loop as soon as the selected folder is found; with no selection, oFI
        ' stays Nothing and the method returns.
        GoTo OK
      End If
    Next
OK:
    If oFI Is Nothing Then
      Exit Sub
    End If
    Dim ofd As System.Windows.Forms.FileDialog = New System.Windows.Forms.OpenFileDialog()
    ofd.CheckPathExists = True
    ' CheckFileExists is off, so a typed name that does not exist is caught by the extension test
    ' below or by the read failing.
    ofd.CheckFileExists = False
    ofd.FileName = "*.png"
    ofd.Filter = "PNG Image Files|*.png"
    Dim bSuccessful As Boolean = False
    If ofd.ShowDialog() = Windows.Forms.DialogResult.OK Then
      sFile = ofd.FileName
      ' Only names ending in ".png", compared case-insensitively, pass; e.g. "icon.PNG" passes,
      ' "icon.png.bak" does not.
      Dim iST As Integer = sFile.ToLower.LastIndexOf(".png")
      If iST > -1 Then
        If sFile.Substring(iST).ToLower = ".png" Then
          bSuccessful = True
        End If
      End If
    End If
    ofd.Dispose()
    ofd = Nothing
    If bSuccessful = False Then
      Exit Sub
    End If

    Dim oImageBytes As Byte() = Nothing
    Dim oMS As MemoryStream = Nothing
    Dim oThisImg As New BitmapImage
    Try
      oImageBytes = File.ReadAllBytes(sFile)
      oMS = New MemoryStream(oImageBytes)
      oThisImg.BeginInit()
      oThisImg.StreamSource = oMS
      oThisImg.CacheOption = BitmapCacheOption.OnLoad
      oThisImg.EndInit()
      oMS.Close()
      oMS.Dispose()
      oMS = Nothing
    Catch ex As Exception
      ' A file that is missing or is not an image leaves the folder's icon as it was.
      If oMS IsNot Nothing Then
        oMS.Dispose()
      End If
      Exit Sub
    End Try
    Dim iNewID As Integer = 0
    ' The new image is cached under the id the host returns before LoadIconID runs, so no
    ' GetFolderIcon round trip follows. If the handler leaves the id at 0, the image is cached and
    ' applied under 0.
    RaiseEvent StoreFolderIcon(oImageBytes, iNewID)
    If moFolderIcons Is Nothing Then
      moFolderIcons = New Dictionary(Of Integer, BitmapImage)
    End If
    If moFolderIcons.ContainsKey(iNewID) = False Then
      moFolderIcons.Add(iNewID, oThisImg)
    End If
    oFI.FolderIconId = LoadIconID(iNewID)
    StopMenuTimers()
    tvOptions.IsOpen = False
    tvFolders.ItemsSource = New List(Of DocFolderItem)
    mbDirty = True
    LoadItems(oFolders)

  End Sub

  ''' <summary>
  ''' Exceptions from the host's copy, move or duplicate handler are shown as a timed error rather
  ''' than propagated. The Tag is then cleared so the same drop cannot run twice.
  ''' </summary>
  Private Sub tvDropMoveClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    Dim oDFDC As DocFolderDropContainer = Nothing
    oDFDC = TryCast(tvDrop.Tag, DocFolderDropContainer)
    If oDFDC Is Nothing Then
      Exit Sub
    End If
    Try
      DropDocuments(oDFDC.oDFOver, oDFDC.oDocs, DocFolderDropOption.Move)
    Catch ex As Exception
      SetTimedError(ex.Message)
    End Try
    tvDrop.Tag = Nothing
    tvDrop.IsOpen = False
  End Sub

  Private Sub tvDropCopyClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    Dim oDFDC As DocFolderDropContainer = Nothing
    oDFDC = TryCast(tvDrop.Tag, DocFolderDropContainer)
    If oDFDC Is Nothing Then
      Exit Sub
    End If
    Try
      DropDocuments(oDFDC.oDFOver, oDFDC.oDocs, DocFolderDropOption.Copy)
    Catch ex As Exception
      SetTimedError(ex.Message)
    End Try
    tvDrop.Tag = Nothing
    tvDrop.IsOpen = False
  End Sub

  Private Sub tvDropLinkClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    Dim oDFDC As DocFolderDropContainer = Nothing
    oDFDC = TryCast(tvDrop.Tag, DocFolderDropContainer)
    If oDFDC Is Nothing Then
      Exit Sub
    End If
    Try
      DropDocuments(oDFDC.oDFOver, oDFDC.oDocs, DocFolderDropOption.Link)
    Catch ex As Exception
      SetTimedError(ex.Message)
    End Try
    tvDrop.Tag = Nothing
    tvDrop.IsOpen = False

  End Sub

  ''' <summary>
  ''' However the popup closes, the pending drop is discarded with the Tag.
  ''' </summary>
  Private Sub tvDrop_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles tvDrop.Closed

    tvDrop.Tag = Nothing

  End Sub

  Public Sub New()
    InitializeComponent()
    ' The selection handler is attached once here. Every later RemoveHandler elsewhere is paired
    ' with an AddHandler, so exactly one attachment remains.
    AddHandler tvFolders.SelectedItemChanged, AddressOf tvFolders_SelectedItemChanged
  End Sub

  Private Sub tvFolderRequestClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        FolderRequestFiles(moFolderItems.Item(kvp.Key))
        StopMenuTimers()
        tvOptions.IsOpen = False
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub

  Private Sub tvFolderNotifyClicked(ByVal sender As Object, ByVal e As MouseButtonEventArgs)
    For Each kvp As KeyValuePair(Of Integer, TreeViewItem) In moFolderContainers
      If kvp.Value.IsSelected = True Then
        FolderNotifyUsers(moFolderItems.Item(kvp.Key))
        StopMenuTimers()
        tvOptions.IsOpen = False
        Exit Sub
      End If
    Next
    StopMenuTimers()
    tvOptions.IsOpen = False
  End Sub


  ''' <summary>
  ''' Temporary ids for folders created in this control start above this value. The counter is never
  ''' reset by a reload, so each new folder gets a fresh id for the control's lifetime.
  ''' </summary>
  Private mMax As Integer = 1000000000
  Private WithEvents dpError As System.Windows.Forms.Timer
  Private mbDirty As Boolean
  Private mbSelectionOnlyMode As Boolean = False
  Private mbIncludeAllNode As Boolean = False
  Private mdtDragStarted As Date

  Public Event DirtyStatusChanged(ByVal bDirty As Boolean)
  Public Event DoReset()
  Public Event SelectedFolderChanged(ByVal FolderID As Integer, ByVal FolderName As String, ByVal FolderPath As String)
  ''' <summary>
  ''' The handler sets oDS to a DataSet whose last table has the columns id, parent, foldername,
  ''' foldericon, foldershared and folderisours.
  ''' </summary>
  Public Event GetTreeView(ByVal MaintenanceMode As DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As DataSet)
  ''' <summary>
  ''' Receives the folders XML from SaveChanges and may return a table whose first id becomes
  ''' FolderID.
  ''' </summary>
  Public Event SaveDocFolderTree(ByVal sXML As String, ByRef oDS As DataSet)
  Public Event CopyDocsToFolder(ByVal sXML As String)
  Public Event MoveDocsToFolder(ByVal sXML As String)
  Public Event DuplicateDocsToFolder(ByVal sXML As String)
  Public Event GetDocsType(ByRef oType As Type)
  Public Event GetDraggedDocumentListCount(ByVal oDocs As Object, ByRef nItems As Integer)
  Public Event GetTrackReference(ByVal oDocs As Object, ByVal nItem As Integer, ByRef nTrackReference As Integer)
  Public Event GetDisplaySettings(ByRef oFontFamily As FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As SolidColorBrush)
  Public Event MultiSelectChanged()
  Public Event CheckResetRequest(ByRef bGoAhead As Boolean)
  Public Event StoreFolderIcon(ByVal oImg As Byte(), ByRef NewId As Integer)
  Public Event GetFolderIcon(ByVal nID As Integer, ByRef oImg As Byte())

  Public Event DocumentsToPaste(ByRef bDocumentsPresent As Boolean)
  Public Event DocumentsPasted(ByVal nID As Integer)

  Public Event ShareFolderID(ByVal oFolder As DocFolderItem)
  Public Event ViewFolderInBrowser(ByVal oFolder As DocFolderItem)
  Public Event MaintainFolderPrivilegesInBrowser(ByVal oFolder As DocFolderItem)
  Public Event RequestFiles(ByVal oFolder As DocFolderItem)
  Public Event NotifyUsers(ByVal oFolder As DocFolderItem)
  Public Event FolderShareSync()

  Private moDocumentListType As Type = Nothing
  Private moFontFamily As FontFamily
  Private mdFontSize As Double = 13
  Private mnDefaultTextBoxHeight As Integer = 25
  Private moWindowBackground As SolidColorBrush
  Private mbMultiSelectMode As Boolean
  Private moMultiSelect As Xml.XmlDocument
  Private mnDocumentButtonUsed As DocFolderDocumentDragDropButton
  ''' <summary>
  ''' Name used for the placeholder root when the host returns no folders; DefaultRootName can
  ''' replace it with any non-blank trimmed text.
  ''' </summary>
  Private msDefaultRootName As String = "Documents"
End Class
