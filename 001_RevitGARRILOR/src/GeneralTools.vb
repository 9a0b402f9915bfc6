''' <summary>
''' Helpers shared by the tools of the Bridge.
''' </summary>
Public Class GeneralTools

    ''' <summary>
    ''' Returns the project's shared-files folder, stored as RFSharedFilesPath on the project
    ''' information in the schema that the ribbon also reads. When none is stored, the folder of
    ''' the model's central file (or of the model itself when it has none) is stored and returned.
    ''' </summary>
    Public Function GetOrSetCentralSharedFilesFolderPath(ByVal MyDoc As Document, Optional ByVal SchemaName As String = "RFProjects") As String
        ' GUID, vendor, name and field must stay those of GetDraftXLFilePath in the ribbon, or
        ' the two read different entities.
        Dim schemaBuilder As New SchemaBuilder(New Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"))
        schemaBuilder.SetReadAccessLevel(AccessLevel.Public)
        schemaBuilder.SetWriteAccessLevel(AccessLevel.Vendor)
        schemaBuilder.SetVendorId("RUSH")
        schemaBuilder.AddSimpleField("RFSharedFilesPath", GetType(String))
        schemaBuilder.SetSchemaName(SchemaName)
        Dim schema As Schema = schemaBuilder.Finish()
        Dim projectpath As Field = schema.GetField("RFSharedFilesPath")

        Dim gotEntity As Entity = MyDoc.ProjectInformation.GetEntity(schema)
        If gotEntity IsNot Nothing AndAlso gotEntity.Schema IsNot Nothing Then
            Dim StoredPath As String = gotEntity.Get(Of String)(projectpath)
            If Not String.IsNullOrEmpty(StoredPath) Then Return StoredPath
        End If

        Dim ModelFilePath As String = MyDoc.PathName
        If MyDoc.IsWorkshared = True AndAlso MyDoc.GetWorksharingCentralModelPath() IsNot Nothing Then
            ModelFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(MyDoc.GetWorksharingCentralModelPath())
        End If
        Dim FolderPath As String = IO.Path.GetDirectoryName(ModelFilePath)

        Dim entity As New Entity(schema)
        entity.Set(Of String)(projectpath, FolderPath)
        Using StoreTransaction As New Transaction(MyDoc, "Store shared files folder")
            StoreTransaction.Start()
            MyDoc.ProjectInformation.SetEntity(entity)
            StoreTransaction.Commit()
        End Using
        Return FolderPath
    End Function

End Class
