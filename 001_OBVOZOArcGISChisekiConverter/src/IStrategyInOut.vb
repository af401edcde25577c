''' <summary>
''' Declares the storage kinds a conversion writes to or reads from, plus two contracts: importers
''' take input files and an output workspace, dataset, class and spatial reference, and exporters
''' take an input workspace, classes and an output file. Each does its work in Execute and has
''' Reset.
''' </summary>
Public Enum OutTypeEnum
    OUT_SHP
    OUT_GDB
    OUT_FGDB
    OUT_SDE
End Enum

Public Enum InTypeEnum
    IN_SHP
    IN_GDB
    IN_FGDB
    IN_SDE
End Enum

Friend Interface IStrategyImporter
    Property OutType() As OutTypeEnum
    Property InFile() As ArrayList
    Property OutWS() As String
    Property OutWSP() As ESRI.ArcGIS.esriSystem.IPropertySet
    Property OutDS() As String
    Property OutFC() As String
    Property OutPrj() As ESRI.ArcGIS.Geometry.ISpatialReference

    ''' <summary>
    ''' Write-only settings: implementations receive these, but callers cannot read them back
    ''' through the interface.
    ''' </summary>
    WriteOnly Property OverWrite() As Boolean
    WriteOnly Property Abort() As Boolean
    WriteOnly Property TrackCancel() As ESRI.ArcGIS.esriSystem.ITrackCancel

    Function Reset() As Boolean
    Function Execute() As Boolean
End Interface

Friend Interface IStrategyExporter
    Property InType() As InTypeEnum
    Property InWS() As String
    Property InWSP() As ESRI.ArcGIS.esriSystem.IPropertySet
    Property InFCs() As Hashtable
    Property OutFile() As String

    WriteOnly Property OverWrite() As Boolean
    WriteOnly Property Abort() As Boolean
    WriteOnly Property TrackCancel() As ESRI.ArcGIS.esriSystem.ITrackCancel

    Function Reset() As Boolean
    Function Execute() As Boolean
End Interface
