' Builds output tables and feature classes and fills them with rows and features. The target can
' be a shapefile folder, a personal geodatabase file or a geodatabase workspace the caller already
' holds, such as one from openSDEWorkspace. Each dataset is made in two stages: a create routine
' deletes any dataset of the same name and builds a fresh schema through a SetFields_* routine
' chosen by a three-letter type code. A matching fill routine then reopens that dataset by name,
' opens a buffered insert cursor and hands both to a per-type writer. The create stage must run
' first, because the fill routines open the dataset by name and raise if it is absent. The integer
' ShapeOrGDB selects the target, and two formatters pad numbers to fixed decimals while appending
' them to a comma-separated line.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem

Public Module mdlCommon
    ''' <summary>
    ''' Process-wide dictionary from a string key to a Point, shared by every caller of the module;
    ''' Dictionary.Add raises on a duplicate key while the indexer silently overwrites, so writers
    ''' must choose one deliberately.
    ''' </summary>
    Public gPNTField As New Dictionary(Of String, Point)

    ''' <summary>
    ''' Creates an empty standalone table named FileName in the shapefile workspace at OutputFolder,
    ''' replacing any table of that name, and returns it. The schema comes from the last three
    ''' characters of FilePath, upper-cased, so "C:\data\A01.atr" selects the ATR fields. blnNRec
    ''' switches ATR, COS, UND and LIN to their second field set, while MAP and POL always use it;
    ''' any other suffix adds no fields here.
    ''' </summary>
    Public Function CreateEachDBF(ByVal FileName As String, ByVal OutputFolder As String, ByVal FilePath As String, ByVal blnNRec As Boolean) As ITable
        Dim WorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFields As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pUID As UID

        WorkspaceFactory = New ShapefileWorkspaceFactory
        ' In a shapefile workspace each standalone table is stored as a dBASE file named FileName
        ' inside OutputFolder.
        pFeatureWorkspace = CType(WorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        pFields = New Fields
        pFieldsEdit = CType(pFields, IFieldsEdit)
        pUID = New UID
        ' CLSID of a plain geodatabase object, so rows of the new table are ordinary rows with no
        ' custom class behaviour.
        pUID.Value = "esriGeoDatabase.Object"

        Select Case UCase(Right(FilePath, 3))
            Case "HED"
                SetFields_HED(pFieldsEdit)

            Case "MAP"
                SetFields_MAP2(pFieldsEdit)
            Case "ATR"
                If blnNRec Then
                    SetFields_ATR2(pFieldsEdit)
                Else
                    SetFields_ATR(pFieldsEdit)
                End If
            Case "TXT"
                SetFields_TXT(pFieldsEdit)
            Case "COS"
                If blnNRec Then
                    SetFields_COS2(pFieldsEdit)
                Else
                    SetFields_COS(pFieldsEdit)
                End If
            Case "UND"
                If blnNRec Then
                    SetFields_UND2(pFieldsEdit)
                Else
                    SetFields_UND(pFieldsEdit)
                End If
            Case "LIN"
                If blnNRec Then
                    SetFields_LIN2(pFieldsEdit)
                Else
                    SetFields_LIN(pFieldsEdit)
                End If
            Case "POL"
                SetFields_POL2(pFieldsEdit)
        End Select

        ' Only the open may fail silently. A missing table leaves pTable Nothing, so the
        ' delete is skipped. Errors from the delete or CreateTable reach the caller.
        On Error Resume Next
        Dim pTable As ITable
        pTable = Nothing
        pTable = pFeatureWorkspace.OpenTable(FileName)
        On Error GoTo 0
        If Not pTable Is Nothing Then
            CType(pTable, IDataset).Delete()
        End If

        ' The trailing Nothing and "" give the table no extension class and the default
        ' configuration keyword.
        CreateEachDBF = pFeatureWorkspace.CreateTable(FileName, pFieldsEdit, pUID, Nothing, "")

        pFeatureWorkspace = Nothing
    End Function

    ''' <summary>
    ''' Same schema choice and replace-then-create sequence as CreateEachDBF, but for geodatabases.
    ''' ShapeOrGDB 1 opens OutputFolder through the Access factory, and 2 uses the caller's
    ''' GDBWorkspace. strExt is compared exactly, so it must already be upper case: "atr" matches no
    ''' case and adds no fields.
    ''' </summary>
    Public Function CreateEachTable(ByVal FileName As String, ByVal OutputFolder As String, ByVal strExt As String, ByVal blnNRec As Boolean _
                                    , ByVal ShapeOrGDB As Integer, ByRef GDBWorkspace As IWorkspace) As ITable
        Dim WorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace = Nothing
        Dim pFields As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pUID As UID

        ' Any other ShapeOrGDB, including 0, leaves pFeatureWorkspace Nothing. CreateTable below
        ' then raises an error to the caller.
        If ShapeOrGDB = 1 Then
            ' With the Access factory the path given is a personal geodatabase file rather than a
            ' plain folder.
            WorkspaceFactory = New AccessWorkspaceFactory
            pFeatureWorkspace = CType(WorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        ElseIf ShapeOrGDB = 2 Then
            pFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace)
        End If

        pFields = New Fields
        pFieldsEdit = CType(pFields, IFieldsEdit)
        pUID = New UID
        pUID.Value = "esriGeoDatabase.Object"

        Select Case strExt
            Case "HED"
                SetFields_HED(pFieldsEdit)
            Case "MAP"
                SetFields_MAP2(pFieldsEdit)
            Case "ATR"
                If blnNRec Then
                    SetFields_ATR2(pFieldsEdit)
                Else
                    SetFields_ATR(pFieldsEdit)
                End If
            Case "TXT"
                SetFields_TXT(pFieldsEdit)
            Case "COS"
                If blnNRec Then
                    SetFields_COS2(pFieldsEdit)
                Else
                    SetFields_COS(pFieldsEdit)
                End If
            Case "UND"
                If blnNRec Then
                    SetFields_UND2(pFieldsEdit)
                Else
                    SetFields_UND(pFieldsEdit)
                End If
            Case "LIN"
                If blnNRec Then
                    SetFields_LIN2(pFieldsEdit)
                Else
                    SetFields_LIN(pFieldsEdit)
                End If
            Case "POL"
                SetFields_POL2(pFieldsEdit)
        End Select

        ' As in CreateEachDBF, only the OpenTable lookup runs under Resume Next; a missing table
        ' leaves pTable Nothing, so nothing is deleted.
        On Error Resume Next
        Dim pDataset As IDataset
        Dim pTable As ITable
        pTable = Nothing
        pTable = pFeatureWorkspace.OpenTable(FileName)
        On Error GoTo 0
        If Not pTable Is Nothing Then
            pDataset = CType(pTable, IDataset)
            pDataset.Delete()
        End If

        CreateEachTable = pFeatureWorkspace.CreateTable(FileName, pFieldsEdit, pUID, Nothing, "")

        pFeatureWorkspace = Nothing
    End Function

    ''' <summary>
    ''' Connects to an ArcSDE geodatabase from six connection properties and returns the workspace.
    ''' Database defaults to an empty string and version to SDE.DEFAULT.
    ''' </summary>
    Public Function openSDEWorkspace(ByVal Server As String, ByVal Instance As String, ByVal User As String, ByVal Password As String, Optional ByVal Database As String = "", Optional ByVal version As String = "SDE.DEFAULT") As IWorkspace
        openSDEWorkspace = Nothing

        Dim psetSDE As IPropertySet = New PropertySet
        With psetSDE
            .SetProperty("SERVER", Server)
            .SetProperty("INSTANCE", Instance)
            .SetProperty("DATABASE", Database)
            .SetProperty("USER", User)
            .SetProperty("PASSWORD", Password)
            .SetProperty("VERSION", version)
        End With

        Dim pWorkspaceFactory As IWorkspaceFactory = New SdeWorkspaceFactory
        ' The second argument to Open is a window handle of 0. Connection errors propagate to the
        ' caller rather than leaving Nothing as the result.
        openSDEWorkspace = pWorkspaceFactory.Open(psetSDE, 0)
    End Function

    ''' <summary>
    ''' Fills a table in the shapefile folder, such as one made by CreateEachDBF. It opens FileName,
    ''' opens a buffered insert cursor and passes both to the dBASE_* writer chosen by the numeric
    ''' code i. The codes are 0 HED (with NumArea), 1 MAP, 3 POL, 4 ATR, 5 COS, 6 UND, 7 LIN and 9
    ''' TXT. For 4 to 6, blnNRec picks the second writer, and code 7 writes only when blnNRec is
    ''' True. Codes 2 and 8, and any other value, write nothing.
    ''' </summary>
    Public Sub CreatedBASEvalue(ByVal OutputFolder As String, ByVal FileName As String, ByVal i As Integer, ByVal NumArea As Integer, ByVal blnNRec As Boolean)
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pTable As ITable
        Dim pCursor As ICursor
        Dim pFeatureWorkspace As IFeatureWorkspace

        pWorkspaceFactory = New ShapefileWorkspaceFactory
        pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        pTable = pFeatureWorkspace.OpenTable(FileName)
        ' Insert(True) requests a buffered cursor, so inserted rows may be held in memory until
        ' the cursor is flushed.
        pCursor = pTable.Insert(True)

        ' CStr turns the integer into its text, so i = 4 matches Case "4"; negative or multi-digit
        ' values such as 10 match no case.
        Select Case CStr(i)
            Case "0"
                dBASE_HED(pTable, pCursor, NumArea)

            Case "1"
                dBASE_MAP2(pTable, pCursor)

            Case "3"
                dBASE_POL2(pTable, pCursor)

            Case "4"
                If Not blnNRec Then
                    dBASE_ATR(pTable, pCursor)
                Else
                    dBASE_ATR2(pTable, pCursor)
                End If

            Case "5"
                If Not blnNRec Then
                    dBASE_COS(pTable, pCursor)
                Else
                    dBASE_COS2(pTable, pCursor)
                End If

            Case "6"
                If Not blnNRec Then
                    dBASE_UND(pTable, pCursor)
                Else
                    dBASE_UND2(pTable, pCursor)
                End If

            Case "7"
                If blnNRec Then
                    dBASE_LIN2(pTable, pCursor)
                End If

            Case "9"
                dBASE_TXT(pTable, pCursor)
        End Select

        ' Releasing the COM cursor here frees the underlying ArcObjects cursor at once, rather
        ' than whenever the runtime wrapper happens to be collected.
        If Not pCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If
        pFeatureWorkspace = Nothing
    End Sub

    ''' <summary>
    ''' Geodatabase-aware counterpart of CreatedBASEvalue, keyed by the text type code instead of a
    ''' number. ShapeOrGDB 0 opens OutputFolder as a shapefile workspace, and any other value uses
    ''' GDBWorkspace. HED, ATR, COS, UND, LIN and TXT go to their _GDB writers, while MAP and POL
    ''' reuse dBASE_MAP2 and dBASE_POL2 for both targets. LIN writes only when blnNRec is True, and
    ''' unknown codes write nothing.
    ''' </summary>
    Public Sub CreateTableValue(ByVal OutputFolder As String, ByVal FileName As String, ByVal strType As String, ByVal NumAreas As Integer _
                                , ByVal blnNRec As Boolean, ByVal DSName As String, ByVal ShapeOrGDB As Integer, ByRef GDBWorkspace As IWorkspace)
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pTable As ITable
        Dim pCursor As ICursor

        If ShapeOrGDB = 0 Then
            pWorkspaceFactory = New ShapefileWorkspaceFactory
            pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        Else
            pFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace)
        End If
        pTable = pFeatureWorkspace.OpenTable(FileName)
        ' Buffered insert cursor handed to the writer; it is released below once the writer
        ' returns.
        pCursor = pTable.Insert(True)

        Select Case strType
            Case "HED"
                dBASE_HED_GDB(pTable, pCursor, NumAreas)
            Case "MAP"
                dBASE_MAP2(pTable, pCursor)
            Case "POL"
                dBASE_POL2(pTable, pCursor)
            Case "ATR"
                If Not blnNRec Then
                    dBASE_ATR_GDB(pTable, pCursor)
                Else
                    dBASE_ATR2_GDB(pTable, pCursor)
                End If
            Case "COS"
                If Not blnNRec Then
                    dBASE_COS_GDB(pTable, pCursor)
                Else
                    dBASE_COS2_GDB(pTable, pCursor)
                End If
            Case "UND"
                If Not blnNRec Then
                    dBASE_UND_GDB(pTable, pCursor)
                Else
                    dBASE_UND2_GDB(pTable, pCursor)
                End If
            Case "LIN"
                If blnNRec Then
                    dBASE_LIN2_GDB(pTable, pCursor)
                End If
            Case "TXT"
                dBASE_TXT_GDB(pTable, pCursor)
        End Select

        If Not pCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        If Not pCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        pFeatureWorkspace = Nothing
    End Sub

    ''' <summary>
    ''' Creates an empty feature class named FileName and returns it, replacing any class of that
    ''' name. strType chooses the geometry and fields: MAP is a polygon, PNT and TCP are points, LIN
    ''' is a polyline, and POL is a polygon when blnPOL is True or a polyline otherwise. Every case
    ''' uses the projected coordinate system derived from Sokuchi and CoordSys. With DSName empty
    ''' the class goes at the workspace root; otherwise it goes inside the named feature dataset.
    ''' </summary>
    Public Function CreateShapefile(ByVal blnPOL As Boolean, ByVal FileName As String, ByVal Folder As String, ByVal strType As String _
            , ByVal Sokuchi As Integer, ByVal CoordSys As Integer, ByVal DSName As String, ByVal ShapeOrGDB As Integer _
            , ByRef GDBWorkspace As IWorkspace) As IFeatureClass

        Dim pFeatureClass As IFeatureClass = Nothing
        Dim pFields As IFields
        Dim pFieldsEdit As IFieldsEdit
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim clsGDB As clsGDB
        Dim pProjectedCoordinateSystem As IProjectedCoordinateSystem
        Dim pCoordinateSystem As ISpatialReference
        Dim srFact As ISpatialReferenceFactory

        srFact = New SpatialReferenceEnvironment
        ' For example, Sokuchi 2 with CoordSys 9 gives 2451. An unsupported pair gives 0, which is
        ' passed to the factory unchanged.
        Dim CoordSysValue As Integer = GetProjectionValue(Sokuchi, CoordSys)
        pProjectedCoordinateSystem = srFact.CreateProjectedCoordinateSystem(CoordSysValue)
        pCoordinateSystem = pProjectedCoordinateSystem
        ' A false origin of -1,000,000 on both axes with 1000 units per map unit stores XY to
        ' 0.001 of a map unit. Coordinates below -1,000,000 on either axis fall outside the
        ' domain. Z uses the same origin and resolution.
        pCoordinateSystem.SetFalseOriginAndUnits(-1000000, -1000000, 1000)
        pCoordinateSystem.SetZFalseOriginAndUnits(-1000000, 1000)

        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim SHAPEFIELD As String = "Shape"

        pFeatureWorkspace = Nothing

        Dim varDS() As String
        Dim pEnumDatasetName As IEnumDatasetName
        Dim pDatasetName As IDatasetName
        Dim ifExist As Boolean
        Dim pFeatureDataset As IFeatureDataset

        ' ShapeOrGDB 0 uses Folder as a shapefile workspace, and any positive value uses the
        ' caller's GDBWorkspace.
        If ShapeOrGDB = 0 Then
            pWorkspaceFactory = New ShapefileWorkspaceFactory
            pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(Folder, 0), IFeatureWorkspace)
        ElseIf ShapeOrGDB > 0 Then
            pFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace)
        End If

        pFields = Nothing
        pFieldsEdit = Nothing
        clsGDB = New clsGDB

        Select Case strType
            Case "MAP" ' as poly
                pFields = clsGDB.CreateBasicFields(esriGeometryType.esriGeometryPolygon, False, False, pCoordinateSystem)
                Call SetFields_MAP(pFields)
            Case "PNT"
                pFields = clsGDB.CreateBasicFields(esriGeometryType.esriGeometryPoint, False, True, pCoordinateSystem)
                Call SetFields_PNT(pFields)
            Case "POL"
                If Not blnPOL Then
                    pFields = clsGDB.CreateBasicFields(esriGeometryType.esriGeometryPolyline, False, False, pCoordinateSystem)
                    Call SetFields_POL_LINE(pFields)
                Else
                    pFields = clsGDB.CreateBasicFields(esriGeometryType.esriGeometryPolygon, False, False, pCoordinateSystem)
                    Call SetFields_POL(pFields)
                End If
            Case "LIN"
                pFields = clsGDB.CreateBasicFields(esriGeometryType.esriGeometryPolyline, False, False, pCoordinateSystem)
                Call SetFields_LIN(pFields)
            Case "TCP"
                pFields = clsGDB.CreateBasicFields(esriGeometryType.esriGeometryPoint, False, True, pCoordinateSystem)
                Call SetFields_TCP(pFields)
        End Select

        ' Deleting an existing class first means a rerun overwrites earlier output; Nothing from
        ' OpenFeatureClass means there is nothing to delete.
        pFeatureClass = clsGDB.OpenFeatureClass(pFeatureWorkspace, FileName)
        If Not pFeatureClass Is Nothing Then
            clsGDB.DeleteFeatureClass(pFeatureWorkspace, pFeatureClass)
        End If

        ' Under Option Strict Off this assignment converts the IFields built above to IFieldsEdit
        ' at run time.
        pFieldsEdit = pFields

        If DSName = "" Then
            pFeatureClass = clsGDB.CreateFeatureClass(pFeatureWorkspace, Nothing, FileName, FileName, pFieldsEdit, Nothing)
        Else
            ' The dataset list is read from GDBWorkspace, so a non-empty DSName needs that
            ' argument set. Names may come back qualified, so only the part after the last dot is
            ' compared, ignoring case: for DSName "Parcels", a listed name "GIS.OWNER.PARCELS" has
            ' "PARCELS" as its last part and matches.
            pEnumDatasetName = GDBWorkspace.DatasetNames(esriDatasetType.esriDTFeatureDataset)
            pDatasetName = pEnumDatasetName.Next
            Do Until pDatasetName Is Nothing
                varDS = Split(pDatasetName.Name, ".")
                If UCase(varDS(UBound(varDS))) = UCase(DSName) Then
                    ifExist = True
                    Exit Do
                Else
                    ifExist = False
                End If
                pDatasetName = pEnumDatasetName.Next
            Loop

            ' ifExist stays False when no name matches or the workspace has no feature datasets.
            ' The dataset is then created with the same spatial reference as the new class.
            If ifExist = False Then
                If Not DSName = "" Then
                    pFeatureDataset = pFeatureWorkspace.CreateFeatureDataset(DSName, pCoordinateSystem)
                End If
            End If

            ' The dataset is opened by name whether it was found or just created, so the class is
            ' always placed inside it.
            pFeatureDataset = pFeatureWorkspace.OpenFeatureDataset(DSName)
            pFeatureClass = clsGDB.CreateFeatureClass(pFeatureWorkspace, pFeatureDataset, FileName, FileName, pFieldsEdit, Nothing)
        End If

        pFeatureWorkspace = Nothing
        Return pFeatureClass
    End Function

    ''' <summary>
    ''' Fills an existing polygon feature class named FileName with MAP or POL features. The class
    ''' is opened through a new FeatureLayer named after its alias, and a buffered insert cursor is
    ''' opened on it. ShapeOrGDB 0 uses the shapefile writers, and any other value uses the _GDB
    ''' writers on GDBWorkspace. Any other strType inserts nothing.
    ''' </summary>
    Public Sub CreatePolygonFeature(ByVal FileName As String, ByVal OutputFolder As String, ByVal strType As String _
                                    , ByVal DSName As String, ByVal ShapeOrGDB As Integer, ByRef GDBWorkspace As IWorkspace)
        Dim pWorkspaceFactory As IWorkspaceFactory

        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor

        If ShapeOrGDB = 0 Then
            pWorkspaceFactory = New ShapefileWorkspaceFactory
            pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        Else
            pFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace)
        End If
        pFeatureLayer = New FeatureLayer
        ' The class is read back through a layer that takes its name from the class alias; only
        ' the class itself is used afterwards.
        pFeatureLayer.FeatureClass = pFeatureWorkspace.OpenFeatureClass(FileName)
        pFeatureLayer.Name = pFeatureLayer.FeatureClass.AliasName
        pFeatureClass = pFeatureLayer.FeatureClass
        ' The writer receives both the class and this buffered cursor, and the cursor is released
        ' after the writer returns.
        pFeatureCursor = pFeatureClass.Insert(True)

        Select Case strType
            Case "MAP"
                If ShapeOrGDB = 0 Then
                    PolygonFeature_MAP(pFeatureClass, pFeatureCursor)
                Else
                    PolygonFeature_MAP_GDB(pFeatureClass, pFeatureCursor)
                End If
            Case "POL"
                If ShapeOrGDB = 0 Then
                    PolygonFeature_POL(pFeatureClass, pFeatureCursor)
                Else
                    PolygonFeature_POL_GDB(pFeatureClass, pFeatureCursor)
                End If
        End Select

        If Not pFeatureCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(pFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        pWorkspaceFactory = Nothing
    End Sub

    ''' <summary>
    ''' Same open-layer-and-insert sequence as CreatePolygonFeature, for polyline classes. LIN picks
    ''' the shapefile or _GDB writer by ShapeOrGDB, while POL always goes to LineFeature_POL
    ''' whatever the target.
    ''' </summary>
    Public Sub CreateLineFeature(ByVal ShapeName As String, ByVal OutputFolder As String, ByVal strType As String _
                                 , ByVal ShapeOrGDB As Integer, ByRef GDBWorkspace As IWorkspace)
        Dim pWorkspaceFactory As IWorkspaceFactory

        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor

        If ShapeOrGDB = 0 Then
            pWorkspaceFactory = New ShapefileWorkspaceFactory
            pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        Else
            pFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace)
        End If
        pFeatureLayer = New FeatureLayer
        pFeatureLayer.FeatureClass = pFeatureWorkspace.OpenFeatureClass(ShapeName)
        pFeatureLayer.Name = pFeatureLayer.FeatureClass.AliasName
        pFeatureClass = pFeatureLayer.FeatureClass
        pFeatureCursor = pFeatureClass.Insert(True)

        Select Case strType
            Case "POL"
                LineFeature_POL(pFeatureClass, pFeatureCursor)
            Case "LIN"
                If ShapeOrGDB = 0 Then
                    LineFeature_LIN(pFeatureClass, pFeatureCursor)
                Else
                    LineFeature_LIN_GDB(pFeatureClass, pFeatureCursor)
                End If
        End Select

        If Not pFeatureCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(pFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        pFeatureWorkspace = Nothing
    End Sub

    ''' <summary>
    ''' Maps a Sokuchi and CoordSys pair to the integer code that CreateShapefile passes to
    ''' CreateProjectedCoordinateSystem. CoordSys must be 1 to 17. Sokuchi 1 returns 30160 +
    ''' CoordSys, so CoordSys 5 gives 30165, and Sokuchi 2 returns 2442 + CoordSys, so CoordSys 5
    ''' gives 2447.
    ''' </summary>
    Public Function GetProjectionValue(ByVal Sokuchi As Integer, ByVal CoordSys As Integer) As Integer
        ' Starting at 0 makes 0 the result for any other Sokuchi or for CoordSys outside 1 to 17.
        GetProjectionValue = 0
        Select Case CoordSys
            Case 1
                If Sokuchi = 1 Then
                    GetProjectionValue = 30161
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2443
                End If
            Case 2
                If Sokuchi = 1 Then
                    GetProjectionValue = 30162
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2444
                End If
            Case 3
                If Sokuchi = 1 Then
                    GetProjectionValue = 30163
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2445
                End If
            Case 4
                If Sokuchi = 1 Then
                    GetProjectionValue = 30164
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2446
                End If
            Case 5
                If Sokuchi = 1 Then
                    GetProjectionValue = 30165
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2447
                End If
            Case 6
                If Sokuchi = 1 Then
                    GetProjectionValue = 30166
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2448
                End If
            Case 7
                If Sokuchi = 1 Then
                    GetProjectionValue = 30167
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2449
                End If
            Case 8
                If Sokuchi = 1 Then
                    GetProjectionValue = 30168
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2450
                End If
            Case 9
                If Sokuchi = 1 Then
                    GetProjectionValue = 30169
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2451
                End If
            Case 10
                If Sokuchi = 1 Then
                    GetProjectionValue = 30170
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2452
                End If
            Case 11
                If Sokuchi = 1 Then
                    GetProjectionValue = 30171
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2453
                End If
            Case 12
                If Sokuchi = 1 Then
                    GetProjectionValue = 30172
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2454
                End If
            Case 13
                If Sokuchi = 1 Then
                    GetProjectionValue = 30173
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2455
                End If
            Case 14
                If Sokuchi = 1 Then
                    GetProjectionValue = 30174
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2456
                End If
            Case 15
                If Sokuchi = 1 Then
                    GetProjectionValue = 30175
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2457
                End If
            Case 16
                If Sokuchi = 1 Then
                    GetProjectionValue = 30176
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2458
                End If
            Case 17
                If Sokuchi = 1 Then
                    GetProjectionValue = 30177
                ElseIf Sokuchi = 2 Then
                    GetProjectionValue = 2459
                End If
        End Select
    End Function

    ''' <summary>
    ''' Point counterpart of CreatePolygonFeature for PNT and TCP classes. GDBWorkspace is already
    ''' typed IFeatureWorkspace here, so it is assigned without a cast, whereas the other routines
    ''' take an IWorkspace.
    ''' </summary>
    Public Sub CreatePointFeature(ByVal ShapeName As String, ByVal OutputFolder As String, ByVal strType As String _
                                  , ByVal DSName As String, ByVal ShapeOrGDB As Integer, ByRef GDBWorkspace As IFeatureWorkspace)
        Dim pWorkspaceFactory As IWorkspaceFactory
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pFeatureLayer As IFeatureLayer
        Dim pFeatureClass As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor

        If ShapeOrGDB = 0 Then
            pWorkspaceFactory = New ShapefileWorkspaceFactory
            pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(OutputFolder, 0), IFeatureWorkspace)
        Else
            pFeatureWorkspace = GDBWorkspace
        End If
        pFeatureLayer = New FeatureLayer
        pFeatureLayer.FeatureClass = pFeatureWorkspace.OpenFeatureClass(ShapeName)
        pFeatureLayer.Name = pFeatureLayer.FeatureClass.AliasName
        pFeatureClass = pFeatureLayer.FeatureClass
        pFeatureCursor = pFeatureClass.Insert(True)

        Select Case strType
            Case "PNT"
                If ShapeOrGDB = 0 Then
                    PointFeature_PNT(pFeatureClass, pFeatureCursor)
                Else
                    PointFeature_PNT_GDB(pFeatureClass, pFeatureCursor)
                End If
            Case "TCP"
                If ShapeOrGDB = 0 Then
                    PointFeature_TCP(pFeatureClass, pFeatureCursor)
                Else
                    PointFeature_TCP_GDB(pFeatureClass, pFeatureCursor)
                End If
        End Select

        If Not pFeatureCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(pFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureCursor)
            pFeatureCursor = Nothing
        End If
        pFeatureWorkspace = Nothing
    End Sub

    ''' <summary>
    ''' A corner coordinate as a number: an empty text or a Null field gives 0.
    ''' </summary>
    Public Function CornerValue(ByVal objValue As Object) As Double
        ' OrElse short-circuits, so CStr never sees a DBNull. For example, "12.5" gives 12.5,
        ' while text that is not numeric makes CDbl raise.
        Return If(IsDBNull(objValue) OrElse CStr(objValue) = "", 0, CDbl(objValue))
    End Function

    ''' <summary>
    ''' Appends strPoint to strLine with exactly three decimals and a trailing comma, trimming
    ''' spaces from the joined text. A value that does not already end in a dot and three digits is
    ''' first rounded to three places, then short fractions are padded. So "12.5" becomes "12.500",
    ''' "12.34" becomes "12.340", "12" becomes "12.000", and "1.23456" rounds to "1.235". A value
    ''' that rounds to zero is appended as "0" with no padding.
    ''' </summary>
    Public Sub AddScaleForCoords(ByVal strPoint As String, ByRef strLine As String)
        Dim vTrim As String
        ' Like treats # as a single digit, so ".###" matches only a dot followed by exactly three
        ' final digits. Any other text goes through CDbl, which raises if it is not numeric.
        If Not Right(strPoint, 4) Like ".###" Then
            strPoint = CStr(Math.Round(CDbl(strPoint), 3))
        End If

        If Right(strPoint, 3) Like "#.#" Then
            vTrim = strPoint & "00"
            strLine = Trim(strLine & vTrim)
            strLine = strLine & ","
        ElseIf Right(strPoint, 3) Like ".##" Then
            vTrim = strPoint & "0"
            strLine = Trim(strLine & vTrim)
            strLine = strLine & ","
        ElseIf Not strPoint Like "*.*" Then
            If Not Val(strPoint) = 0 Then
                vTrim = strPoint & ".000"
                strLine = Trim(strLine & vTrim)
                strLine = strLine & ","
            Else
                vTrim = Trim(strLine & strPoint)
                strLine = vTrim & ","
            End If
        Else
            vTrim = Trim(strLine & strPoint)
            strLine = vTrim & ","
        End If
    End Sub

    ''' <summary>
    ''' Appends field j of pRow to strLine as text with a trailing comma, padding to two decimals.
    ''' 6.2 becomes "6.20", 6 becomes "6.00" and 0 stays "0". Values with two or more decimals, such
    ''' as 6.257, pass unchanged because nothing is rounded. The text comes from CStr, so a DBNull
    ''' field raises.
    ''' </summary>
    Public Sub AddScaleForArea(ByVal pRow As IRow, ByVal j As Integer, ByRef strLine As String)
        Dim vTrim As String

        If Right(CStr(pRow.Value(j)), 3) Like "#.#" Then '6.2.0 1000> "6.2"
            vTrim = CStr(pRow.Value(j)) & "0"
            strLine = Trim(strLine & vTrim)
            strLine = strLine & ","
        Else
            If Not CStr(pRow.Value(j)) Like "*.*" Then '6.2.0 1000> "6"
                ' The comparison is on text, so only the exact string "0" skips the ".00" padding.
                If CStr(pRow.Value(j)) <> "0" Then
                    vTrim = CStr(pRow.Value(j)) & ".00"
                    strLine = Trim(strLine & vTrim)
                    strLine = strLine & ","
                Else
                    vTrim = Trim(strLine & CStr(pRow.Value(j)))
                    strLine = vTrim & ","
                End If
            Else
                vTrim = Trim(strLine & CStr(pRow.Value(j)))
                strLine = vTrim & ","
            End If
        End If
    End Sub
End Module
