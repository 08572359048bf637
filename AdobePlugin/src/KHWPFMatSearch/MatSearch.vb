Namespace Global.KHWPFMatSearch

    ''' <summary>
    ''' A matter that the user picked to file a document under.
    ''' </summary>
    Public Class MatterListEntry
        Public Property Matter As String
        Public Property ClientCode As String
    End Class

    ''' <summary>
    ''' The matter picker: lists the matters from the database through oConn, and lets the user
    ''' pick one and edit the document's name.
    ''' </summary>
    Public Class MatSearch
        Public oConn As GalvoNix.KHData

        ''' <summary>
        ''' OK sets NewCase to False, fills oEntry and takes the edited document name; Cancel
        ''' leaves NewCase as it is.
        ''' </summary>
        Public Sub SelectMatterForSaveToCase(ByVal oOwner As System.Windows.Application, ByVal sHandler As String, ByVal sTeam As String, ByRef NewCase As Boolean, ByRef sDocumentName As String, ByRef sDocumentClass As String, ByRef sActionCode As String, ByRef sSpare As String, ByRef oEntry As MatterListEntry, ByRef oElementData As System.Xml.XmlDocument)
            Dim oWindow As New AdobePlugin.MatSearchWindow
            oWindow.Title = "Save document to case - " & sHandler
            oWindow.lbMatters.ItemsSource = LoadMatters()
            oWindow.tbDocumentName.Text = sDocumentName
            If oWindow.ShowDialog() = True Then
                NewCase = False
                oEntry = CType(oWindow.lbMatters.SelectedItem, MatterListEntry)
                sDocumentName = oWindow.tbDocumentName.Text
            End If
        End Sub

        Private Function LoadMatters() As List(Of MatterListEntry)
            Dim oMatters As New List(Of MatterListEntry)
            If oConn.GetSQLTable("SELECT RTRIM(ISNULL(MAT.[CODE], '')) AS [Matter], RTRIM(ISNULL(MAT.[CLIENTCODE], '')) AS [ClientCode] FROM [dbo].[matters] MAT ORDER BY MAT.[CODE]") AndAlso oConn.ReadFirst() Then
                Do
                    oMatters.Add(New MatterListEntry With {.Matter = oConn.RowItemString("Matter"), .ClientCode = oConn.RowItemString("ClientCode")})
                Loop While oConn.ReadNext()
            End If
            Return oMatters
        End Function
    End Class

End Namespace
