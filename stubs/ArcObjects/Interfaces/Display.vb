' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Display のインターフェースと列挙型 (このプロジェクトのコードが呼ぶものだけ)
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.Display

    Public Enum esriMaskStyle
        esriMSNone = 0
        esriMSHalo = 1
    End Enum

    Public Enum esriLineCalloutStyle
        esriLCSBase = 0
    End Enum

    Public Enum esriTextHorizontalAlignment
        esriTHALeft = 0
        esriTHACenter = 1
        esriTHARight = 2
        esriTHAFull = 3
    End Enum

    Public Enum esriTextVerticalAlignment
        esriTVATop = 0
        esriTVACenter = 1
        esriTVABaseline = 2
        esriTVABottom = 3
    End Enum

    Public Interface IColor
    End Interface

    Public Interface IRgbColor
        Inherits IColor
        Property Red As Integer
        Property Green As Integer
        Property Blue As Integer
        Property UseWindowsDithering As Boolean
    End Interface

    Public Interface ISymbol
    End Interface

    Public Interface ITextSymbol
        Inherits ISymbol
        ''' <summary>
        ''' Font is typed Object in this stub, where ArcObjects types it as the stdole IFontDisp
        ''' font, so any object compiles against it here.
        ''' </summary>
        Property Font As Object
        Property Size As Double
        Property Color As IColor
        Property HorizontalAlignment As esriTextHorizontalAlignment
        Property VerticalAlignment As esriTextVerticalAlignment
        Property Text As String
    End Interface

    Public Interface IFormattedTextSymbol
        Inherits ITextSymbol
        Property Background As ITextBackground
        Property CharacterSpacing As Double
    End Interface

    Public Interface ICharacterOrientation
        Property CJKCharactersRotation As Boolean
    End Interface

    Public Interface IMask
        Property MaskStyle As esriMaskStyle
        Property MaskSize As Double
    End Interface

    Public Interface ITextBackground
    End Interface

    Public Interface ILineCallout
        Inherits ITextBackground
        Property Style As esriLineCalloutStyle
        Property AnchorPoint As IPoint
        Property LeaderTolerance As Double
        Property AccentBar As Object
        Property Border As Object
    End Interface

    Public Interface IStyleGallery
        ReadOnly Property Items(ByVal ClassName As String, ByVal styleSet As String, ByVal category As String) As IEnumStyleGalleryItem
    End Interface

    Public Interface IStyleGalleryStorage
        ReadOnly Property DefaultStylePath As String
        Sub AddFile(ByVal path As String)
    End Interface

    Public Interface IStyleGalleryItem
        Property Name As String
        Property Item As Object
        Property Category As String
    End Interface

    Public Interface IEnumStyleGalleryItem
        Function [Next]() As IStyleGalleryItem
        Sub Reset()
    End Interface

    Public Interface ISymbolCollection
        Function Add(ByVal symbol As ISymbol) As Object
    End Interface

    Public Interface ISymbolCollection2
        Inherits ISymbolCollection
        Property Symbol(ByVal id As Integer) As ISymbol
    End Interface

End Namespace
