' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.esriSystem のインターフェースと列挙型 (このプロジェクトのコードが呼ぶものだけ)
Namespace ESRI.ArcGIS.esriSystem

    Public Enum esriUnits
        esriUnknownUnits = 0
        esriMeters = 9
    End Enum

    Public Interface IArray
        ReadOnly Property Count As Integer
        ReadOnly Property Element(ByVal index As Integer) As Object
        Sub Add(ByVal unk As Object)
        Sub Remove(ByVal index As Integer)
    End Interface

    Public Interface IPropertySet
        ReadOnly Property Count As Integer
        Function GetProperty(ByVal name As String) As Object
        Sub SetProperty(ByVal name As String, ByVal value As Object)
    End Interface

    ' コードが New UID と書くのでクラスにする (UIDClass はこれを継ぐ)
    Public Class UID
        ''' <summary>
        ''' Value here stores any object unchecked, while the library's UID expects a GUID or ProgID
        ''' string.
        ''' </summary>
        Public Property Value As Object
    End Class

    Public Interface IName
        Function Open() As Object
    End Interface

    Public Interface IClone
        Function Clone() As IClone
    End Interface

    Public Interface IStream
    End Interface

    Public Interface IPersistStream
        Sub Load(ByVal pstm As IStream)
        Sub Save(ByVal pstm As IStream, ByVal fClearDirty As Integer)
    End Interface

    Public Interface IMemoryBlobStream
        Inherits IStream
    End Interface

    Public Interface IMemoryBlobStreamVariant
        Sub ExportToVariant(<System.Runtime.InteropServices.Out> ByRef value As Object)
        Sub ImportFromVariant(ByVal value As Object)
    End Interface

    Public Interface IStepProgressor
        Property MinRange As Integer
        Property MaxRange As Integer
        Property StepValue As Integer
        Property Position As Integer
        Property Message As String
        Sub Show()
        ''' <summary>
        ''' Step returns an Integer here, whereas the library's IStepProgressor.Step returns
        ''' nothing.
        ''' </summary>
        Function [Step]() As Integer
    End Interface

    Public Interface ITrackCancel
        Property Progressor As IStepProgressor
        Property CancelOnClick As Boolean
        Property CancelOnKeyPress As Boolean
        Function [Continue]() As Boolean
        Sub Cancel()
        Sub Reset()
    End Interface

    Public Interface IEnumBSTR
        Function [Next]() As String
        Sub Reset()
    End Interface

    Public Interface IZipArchive
        Sub OpenArchive(ByVal archiveName As String)
        Function GetFileNames() As IEnumBSTR
        Sub ExtractFile(ByVal fileName As String, ByVal outputFileName As String)
    End Interface

End Namespace
