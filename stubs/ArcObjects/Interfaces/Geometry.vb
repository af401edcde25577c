' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Geometry のインターフェースと列挙型 (このプロジェクトのコードが呼ぶものだけ)
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geometry

    ''' <summary>
    ''' Only some of the library's geometry types are named here, so a type the library does name,
    ''' such as a multipatch, would format as a bare number through this enum.
    ''' </summary>
    Public Enum esriGeometryType
        esriGeometryNull = 0
        esriGeometryPoint = 1
        esriGeometryMultipoint = 2
        esriGeometryPolyline = 3
        esriGeometryPolygon = 4
        esriGeometryEnvelope = 5
        esriGeometryPath = 6
        esriGeometryAny = 7
        esriGeometryBag = 17
        esriGeometryRing = 11
        esriGeometryLine = 13
        esriGeometryCircularArc = 14
    End Enum

    Public Enum esriSRGeoCSType
        esriSRGeoCS_Tokyo = 4301
        esriSRGeoCS_WGS1984 = 4326
    End Enum

    Public Enum esriSRGeoCS3Type
        esriSRGeoCS_JapanGeodeticDatum2000 = 4612
    End Enum

    Public Enum esriSRProjCSType
        esriSRProjCS_TokyoJapan_1 = 30161
        esriSRProjCS_WGS1984UTM_51N = 32651
    End Enum

    Public Enum esriSRProjCS2Type
        esriSRProjCS_Tokyo_UTM_zone_51N = 3092
    End Enum

    Public Enum esriSRProjCS4Type
        esriSRProjCS_JGD2000_Japan_Plane_I = 2443
    End Enum

    Public Enum esriSRVerticalCSType
        esriSRVertCS_None = 0
    End Enum

    Public Interface ISpatialReference
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
        Sub SetFalseOriginAndUnits(ByVal falseX As Double, ByVal falseY As Double, ByVal xyUnits As Double)
        Sub SetZFalseOriginAndUnits(ByVal falseZ As Double, ByVal zUnits As Double)
        Sub SetDomain(ByVal xMin As Double, ByVal xMax As Double, ByVal yMin As Double, ByVal yMax As Double)
        Sub SetZDomain(ByVal inZMin As Double, ByVal inZMax As Double)
    End Interface

    Public Interface ISpatialReference2
        Inherits ISpatialReference
    End Interface

    Public Interface ISpatialReference3
        Inherits ISpatialReference2
        Property VerticalCoordinateSystem As IVerticalCoordinateSystem
    End Interface

    Public Interface ISpatialReferenceResolution
        Sub ConstructFromHorizon()
        Sub SetDefaultXYResolution()
    End Interface

    Public Interface ISpatialReferenceTolerance
        Sub SetDefaultXYTolerance()
        Sub SetMinimumXYTolerance()
    End Interface

    Public Interface IProjectedCoordinateSystem
        Inherits ISpatialReference3
    End Interface

    Public Interface IGeographicCoordinateSystem
        Inherits ISpatialReference3
    End Interface

    Public Interface IUnknownCoordinateSystem
        Inherits ISpatialReference3
    End Interface

    Public Interface IVerticalCoordinateSystem
        ReadOnly Property Name As String
        ReadOnly Property FactoryCode As Integer
    End Interface

    Public Interface ISpatialReferenceFactory
        Function CreateProjectedCoordinateSystem(ByVal pcsType As Integer) As IProjectedCoordinateSystem
        Function CreateGeographicCoordinateSystem(ByVal gcsType As Integer) As IGeographicCoordinateSystem
    End Interface

    Public Interface ISpatialReferenceFactory2
        Inherits ISpatialReferenceFactory
    End Interface

    Public Interface ISpatialReferenceFactory3
        Inherits ISpatialReferenceFactory2
        Function CreateVerticalCoordinateSystem(ByVal vcsType As Integer) As IVerticalCoordinateSystem
    End Interface

    Public Interface ISpatialReferenceFactory4
        Inherits ISpatialReferenceFactory3
    End Interface

    Public Interface IGeometry
        ReadOnly Property GeometryType As esriGeometryType
        Property SpatialReference As ISpatialReference
        ReadOnly Property IsEmpty As Boolean
        ReadOnly Property Envelope As IEnvelope
    End Interface

    Public Interface IZAware
        Property ZAware As Boolean
    End Interface

    Public Interface IPoint
        Inherits IGeometry
        Property X As Double
        Property Y As Double
        Property Z As Double
        Property M As Double
        Property ID As Integer
        Sub PutCoords(ByVal X As Double, ByVal Y As Double)
    End Interface

    Public Interface IEnvelope
        Inherits IGeometry
        Property XMin As Double
        Property XMax As Double
        Property YMin As Double
        Property YMax As Double
        ReadOnly Property Width As Double
        ReadOnly Property Height As Double
        Sub PutCoords(ByVal XMin As Double, ByVal YMin As Double, ByVal XMax As Double, ByVal YMax As Double)
        Sub Expand(ByVal dx As Double, ByVal dy As Double, ByVal asRatio As Boolean)
    End Interface

    Public Interface ISegment
        Inherits IGeometry
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        ReadOnly Property Length As Double
    End Interface

    Public Interface ILine
        Inherits ISegment
        ReadOnly Property Angle As Double
        Sub PutCoords(ByVal from As IPoint, ByVal [to] As IPoint)
    End Interface

    Public Interface ICircularArc
        Inherits ISegment
        ReadOnly Property CenterPoint As IPoint
        ReadOnly Property Radius As Double
        ReadOnly Property IsCounterClockwise As Boolean
        ReadOnly Property CentralAngle As Double
        Sub PutCoords(ByVal centerPoint As IPoint, ByVal fromPoint As IPoint, ByVal toPoint As IPoint, ByVal arcOrientation As esriArcOrientation)
    End Interface

    Public Enum esriArcOrientation
        esriArcClockwise = 0
        esriArcCounterClockwise = 1
        esriArcMinor = 2
        esriArcMajor = 3
    End Enum

    Public Interface IConstructCircularArc
        Sub ConstructEndPointsRadius(ByVal fromPoint As IPoint, ByVal toPoint As IPoint, ByVal isCCW As Boolean, ByVal arcDistance As Double, ByVal isMinor As Boolean)
    End Interface

    ' C# の呼び出し側が ref 引数を省くので COM インターフェースとして宣言する
    <ComImport, Guid("5A3A7E21-1B6C-4F3D-9E0A-6D1B2C3A4F01"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IPointCollection
        ''' <summary>
        ''' The GUIDs on this interface, ISegmentCollection and IGeometryCollection are not the IIDs
        ''' the library registers, so casting a real ArcObjects COM object to them would throw
        ''' InvalidCastException, where the library's own interfaces would succeed.
        ''' </summary>
        ReadOnly Property PointCount As Integer
        ReadOnly Property Point(ByVal i As Integer) As IPoint
        Sub AddPoint(ByVal inPoint As IPoint, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    ' C# の呼び出し側が ref 引数を省くので COM インターフェースとして宣言する
    <ComImport, Guid("5A3A7E21-1B6C-4F3D-9E0A-6D1B2C3A4F02"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface ISegmentCollection
        ReadOnly Property SegmentCount As Integer
        ReadOnly Property Segment(ByVal i As Integer) As ISegment
        Sub AddSegment(ByVal inSegment As ISegment, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
    End Interface

    ' C# の呼び出し側が ref 引数を省くので COM インターフェースとして宣言する
    <ComImport, Guid("5A3A7E21-1B6C-4F3D-9E0A-6D1B2C3A4F03"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
    Public Interface IGeometryCollection
        ReadOnly Property GeometryCount As Integer
        ReadOnly Property Geometry(ByVal index As Integer) As IGeometry
        Sub AddGeometry(ByVal inGeometry As IGeometry, Optional ByRef before As Object = Nothing, Optional ByRef after As Object = Nothing)
        Sub AddGeometryCollection(ByVal newGeometries As IGeometryCollection)
    End Interface

    Public Interface ICurve
        Inherits IGeometry
        ReadOnly Property Length As Double
        Property FromPoint As IPoint
        Property ToPoint As IPoint
        ReadOnly Property IsClosed As Boolean
    End Interface

    Public Interface IPath
        Inherits ICurve
    End Interface

    Public Interface IRing
        Inherits IPath
        Sub Close()
    End Interface

    Public Interface IPolycurve
        Inherits ICurve
    End Interface

    Public Interface IPolyline
        Inherits IPolycurve
    End Interface

    Public Interface IPolygon
        Inherits IPolycurve
        Sub Close()
    End Interface

    Public Interface IPolygon4
        Inherits IPolygon
        ReadOnly Property ExteriorRingBag As IGeometryBag
        ReadOnly Property InteriorRingBag(ByVal exteriorRing As IRing) As IGeometryBag
        ReadOnly Property InteriorRingCount(ByVal exteriorRing As IRing) As Integer
    End Interface

    Public Interface IGeometryBag
        Inherits IGeometry
    End Interface

    Public Interface IMultipoint
        Inherits IGeometry
    End Interface

    Public Interface IArea
        ReadOnly Property Area As Double
    End Interface

    Public Interface ITopologicalOperator
        Sub Simplify()
    End Interface

    Public Interface ITopologicalOperator2
        Inherits ITopologicalOperator
        Property IsKnownSimple As Boolean
    End Interface

    Public Interface ITopologicalOperator3
        Inherits ITopologicalOperator2
    End Interface

    Public Interface ITopologicalOperator4
        Inherits ITopologicalOperator3
        Sub SimplifyAsFeature()
    End Interface

    Public Interface ITopologicalOperator5
        Inherits ITopologicalOperator4
    End Interface

    Public Interface ITopologicalOperator6
        Inherits ITopologicalOperator5
    End Interface

    Public Interface IProximityOperator
        Function ReturnDistance(ByVal other As IGeometry) As Double
    End Interface

    Public Interface ITransform2D
        Sub Rotate(ByVal origin As IPoint, ByVal rotationAngle As Double)
        Sub Move(ByVal dx As Double, ByVal dy As Double)
    End Interface

End Namespace
