Imports Autodesk.Revit.DB
Imports Autodesk.Revit.DB.ExtensibleStorage

''' <summary>
''' Helpers the tools share: the project's shared files folder kept in the model, and element values
''' read as text.
''' </summary>
Public Class GeneralTools

    ''' <summary>
    ''' The project's shared files folder, with a trailing backslash: the path stored in the model
    ''' (schema "RFProjects", field RFSharedFilesPath, %UserProfile% expanded), read as the ribbon's
    ''' DraftXL check reads it. A model that holds none gets the folder of its central model, or of
    ''' itself, stored, so every tool finds the same folder from then on.
    ''' </summary>
    Public Function GetOrSetCentralSharedFilesFolderPath(ByVal MyDoc As Document) As String
        Dim UserProfilePath As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
        Dim SchBuilder As New SchemaBuilder(New Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD"))
        SchBuilder.SetReadAccessLevel(AccessLevel.Public)
        SchBuilder.SetWriteAccessLevel(AccessLevel.Application)
        SchBuilder.SetVendorId("RUSH")
        SchBuilder.AddSimpleField("RFSharedFilesPath", GetType(String))
        SchBuilder.SetSchemaName("RFProjects")
        Dim SharedFilesSchema As Schema = If(Schema.Lookup(New Guid("DF0080CB-DA99-40DC-9415-E53F280AA1FD")), SchBuilder.Finish())
        Dim SharedPathField As Field = SharedFilesSchema.GetField("RFSharedFilesPath")

        Dim StoredEntity As Entity = MyDoc.ProjectInformation.GetEntity(SharedFilesSchema)
        If StoredEntity IsNot Nothing AndAlso StoredEntity.Schema IsNot Nothing Then
            Dim StoredPath As String = StoredEntity.Get(Of String)(SharedPathField)
            If StoredPath <> "" Then
                If StoredPath.StartsWith("%UserProfile%") Then StoredPath = StoredPath.Replace("%UserProfile%", UserProfilePath)
                If Right(StoredPath, 1) <> "\" Then StoredPath = StoredPath & "\"
                Return StoredPath
            End If
        End If

        Dim ModelFilePath As String = MyDoc.PathName
        If MyDoc.IsWorkshared AndAlso MyDoc.GetWorksharingCentralModelPath IsNot Nothing Then
            ModelFilePath = ModelPathUtils.ConvertModelPathToUserVisiblePath(MyDoc.GetWorksharingCentralModelPath)
        End If
        ' A model never saved has no folder to offer or store.
        If ModelFilePath = "" Then Return ""
        Dim FolderPath As String = IO.Path.GetDirectoryName(ModelFilePath)
        If Right(FolderPath, 1) <> "\" Then FolderPath = FolderPath & "\"

        Dim ValueToStore As String = FolderPath
        If FolderPath.StartsWith(UserProfilePath) Then ValueToStore = FolderPath.Replace(UserProfilePath, "%UserProfile%")
        Dim NewEntity As New Entity(SharedFilesSchema)
        NewEntity.Set(Of String)(SharedPathField, ValueToStore)
        Dim trans As New Transaction(MyDoc, "Store Shared Files Folder")
        trans.Start()
        MyDoc.ProjectInformation.SetEntity(NewEntity)
        trans.Commit()
        Return FolderPath
    End Function

    ''' <summary>
    ''' The value, as text, of the named parameter of the element ("Instance"), of its type ("Type"),
    ''' or of the element and then its type ("Either"), else of the element's property of that name.
    ''' Lengths are given in the project units of UnitsDoc, as Revit shows them. The type is looked up
    ''' in the element's own document, so LinkDoc, the caller's document, is not needed for it. Nothing
    ''' when the element has no such parameter or property.
    ''' </summary>
    Public Function GetParameterOrPropertyValue(ByVal Elem As Element, ByVal ParameterName As String, ByVal UnitsDoc As Document, ByVal InstanceOrType As String, ByVal LinkDoc As Document) As String
        Dim FoundParameter As Parameter = Nothing
        If InstanceOrType <> "Type" Then FoundParameter = Elem.LookupParameter(ParameterName)
        If FoundParameter Is Nothing And InstanceOrType <> "Instance" Then
            Dim ElemType As Element = Elem.Document.GetElement(Elem.GetTypeId)
            If ElemType IsNot Nothing Then FoundParameter = ElemType.LookupParameter(ParameterName)
        End If

        If FoundParameter IsNot Nothing Then
            Select Case FoundParameter.StorageType
                Case StorageType.String
                    Return If(FoundParameter.AsString, "")
                Case StorageType.Integer
                    Return CStr(FoundParameter.AsInteger)
                Case StorageType.Double
                    If FoundParameter.Definition.UnitType = UnitType.UT_Length Then
                        Return CStr(UnitUtils.ConvertFromInternalUnits(FoundParameter.AsDouble, UnitsDoc.GetUnits.GetFormatOptions(UnitType.UT_Length).DisplayUnits))
                    End If
                    Return CStr(FoundParameter.AsDouble)
            End Select
        End If

        Dim FoundProperty As Reflection.PropertyInfo = Elem.GetType.GetProperty(ParameterName)
        If FoundProperty IsNot Nothing AndAlso FoundProperty.GetIndexParameters.Length = 0 Then
            Dim PropertyValue As Object = FoundProperty.GetValue(Elem, Nothing)
            If PropertyValue IsNot Nothing Then Return PropertyValue.ToString
            Return ""
        End If
        Return Nothing
    End Function

    ''' <summary>A length typed in the project's units, as decimal feet.</summary>
    Public Function ConvertProjectUnitsToFeet(ByVal LengthText As String, ByVal MyDoc As Document) As String
        Return CStr(UnitUtils.ConvertToInternalUnits(CDbl(LengthText), MyDoc.GetUnits.GetFormatOptions(UnitType.UT_Length).DisplayUnits))
    End Function

End Class
