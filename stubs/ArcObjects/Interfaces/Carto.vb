' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Carto のインターフェースと列挙型 (このプロジェクトのコードが呼ぶものだけ)
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display

Namespace ESRI.ArcGIS.Carto

    Public Enum esriLabelWhichFeatures
        esriAllFeatures = 0
        esriVisibleFeatures = 1
    End Enum

    Public Interface ILayer
        Property Name As String
        ReadOnly Property AreaOfInterest As IEnvelope
    End Interface

    Public Interface IFeatureLayer
        Inherits ILayer
        Property FeatureClass As IFeatureClass
    End Interface

    Public Interface IGroupLayer
        Inherits ILayer
        Sub Add(ByVal layer As ILayer)
    End Interface

    Public Interface ILayerFile
        Property Layer As ILayer
        Sub Open(ByVal path As String)
        Sub [New](ByVal path As String)
        Sub ReplaceContents(ByVal layer As ILayer)
        Sub Save()
        Sub SaveAs(ByVal path As String)
        Sub Close()
    End Interface

    Public Interface IElement
        Property Geometry As IGeometry
    End Interface

    Public Interface ITextElement
        Property Text As String
        Property Symbol As ITextSymbol
        Property ScaleText As Boolean
    End Interface

    Public Interface ISymbolCollectionElement
        Property Text As String
        Property Geometry As IGeometry
        Property FontName As String
        Property Bold As Boolean
        Property Italic As Boolean
        Property CharacterSpacing As Double
        Property Size As Double
        Property Color As IColor
        Property HorizontalAlignment As esriTextHorizontalAlignment
        Property VerticalAlignment As esriTextVerticalAlignment
        Property SymbolID As Integer
    End Interface

    Public Interface IGroupSymbolElement
        Property Color As IColor
        Property Size As Double
        Property SymbolID As Integer
        Property HorizontalAlignment As esriTextHorizontalAlignment
        Property VerticalAlignment As esriTextVerticalAlignment
    End Interface

    Public Interface IAnnotateLayerProperties
        Property FeatureLayer As IFeatureLayer
        Property DisplayAnnotation As Boolean
        Property LabelWhichFeatures As esriLabelWhichFeatures
        Property CreateUnplacedElements As Boolean
        Property UseOutput As Boolean
        Property FeatureLinked As Boolean
        Property GraphicsContainer As Object
        Property [Class] As String
    End Interface

    Public Interface IAnnotateLayerPropertiesCollection
        ReadOnly Property Count As Integer
        Sub Add(ByVal item As IAnnotateLayerProperties)
        Sub Clear()
    End Interface

    Public Interface ILabelEngineLayerProperties
        Property Symbol As ITextSymbol
    End Interface

    Public Interface ILabelEngineLayerProperties2
        Inherits ILabelEngineLayerProperties
    End Interface

    Public Interface IGraphicsLayerScale
        Property ReferenceScale As Double
        Property Units As esriUnits
    End Interface

    Public Interface IAnnotationLayer
        Inherits ILayer
    End Interface

    Public Interface IAnnotationLayerFactory
        ''' <summary>
        ''' overposter is typed Object in this stub, where ArcObjects declares it as
        ''' IOverposterProperties, so any object compiles against it here.
        ''' </summary>
        Function CreateAnnotationLayer(ByVal workspace As IFeatureWorkspace, ByVal featureDataset As IFeatureDataset, ByVal name As String, ByVal geometryDef As IGeometryDef, ByVal instanceCLSID As UID, ByVal annoProperties As IAnnotateLayerPropertiesCollection, ByVal referenceScale As IGraphicsLayerScale, ByVal symbolCollection As ISymbolCollection, ByVal featureLinked As Boolean, ByVal linkWithNewFeatures As Boolean, ByVal useSymbolTable As Boolean, ByVal autoCreate As Boolean, ByVal overposter As Object, ByVal configKeyword As String) As IAnnotationLayer
    End Interface

    Public Interface IAnnotationClassExtension
    End Interface

End Namespace
