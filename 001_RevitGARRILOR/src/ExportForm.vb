''' <summary>
''' Exports the active model and/or its links to a backup folder, as RVT copies and/or NWC files.
''' </summary>
Public Class ExportForm

    Private ReadOnly uiapp As UIApplication
    ' Each link's name as the list shows it, with the file it comes from.
    Private ReadOnly LinkPaths As New Dictionary(Of String, ModelPath)

    Public Sub New(ByVal uiapp As UIApplication, ByVal SchemaName As String)
        InitializeComponent()
        Me.uiapp = uiapp
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        For Each LinkType As RevitLinkType In New FilteredElementCollector(doc).OfClass(GetType(RevitLinkType))
            If Not LinkPaths.ContainsKey(LinkType.Name) Then
                LinkPaths.Add(LinkType.Name, ExternalFileUtils.GetExternalFileReference(doc, LinkType.Id).GetAbsolutePath())
                LinksCheckedListBox.Items.Add(LinkType.Name)
            End If
        Next
        For Each View As View3D In New FilteredElementCollector(doc).OfClass(GetType(View3D))
            If Not View.IsTemplate Then ViewNamesCheckedListBox.Items.Add(View.Name)
        Next

        Dim SharedFilesFolder As String = New GeneralTools().GetOrSetCentralSharedFilesFolderPath(doc, SchemaName)
        SaveLocationComboBox.Items.Add(SharedFilesFolder)
        SaveLocationComboBox.SelectedIndex = 0
    End Sub

    ''' <summary>
    ''' Exports the checked models. Returns "" when all went well, else one reason per failed
    ''' model, separated by "; ".
    ''' </summary>
    Public Function RunExportTask() As String
        Dim Errors As New List(Of String)
        Dim SaveFolder As String = SaveLocationComboBox.Text
        Dim doc As Document = uiapp.ActiveUIDocument.Document

        If CurrentModelCheckBox.Checked Then
            Dim ModelPath As ModelPath = Nothing
            If doc.IsModelInCloud Then
                ModelPath = doc.GetCloudModelPath()
            ElseIf doc.PathName <> "" Then
                ModelPath = ModelPathUtils.ConvertUserVisiblePathToModelPath(doc.PathName)
            End If
            ' A detached model has no file to copy from, so the open model itself is exported.
            Dim ErrorMsg As String = ExportModel(doc.Title, ModelPath, doc, SaveFolder)
            If ErrorMsg <> "" Then Errors.Add(ErrorMsg)
        End If

        Dim LinkFolder As String = SaveFolder
        If CreateLinksSubfolderCheckBox.Checked AndAlso LinkSubfolderTextBox.Text <> "" Then
            LinkFolder = IO.Path.Combine(SaveFolder, LinkSubfolderTextBox.Text)
        End If
        For Each LinkName As String In LinksCheckedListBox.CheckedItems
            Dim ErrorMsg As String = ExportModel(IO.Path.GetFileNameWithoutExtension(LinkName), LinkPaths(LinkName), Nothing, LinkFolder)
            If ErrorMsg <> "" Then Errors.Add(ErrorMsg)
        Next

        Return String.Join("; ", Errors)
    End Function

    ''' <summary>
    ''' Opens a detached copy of the model file (or uses OpenDoc when there is no file), writes
    ''' the NWC files and the RVT copy into Folder, and returns "" or the reason it failed.
    ''' </summary>
    Private Function ExportModel(ByVal ModelName As String, ByVal ModelPath As ModelPath, ByVal OpenDoc As Document, ByVal Folder As String) As String
        Dim CopyDoc As Document = OpenDoc
        Try
            IO.Directory.CreateDirectory(Folder)
            If ModelPath IsNot Nothing Then
                Dim DetachedOptions As New OpenOptions
                DetachedOptions.DetachFromCentralOption = DetachFromCentralOption.DetachAndPreserveWorksets
                CopyDoc = uiapp.Application.OpenDocumentFile(ModelPath, DetachedOptions)
            End If

            If ExportNWCCheckBox.Checked Then
                Dim NWCOptions As New NavisworksExportOptions
                NWCOptions.Coordinates = If(RadioButtonInternalCoordinates.Checked, NavisworksCoordinates.Internal, NavisworksCoordinates.Shared)
                NWCOptions.ExportLinks = IncludeNWCLinksCheckBox.Checked
                NWCOptions.DivideFileIntoLevels = AutoSplitLevelsCheckBox.Checked
                If WholeProjectRadioButton.Checked Then
                    NWCOptions.ExportScope = NavisworksExportScope.Model
                    CopyDoc.Export(Folder, ModelName, NWCOptions)
                Else
                    ' One file per checked view that the model holds.
                    NWCOptions.ExportScope = NavisworksExportScope.View
                    For Each View As View3D In New FilteredElementCollector(CopyDoc).OfClass(GetType(View3D))
                        If ViewNamesCheckedListBox.CheckedItems.Contains(View.Name) Then
                            NWCOptions.ViewId = View.Id
                            CopyDoc.Export(Folder, ModelName & "_" & View.Name, NWCOptions)
                        End If
                    Next
                End If
            End If

            If ExportRVTCheckBox.Checked Then
                If RemoveCADLinksCheckBox.Checked Then
                    Using RemoveTransaction As New Transaction(CopyDoc, "Remove CAD links")
                        RemoveTransaction.Start()
                        CopyDoc.Delete(New FilteredElementCollector(CopyDoc).OfClass(GetType(ImportInstance)).ToElementIds())
                        RemoveTransaction.Commit()
                    End Using
                End If
                Dim CopyOptions As New SaveAsOptions
                CopyOptions.OverwriteExistingFile = True
                CopyDoc.SaveAs(IO.Path.Combine(Folder, ModelName & ".rvt"), CopyOptions)
            End If
        Catch ex As Exception
            Return ModelName & ": " & ex.Message
        Finally
            If CopyDoc IsNot Nothing AndAlso CopyDoc IsNot OpenDoc Then CopyDoc.Close(False)
        End Try
        Return ""
    End Function

End Class
