' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Geodatabase のインターフェースと列挙型 (このプロジェクトのコードが呼ぶものだけ)
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTFeatureDataset = 5
        esriDTFeatureClass = 6
        esriDTTable = 10
        esriDTRasterDataset = 12
        esriDTTin = 16
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
        esriFTAnnotation = 11
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
    End Enum

    Public Enum esriWorkspaceType
        esriFileSystemWorkspace = 0
        esriLocalDatabaseWorkspace = 1
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelContains = 8
        esriSpatialRelWithin = 9
    End Enum

    Public Enum esriSearchOrder
        esriSearchOrderSpatial = 0
        esriSearchOrderAttribute = 1
    End Enum

    Public Enum rstPixelType
        PT_UCHAR = 3
        PT_SHORT = 6
        PT_LONG = 8
        PT_FLOAT = 9
        PT_DOUBLE = 10
    End Enum

    Public Enum rstResamplingTypes
        RSP_NearestNeighbor = 0
        RSP_BilinearInterpolation = 1
    End Enum

    Public Enum esriRasterCompressionType
        esriRasterCompressionUnknown = 0
        esriRasterCompressionLZ77 = 1
    End Enum

    Public Enum esriTinSurfaceType
        esriTinMassPoint = 0
        esriTinHardErase = 8
    End Enum

    Public Enum esriGPMessageType
        esriGPMessageTypeEmpty = 0
        esriGPMessageTypeProcessDefinition = 1
        esriGPMessageTypeError = 2
        esriGPMessageTypeWarning = 3
        esriGPMessageTypeInformative = 4
        esriGPMessageTypeAbort = 5
    End Enum

    Public Enum esriGPExtentEnum
        esriGPExtentDefault = 0
        esriGPExtentMaxOf = 1
        esriGPExtentMinOf = 2
        esriGPExtentValue = 3
    End Enum

    ' ---- ワークスペース ----
    Public Interface IWorkspace
        ReadOnly Property PathName As String
        ReadOnly Property Type As esriWorkspaceType
        ReadOnly Property WorkspaceFactory As IWorkspaceFactory
        ReadOnly Property ConnectionProperties As IPropertySet
        ReadOnly Property DatasetNames(ByVal datasetType As esriDatasetType) As IEnumDatasetName
        ReadOnly Property Datasets(ByVal datasetType As esriDatasetType) As IEnumDataset
        Function Exists() As Boolean
    End Interface

    Public Interface IWorkspace2
        Inherits IWorkspace
        ReadOnly Property NameExists(ByVal type As esriDatasetType, ByVal name As String) As Boolean
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenTable(ByVal name As String) As ITable
        Function OpenFeatureClass(ByVal name As String) As IFeatureClass
        Function OpenFeatureDataset(ByVal name As String) As IFeatureDataset
        Function CreateTable(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal configKeyword As String) As ITable
        Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass
        Function CreateFeatureDataset(ByVal name As String, ByVal spatialReference As ISpatialReference) As IFeatureDataset
    End Interface

    ''' <summary>
    ''' Only the stopping calls exist in this stub; the ArcObjects interface also has StartEditing
    ''' and StartEditOperation, so an edit session cannot be begun through it here.
    ''' </summary>
    Public Interface IWorkspaceEdit
        Sub StopEditOperation()
        Sub StopEditing(ByVal saveEdits As Boolean)
    End Interface

    Public Interface IWorkspaceFactory
        Function Create(ByVal parentDirectory As String, ByVal name As String, ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspaceName
        Function Open(ByVal connectionProperties As IPropertySet, ByVal hWnd As Integer) As IWorkspace
        Function OpenFromFile(ByVal fileName As String, ByVal hWnd As Integer) As IWorkspace
        ReadOnly Property WorkspaceType As esriWorkspaceType
    End Interface

    Public Interface IWorkspaceName
        Property PathName As String
        Property WorkspaceFactoryProgID As String
        Property ConnectionProperties As IPropertySet
        ReadOnly Property Type As esriWorkspaceType
    End Interface

    Public Interface IDatasetName
        Property Name As String
        Property WorkspaceName As IWorkspaceName
        ReadOnly Property Type As esriDatasetType
    End Interface

    Public Interface IEnumDatasetName
        Function [Next]() As IDatasetName
        Sub Reset()
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Type As esriDatasetType
        ReadOnly Property Workspace As IWorkspace
        ReadOnly Property FullName As IName
        Function CanDelete() As Boolean
        Sub Delete()
    End Interface

    Public Interface IEnumDataset
        Function [Next]() As IDataset
        Sub Reset()
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface IFeatureDataset
        Inherits IDataset
        Function CreateFeatureClass(ByVal name As String, ByVal fields As IFields, ByVal CLSID As UID, ByVal EXTCLSID As UID, ByVal featureType As esriFeatureType, ByVal shapeFieldName As String, ByVal configKeyword As String) As IFeatureClass
    End Interface

    Public Interface IFeatureClassContainer
        ReadOnly Property [Class](ByVal index As Integer) As IFeatureClass
        ReadOnly Property Classes As IEnumFeatureClass
    End Interface

    Public Interface IEnumFeatureClass
        Function [Next]() As IFeatureClass
        Sub Reset()
    End Interface

    ' ---- テーブル・フィーチャクラス ----
    Public Interface IClass
        ReadOnly Property Fields As IFields
        ReadOnly Property Indexes As IIndexes
        Function FindField(ByVal name As String) As Integer
        Sub AddField(ByVal field As IField)
        Sub AddIndex(ByVal index As IIndex)
        Sub DeleteIndex(ByVal index As IIndex)
    End Interface

    Public Interface ITable
        Inherits IClass
        Function GetRow(ByVal OID As Integer) As IRow
        Function CreateRowBuffer() As IRowBuffer
        Function Search(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As ICursor
        Function Update(ByVal queryFilter As IQueryFilter, ByVal recycling As Boolean) As ICursor
        Function Insert(ByVal useBuffering As Boolean) As ICursor
        Function RowCount(ByVal queryFilter As IQueryFilter) As Integer
    End Interface

    Public Interface IObjectClass
        Inherits IClass
        ReadOnly Property AliasName As String
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        ReadOnly Property ShapeType As esriGeometryType
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property FeatureType As esriFeatureType
        Function CreateFeature() As IFeature
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function CreateFeatureBuffer() As IFeatureBuffer
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        Function Update(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
        Function Insert(ByVal useBuffering As Boolean) As IFeatureCursor
        Function FeatureCount(ByVal queryFilter As IQueryFilter) As Integer
    End Interface

    Public Interface IClassSchemaEdit
        Sub AlterAliasName(ByVal name As String)
    End Interface

    Public Interface IRowBuffer
        ReadOnly Property Fields As IFields
        Property Value(ByVal index As Integer) As Object
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        ReadOnly Property OID As Integer
        ReadOnly Property Table As ITable
        Sub Store()
        Sub Delete()
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape As IGeometry
    End Interface

    Public Interface IFeature
        Inherits IRow
        Property Shape As IGeometry
        ReadOnly Property ShapeCopy As IGeometry
        ReadOnly Property Extent As IEnvelope
        ReadOnly Property [Class] As IObjectClass
    End Interface

    Public Interface IAnnotationFeature
        Property Annotation As Object
    End Interface

    Public Interface ICursor
        ReadOnly Property Fields As IFields
        Function FindField(ByVal name As String) As Integer
        Function NextRow() As IRow
        Function InsertRow(ByVal buffer As IRowBuffer) As Object
        Sub DeleteRow()
        Sub Flush()
    End Interface

    Public Interface IFeatureCursor
        ReadOnly Property Fields As IFields
        Function FindField(ByVal name As String) As Integer
        Function NextFeature() As IFeature
        Function InsertFeature(ByVal buffer As IFeatureBuffer) As Object
        Sub UpdateFeature(ByVal feature As IFeature)
        Sub DeleteFeature()
        Sub Flush()
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry As IGeometry
        Property GeometryField As String
        Property SpatialRel As esriSpatialRelEnum
        Property SearchOrder As esriSearchOrder
    End Interface

    Public Interface ITableSort
        Property Fields As String
        Property Table As ITable
        Property QueryFilter As IQueryFilter
        Property Ascending(ByVal field As String) As Boolean
        WriteOnly Property Ascending_2(ByVal field As String) As Boolean
        ReadOnly Property Rows As ICursor
        Sub Sort(ByVal trackCancel As ITrackCancel)
    End Interface

    Public Interface ITableSort2
        Inherits ITableSort
    End Interface

    ' ---- フィールド ----
    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
        ReadOnly Property Length As Integer
        ReadOnly Property Precision As Integer
        ReadOnly Property Scale As Integer
        ReadOnly Property IsNullable As Boolean
        ReadOnly Property Editable As Boolean
        ReadOnly Property Required As Boolean
        ReadOnly Property DefaultValue As Object
        ReadOnly Property GeometryDef As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Inherits IField
        Shadows Property Name As String
        Shadows Property AliasName As String
        Shadows Property Type As esriFieldType
        Shadows Property Length As Integer
        Shadows Property Precision As Integer
        Shadows Property Scale As Integer
        Shadows Property IsNullable As Boolean
        Shadows Property Editable As Boolean
        Shadows Property GeometryDef As IGeometryDef
        WriteOnly Property Name_2 As String
        WriteOnly Property AliasName_2 As String
        WriteOnly Property Type_2 As esriFieldType
        WriteOnly Property Length_2 As Integer
        WriteOnly Property Precision_2 As Integer
        WriteOnly Property Scale_2 As Integer
        WriteOnly Property IsNullable_2 As Boolean
        WriteOnly Property GeometryDef_2 As IGeometryDef
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
        Function FindField(ByVal name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Inherits IFields
        Shadows Property FieldCount As Integer
        Shadows Property Field(ByVal index As Integer) As IField
        Sub AddField(ByVal field As IField)
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType As esriGeometryType
        ReadOnly Property HasZ As Boolean
        ReadOnly Property HasM As Boolean
        ReadOnly Property SpatialReference As ISpatialReference
        ReadOnly Property GridCount As Integer
        ReadOnly Property GridSize(ByVal index As Integer) As Double
        ReadOnly Property AvgNumPoints As Integer
    End Interface

    Public Interface IGeometryDefEdit
        Inherits IGeometryDef
        Shadows Property GeometryType As esriGeometryType
        Shadows Property HasZ As Boolean
        Shadows Property HasM As Boolean
        Shadows Property SpatialReference As ISpatialReference
        Shadows Property GridCount As Integer
        Shadows Property GridSize(ByVal index As Integer) As Double
        WriteOnly Property GeometryType_2 As esriGeometryType
        WriteOnly Property HasZ_2 As Boolean
        WriteOnly Property HasM_2 As Boolean
        WriteOnly Property SpatialReference_2 As ISpatialReference
        WriteOnly Property GridCount_2 As Integer
        WriteOnly Property AvgNumPoints_2 As Integer
    End Interface

    Public Interface IIndex
        ReadOnly Property Name As String
        ReadOnly Property Fields As IFields
        ReadOnly Property IsUnique As Boolean
        ReadOnly Property IsAscending As Boolean
    End Interface

    Public Interface IIndexEdit
        Inherits IIndex
        Shadows Property Name As String
        Shadows Property Fields As IFields
        Shadows Property IsUnique As Boolean
        Shadows Property IsAscending As Boolean
        WriteOnly Property Name_2 As String
        WriteOnly Property Fields_2 As IFields
        WriteOnly Property IsUnique_2 As Boolean
        WriteOnly Property IsAscending_2 As Boolean
    End Interface

    Public Interface IIndexes
        ReadOnly Property Index(ByVal i As Integer) As IIndex
        Function FindIndexesByFieldName(ByVal fieldName As String) As IEnumIndex
    End Interface

    Public Interface IEnumIndex
        Function [Next]() As IIndex
        Sub Reset()
    End Interface

    Public Interface IObjectClassDescription
        ReadOnly Property RequiredFields As IFields
    End Interface

    Public Interface IFeatureClassDescription
        ReadOnly Property ShapeFieldName As String
        ReadOnly Property FeatureType As esriFeatureType
    End Interface

    Public Interface IFieldChecker
        Property ValidateWorkspace As IWorkspace
        Property InputWorkspace As IWorkspace
        Sub Validate(ByVal fields As IFields, <Out> ByRef [error] As IEnumFieldError, <Out> ByRef fixedFields As IFields)
    End Interface

    Public Interface IEnumFieldError
        Function [Next]() As Object
        Sub Reset()
    End Interface

    Public Interface IFeatureClassExtension
    End Interface

    ' ---- ラスタ・TIN ----
    Public Interface IPnt
        Property X As Double
        Property Y As Double
        Sub SetCoords(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface IRasterDataset
        ReadOnly Property CompleteName As String
        ReadOnly Property Format As String
    End Interface

    Public Interface IRasterDataset2
        Inherits IRasterDataset
        Function CreateFullRaster() As IRaster
    End Interface

    Public Interface IRasterDatasetEdit
        Sub ComputeStats(Optional ByVal skipFactor As Integer = 0)
    End Interface

    Public Interface IRaster
        Property ResampleMethod As rstResamplingTypes
        Function CreatePixelBlock(ByVal size As IPnt) As IPixelBlock
        Sub Read(ByVal tlc As IPnt, ByVal block As IPixelBlock)
    End Interface

    Public Interface IRasterEdit
        Sub Write(ByVal tlc As IPnt, ByVal block As IPixelBlock)
        Sub Refresh()
    End Interface

    Public Interface IRasterBand
    End Interface

    Public Interface IRasterBandCollection
        ReadOnly Property Count As Integer
        Function Item(ByVal index As Integer) As IRasterBand
    End Interface

    Public Interface IRawPixels
        Function CreatePixelBlock(ByVal size As IPnt) As IPixelBlock
        Sub Write(ByVal tlc As IPnt, ByVal block As IPixelBlock)
        Sub Read(ByVal tlc As IPnt, ByVal block As IPixelBlock)
    End Interface

    Public Interface IRasterProps
        Property Extent As IEnvelope
        Property Height As Integer
        Property Width As Integer
        Property NoDataValue As Object
        Property PixelType As rstPixelType
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IPixelBlock
        ReadOnly Property Width As Integer
        ReadOnly Property Height As Integer
    End Interface

    Public Interface IPixelBlock3
        Inherits IPixelBlock
        Property PixelData(ByVal plane As Integer) As Object
        WriteOnly Property PixelType(ByVal plane As Integer) As rstPixelType
        Sub Mask(ByVal noDataValue As Object)
    End Interface

    Public Interface IRasterDef
        Property Description As String
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IRasterStorageDef
        Property CellSize As IPnt
        Property Origin As IPnt
        Property CompressionType As esriRasterCompressionType
        Property PyramidLevel As Integer
    End Interface

    Public Interface IRasterPyramid
        Sub Create()
    End Interface

    Public Interface IRasterWorkspaceEx
        Function CreateRasterDataset(ByVal name As String, ByVal numBands As Integer, ByVal pixelType As rstPixelType, ByVal storageDef As IRasterStorageDef, ByVal keywords As String, ByVal rasterDef As IRasterDef, ByVal geometryDef As IGeometryDef) As IRasterDataset
        Function OpenRasterDataset(ByVal name As String) As IRasterDataset
        Sub DeleteRasterDataset(ByVal name As String)
    End Interface

    Public Interface ITin
        ReadOnly Property Extent As IEnvelope
    End Interface

    Public Interface ITinEdit
        Inherits ITin
        Sub InitNew(ByVal extent As IEnvelope)
        Sub SetSpatialReference(ByVal spatialReference As ISpatialReference)
        Sub AddShapeZ(ByVal shape As IGeometry, ByVal type As esriTinSurfaceType, ByVal tagValue As Integer, ByRef noDataValue As Object)
        Sub SaveAs(ByVal tinName As String, ByRef overwrite As Object)
    End Interface

    ' ---- データ要素 (ジオプロセシングの値) ----
    Public Interface IDEWorkspace
        Inherits IGPValue
        Property WorkspaceFactoryProgID As String
        Property ConnectionProperties As IPropertySet
        Property WorkspaceType As esriWorkspaceType
    End Interface

    ' ---- ジオプロセシングの値・型・ドメイン・メッセージ ----
    Public Interface IGPValue
        ReadOnly Property DataType As IGPDataType
        Function GetAsText() As String
        Function SetAsText(ByVal text As String) As IGPMessage
        Function IsEmpty() As Boolean
        Sub Empty()
    End Interface

    Public Interface IGPDataType
        ReadOnly Property Name As String
        ReadOnly Property DisplayName As String
        Function CreateValue(ByVal text As String) As IGPValue
        Function ValidateValue(ByVal value As IGPValue, ByVal domain As IGPDomain) As IGPMessage
        ReadOnly Property FullName As IName
    End Interface

    Public Interface IGPDomain
        Function ValidateValue(ByVal value As IGPValue) As IGPMessage
    End Interface

    Public Interface IGPMessage
        Property Type As esriGPMessageType
        Property Description As String
        Function IsError() As Boolean
        Function IsWarning() As Boolean
    End Interface

    Public Interface IGPMessages
        Inherits IGPMessage
        ReadOnly Property Count As Integer
        Sub InitializeMessages(ByVal count As Integer)
        Function GetMessage(ByVal index As Integer) As IGPMessage
        Sub Add(ByVal message As IGPMessage)
        Sub AddMessage(ByVal message As String)
        Sub AddWarning(ByVal message As String)
        Sub AddError(ByVal errorCode As Integer, ByVal message As String)
        Sub AddMessages(ByVal messages As IGPMessages)
        Sub ReplaceError(ByVal index As Integer, ByVal errorCode As Integer, ByVal message As String)
        Sub ReplaceWarning(ByVal index As Integer, ByVal message As String)
        Sub Replace(ByVal index As Integer, ByVal message As IGPMessage)
        Sub Remove(ByVal index As Integer)
        Sub Clear()
    End Interface

    Public Interface IGPName
        Property Name As String
        Property DisplayName As String
        Property Category As String
        Property Description As String
        Property Factory As Object
    End Interface

    Public Interface IEnumGPName
        Function [Next]() As IGPName
        Sub Reset()
    End Interface

    Public Interface IGPString
        Inherits IGPValue
        Property Value As String
    End Interface

    Public Interface IGPLong
        Inherits IGPValue
        Property Value As Integer
    End Interface

    Public Interface IGPBoolean
        Inherits IGPValue
        Property Value As Boolean
    End Interface

    Public Interface IGPCodedValueDomain
        Inherits IGPDomain
        ReadOnly Property CodeCount As Integer
        ReadOnly Property Value(ByVal index As Integer) As IGPValue
        ReadOnly Property Name(ByVal index As Integer) As String
        Sub AddStringCode(ByVal value As String, ByVal name As String)
        Sub Empty()
    End Interface

    Public Interface IGPCompositeDomain
        Inherits IGPDomain
        Sub AddDomain(ByVal domain As IGPDomain)
        Sub ReplaceDomain(ByVal index As Integer, ByVal domain As IGPDomain)
        ReadOnly Property Count As Integer
    End Interface

    Public Interface IGPFileDomain
        Inherits IGPDomain
        Sub AddType(ByVal type As String)
    End Interface

    Public Interface IGPFeatureClassDomain
        Inherits IGPDomain
        Sub AddType(ByVal type As esriGeometryType)
        Sub AddFeatureType(ByVal type As esriFeatureType)
    End Interface

    Public Interface IGPDatasetDomain
        Inherits IGPDomain
        Sub AddType(ByVal type As esriDatasetType)
    End Interface

    Public Interface IGPValueTable
        Inherits IGPValue
        ReadOnly Property RecordCount As Integer
        Overloads ReadOnly Property DataType(ByVal index As Integer) As IGPDataType
        ReadOnly Property Value(ByVal row As Integer, ByVal column As Integer) As IGPValue
        Sub AddDataType(ByVal dataType As IGPDataType)
        Sub AddRecord(ByVal values As IArray)
        Sub RemoveRecord(ByVal index As Integer)
        Sub SetValue(ByVal row As Integer, ByVal column As Integer, ByVal value As IGPValue)
        Function GetValue(ByVal row As Integer, ByVal column As Integer) As IGPValue
    End Interface

    Public Interface IGPValueTableType
        Inherits IGPDataType
        Sub AddDataType(ByVal dataType As IGPDataType, ByVal name As String, ByVal width As Integer, ByVal domain As IGPDomain)
    End Interface

    Public Interface IGPCoordinateSystem
        Inherits IGPValue
        Property SpatialReference As ISpatialReference
    End Interface

    Public Interface IGPExtent
        Inherits IGPValue
        Function GetExtent(<Out> ByRef extentType As esriGPExtentEnum) As IEnvelope
    End Interface

End Namespace
