' Wraps ArcObjects geodatabase calls in small helpers that open, create or find workspaces
' (personal and file geodatabases, SDE connections and TIN folders) and then open, create or
' delete feature datasets, feature classes, annotation classes, tables, rasters and TINs inside
' them. Workspaces come out of the Open, Find and Create functions as IWorkspace2 and go into the
' dataset functions, which cast them to whatever interface each call needs. The Find helpers try
' to open first and create only when opening gives Nothing. Most Create helpers likewise return an
' existing item of the same name unchanged. Open helpers turn errors into Nothing, while the SDE,
' create and delete helpers rethrow, and the field, index and spatial-reference utilities build
' the IFields and ISpatialReference values that the create calls take.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO
Imports System.Runtime.Remoting.Metadata.W3cXsd2001

Class clsGDB

    '===============================================================================
    'Structure, Enumerator
    '===============================================================================
    Public Structure SDEPrms
        ''' <summary>
        ''' OpenSDE copies these connection values one for one into an IPropertySet, each under a
        ''' key equal to the member name; a member left unset is a Nothing String and is passed that
        ''' way.
        ''' </summary>
        Dim SERVER As String
        Dim INSTANCE As String
        Dim DATABASE As String
        Dim USER As String
        Dim PASSWORD As String
        Dim VERSION As String
    End Structure
    ''' <summary>
    ''' Creation settings read only by CreateRaster: band count and pixel type go to
    ''' CreateRasterDataset, while origin and cell size go to the raster storage definition.
    ''' </summary>
    Public Structure RasterPrms
        Dim intBands As Integer
        Dim enmPixelType As rstPixelType
        Dim dblOriginX As Double
        Dim dblOriginY As Double
        Dim dblCellSizeX As Double
        Dim dblCellSizeY As Double
    End Structure

    '===============================================================================
    'Global Variable
    '===============================================================================
    Dim m_pSFilter As ISpatialFilter = New SpatialFilter
    Dim m_pQFilter As IQueryFilter = New QueryFilter

    '===============================================================================
    'Geodatabase
    '===============================================================================
    Function OpenGDB(strGdbPath As String, strGdbName As String) As IWorkspace2
        ' Builds "<path>\<name>" and opens it with the Access (personal geodatabase) workspace
        ' factory, which is created from its type through Activator. A COM failure gives Nothing,
        ' and FindGDB relies on that to decide whether to create; other exception types are not
        ' caught and reach the caller.
        Try
            Dim strFullPath As String

            ' The folder and name are joined with a single backslash, so strGdbPath is expected
            ' without a trailing backslash; with one, the path contains a doubled separator.
            strFullPath = strGdbPath & "\" & strGdbName

            Dim t As Type
            Dim pWSF As IWorkspaceFactory
            Dim pWS As IWorkspace
            Dim pWS2 As IWorkspace2

            t = GetType(AccessWorkspaceFactoryClass)
            pWSF = System.Activator.CreateInstance(t)
            pWS = pWSF.OpenFromFile(strFullPath, 0)
            ' DirectCast throws InvalidCastException if the workspace lacks IWorkspace2; that
            ' exception is not a COMException, so it escapes this function.
            pWS2 = DirectCast(pWS, IWorkspace2)

            'Return
            Return pWS2
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Open-or-create for personal geodatabases: an existing one is returned as it is, otherwise
    ''' CreateGDB makes it. Nothing comes back only when opening fails with a COM error and
    ''' CreateGDB also declines, for example because a file already sits at the path but could not
    ''' be opened. Errors thrown by CreateGDB propagate.
    ''' </summary>
    Function FindGDB(strGdbPath As String, strGdbName As String) As IWorkspace2
        Try
            Dim pWS2 As IWorkspace2

            pWS2 = OpenGDB(strGdbPath, strGdbName)

            If pWS2 Is Nothing Then
                pWS2 = CreateGDB(strGdbPath, strGdbName)
                If pWS2 Is Nothing Then
                    Return Nothing
                End If
            End If

            Return pWS2

        Catch ex As Exception
            Throw
        End Try
    End Function
    Function CreateGDB(strGdbPath As String, strGdbName As String) As IWorkspace2
        Try
            Dim strFullPath As String

            strFullPath = strGdbPath & "\" & strGdbName

            ' Returns Nothing instead of overwriting an existing file; through FindGDB this is the
            ' case where the file exists but could not be opened.
            If File.Exists(strFullPath) Then
                Return Nothing
            End If

            Dim t As Type
            Dim pWSF As IWorkspaceFactory
            Dim pWSN As IWorkspaceName
            Dim pN As IName
            Dim pWS As IWorkspace2

            t = GetType(AccessWorkspaceFactoryClass)
            pWSF = System.Activator.CreateInstance(t)
            ' Create takes the folder and the name separately and returns only a workspace name,
            ' so the workspace is opened from that name through IName.Open below. Nothing is
            ' passed as connection properties and 0 as the window handle.
            pWSN = pWSF.Create(strGdbPath, strGdbName, Nothing, 0)

            pN = pWSN
            pWS = DirectCast(pN.Open(), IWorkspace2)

            Return pWS
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same flow as OpenGDB but with the file geodatabase factory; COM failures become Nothing for
    ''' FindFGDB.
    ''' </summary>
    Function OpenFGDB(strGdbPath As String, strGdbName As String) As IWorkspace2
        Try
            Dim strFullPath As String

            strFullPath = strGdbPath & "\" & strGdbName

            Dim t As Type
            Dim pWSF As IWorkspaceFactory
            Dim pWS As IWorkspace
            Dim pWS2 As IWorkspace2

            t = GetType(FileGDBWorkspaceFactoryClass)
            pWSF = System.Activator.CreateInstance(t)
            pWS = pWSF.OpenFromFile(strFullPath, 0)
            pWS2 = DirectCast(pWS, IWorkspace2)

            'Return
            Return pWS2
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' File geodatabase counterpart of FindGDB: it returns Nothing only when opening fails and
    ''' CreateFGDB declines.
    ''' </summary>
    Function FindFGDB(strGdbPath As String, strGdbName As String) As IWorkspace2
        Try
            Dim pWS2 As IWorkspace2

            pWS2 = OpenFGDB(strGdbPath, strGdbName)

            If pWS2 Is Nothing Then
                pWS2 = CreateFGDB(strGdbPath, strGdbName)
                If pWS2 Is Nothing Then
                    Return Nothing
                End If
            End If

            Return pWS2

        Catch ex As Exception
            Throw
        End Try
    End Function
    Function CreateFGDB(strGdbPath As String, strGdbName As String) As IWorkspace2
        Try
            Dim strFullPath As String

            strFullPath = strGdbPath & "\" & strGdbName

            ' File.Exists is false for directories, so this guard returns Nothing only when a
            ' plain file occupies the target path; an existing folder at that path goes on to the
            ' factory's Create call.
            If File.Exists(strFullPath) Then
                Return Nothing
            End If

            Dim t As Type
            Dim pWSF As IWorkspaceFactory
            Dim pWSN As IWorkspaceName
            Dim pN As IName
            Dim pWS As IWorkspace2

            t = GetType(FileGDBWorkspaceFactoryClass)
            pWSF = System.Activator.CreateInstance(t)
            pWSN = pWSF.Create(strGdbPath, strGdbName, Nothing, 0)

            pN = pWSN
            pWS = DirectCast(pN.Open(), IWorkspace2)

            Return pWS
        Catch ex As Exception
            Throw
        End Try
    End Function

    '===============================================================================
    'SDE / Workspace
    '===============================================================================
    Function OpenSDE(pPrms As SDEPrms) As IWorkspace2
        ' Copies each SDEPrms member into a property set and delegates to the IPropertySet
        ' overload, so both routes share one factory call. Unlike the geodatabase open helpers,
        ' connection failures are rethrown rather than turned into Nothing.
        Try

            Dim pProps As IPropertySet

            pProps = New PropertySet
            pProps.SetProperty("SERVER", pPrms.SERVER)
            pProps.SetProperty("INSTANCE", pPrms.INSTANCE)
            pProps.SetProperty("DATABASE", pPrms.DATABASE)
            pProps.SetProperty("USER", pPrms.USER)
            pProps.SetProperty("PASSWORD", pPrms.PASSWORD)
            pProps.SetProperty("VERSION", pPrms.VERSION)

            ' pProps is declared as IPropertySet, so overload resolution picks
            ' OpenSDE(IPropertySet) here and not the connection-file overload.
            Return OpenSDE(pProps)

        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens an SDE workspace straight from connection properties. The keys must be ones the SDE
    ''' factory accepts, such as the six that OpenSDE(SDEPrms) sets.
    ''' </summary>
    Function OpenSDE(pSDEProperty As IPropertySet) As IWorkspace2
        Try
            Dim t As Type
            Dim pWSF As IWorkspaceFactory
            Dim pWS2 As IWorkspace2

            t = GetType(SdeWorkspaceFactoryClass)
            pWSF = Activator.CreateInstance(t)
            pWS2 = DirectCast(pWSF.Open(pSDEProperty, 0), IWorkspace2)

            Return pWS2
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Opens from the path of a saved connection file with OpenFromFile; any failure propagates to
    ''' the caller.
    ''' </summary>
    Function OpenSDE(strConFile As String) As IWorkspace2
        Try
            Dim t As Type
            Dim pWSF As IWorkspaceFactory
            Dim pWS2 As IWorkspace2

            t = GetType(SdeWorkspaceFactoryClass)
            pWSF = Activator.CreateInstance(t)
            pWS2 = DirectCast(pWSF.OpenFromFile(strConFile, 0), IWorkspace2)

            Return pWS2
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' OpenSDE rethrows on failure, so this Nothing check matters only if the factory itself
    ''' returns Nothing; SDE has no create fallback, unlike FindGDB and FindFGDB.
    ''' </summary>
    Function FindSDE(strConFile As String) As IWorkspace2
        Try
            Dim pWs As IWorkspace2 = OpenSDE(strConFile)

            If pWs Is Nothing Then
                Return Nothing
            End If

            Return pWs

        Catch ex As Exception
            Throw
        End Try
    End Function

    Function FindSDE(pProps As ESRI.ArcGIS.esriSystem.IPropertySet) As IWorkspace2
        Try
            Dim pWs As IWorkspace2 = OpenSDE(pProps)

            If pWs Is Nothing Then
                Return Nothing
            End If

            Return pWs
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Stops the current edit operation and then the edit session with edits saved
    ''' (StopEditing(True)), in that order, so the operation ends before the session it belongs to.
    ''' A Nothing workspace skips both calls and still returns True. The workspace stays open and is
    ''' not released here.
    ''' </summary>
    Function CloseWorkspace(pWs As IWorkspace2) As Boolean
        Try
            If Not pWs Is Nothing Then
                Dim pWsEdit As IWorkspaceEdit = DirectCast(pWs, IWorkspaceEdit)
                'add 20/02/09
                '    For improvement edit operation stop and edit stop at once.
                'End add
                pWsEdit.StopEditOperation()
                pWsEdit.StopEditing(True)
            End If

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    '===============================================================================
    'Feature Dataset
    '===============================================================================
    Function OpenFeatureDataset(pWS As IWorkspace2, strDataset As String) As IFeatureDataset
        ' Returns the named feature dataset, or Nothing when the workspace is Nothing or the open
        ' fails for any reason, so a Nothing result does not tell a missing dataset apart from
        ' other errors.
        Try
            Dim pFD As IFeatureDataset = Nothing
            ' CType of Nothing gives Nothing without an error, so the null check below is still
            ' reached for a Nothing workspace.
            Dim pFWS As IFeatureWorkspace = CType(pWS, IFeatureWorkspace)

            If pWS Is Nothing Then
                Return Nothing
            End If

            pFD = pFWS.OpenFeatureDataset(strDataset)

            Return pFD
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Creates the dataset with the given spatial reference. It does not look for an existing
    ''' dataset first, and any error from CreateFeatureDataset is rethrown.
    ''' </summary>
    Function CreateFeatureDataset(pWS As IWorkspace2, strDataset As String, pSpatRef As ISpatialReference) As IFeatureDataset
        Try
            Dim pFD As IFeatureDataset
            Dim pFWS As IFeatureWorkspace = CType(pWS, IFeatureWorkspace)

            If pWS Is Nothing Then
                Return Nothing
            End If

            pFD = pFWS.CreateFeatureDataset(strDataset, pSpatRef)

            Return pFD
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    '===============================================================================
    'Feature Class
    '===============================================================================
    Function OpenFeatureClass(pWS As IWorkspace2, strName As String) As IFeatureClass
        ' Any failure, whether a Nothing workspace, an unknown name or a workspace without
        ' IFeatureWorkspace, gives Nothing; CreateFeatureClass uses this as its existence test.
        Try
            Dim pFC As IFeatureClass = Nothing
            Dim pFWS As IFeatureWorkspace = CType(pWS, IFeatureWorkspace)

            pFC = pFWS.OpenFeatureClass(strName)

            Return pFC
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes only when the dataset reports CanDelete, but returns True either way, so True does
    ''' not prove the class is gone. The COM wrapper is then released; pFC is ByVal, so the caller's
    ''' variable still refers to the released wrapper and must not be used again.
    ''' </summary>
    Function DeleteFeatureClass(pWS As IWorkspace2, pFC As IFeatureClass) As Boolean
        Try
            Dim pDS As IDataset = pFC
            If pDS.CanDelete Then
                pDS.Delete()
            End If
            If System.Runtime.InteropServices.Marshal.IsComObject(pFC) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFC)
            pFC = Nothing
            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty name and returns an existing class of that name unchanged,
    ''' ignoring the fields, alias and keyword. Otherwise it creates a simple feature class inside
    ''' pFD or, when pFD is Nothing, at workspace level. strAlias must not be Nothing because its
    ''' Length is read; an empty alias leaves the alias as created.
    ''' </summary>
    Function CreateFeatureClass(pWS As IWorkspace2, pFD As IFeatureDataset, strName As String, _
                                strAlias As String, pFields As IFields, strConfigKeyword As String) As IFeatureClass
        Dim pFC As IFeatureClass = Nothing
        Dim pFWS As IFeatureWorkspace = CType(pWS, IFeatureWorkspace)

        Try
            Dim pUID As UID
            Dim strGeoField As String
            Dim i As Integer
            Dim pOCDesc As IObjectClassDescription
            Dim pCSEdit As IClassSchemaEdit

            If String.IsNullOrEmpty(strName) Then
                Return Nothing
            End If

            pFC = OpenFeatureClass(pWS, strName)

            If Not pFC Is Nothing Then
                Return pFC
            End If

            ' Without supplied fields the description's required fields are used, an object ID
            ' field plus a shape field, so creation can still go ahead.
            If pFields Is Nothing Then
                pOCDesc = New FeatureClassDescription
                pFields = pOCDesc.RequiredFields
            End If

            strGeoField = ""
            ' The first geometry-typed field becomes the shape field; if there is none,
            ' strGeoField stays empty and is passed as it is. For example, fields from
            ' CreateBasicFields with a geometry type give "Shape".
            For i = 0 To pFields.FieldCount - 1
                If pFields.Field(i).Type = esriFieldType.esriFieldTypeGeometry Then
                    strGeoField = pFields.Field(i).Name
                    Exit For
                End If
            Next i

            pUID = New UID
            ' ProgID of the standard feature behaviour; together with esriFTSimple and the Nothing
            ' extension below, it makes a plain simple feature class.
            pUID.Value = "esriGeoDatabase.Feature"

            If pFD Is Nothing Then
                pFC = pFWS.CreateFeatureClass(strName, pFields, pUID, Nothing, esriFeatureType.esriFTSimple, strGeoField, strConfigKeyword)
            Else
                pFC = pFD.CreateFeatureClass(strName, pFields, pUID, Nothing, esriFeatureType.esriFTSimple, strGeoField, strConfigKeyword)
            End If

            If strAlias.Length > 0 Then
                ' The alias is set after creation through IClassSchemaEdit because
                ' CreateFeatureClass takes no alias argument.
                pCSEdit = pFC
                pCSEdit.AlterAliasName(strAlias)
            End If

            Return pFC
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Builds everything an annotation class needs (label placement properties, a two-symbol
    ''' collection, a reference scale and a shape geometry definition in pSR) and hands it to
    ''' FDOGraphicsLayerFactory.CreateAnnotationLayer. It then reopens the new class by name to
    ''' return it as IFeatureClass. strAlias must not be Nothing, and dblRefScale is paired with
    ''' meter units.
    ''' </summary>
    Function CreateAnnoFClass(pWS As IWorkspace2, pFD As IFeatureDataset, pSR As ISpatialReference2, pAnnoFCName As String, _
                              strAlias As String, dblRefScale As Double) As IFeatureClass
        Try
            Dim pAnnoLayerFactory As IAnnotationLayerFactory
            Dim pLyr As IAnnotationLayer

            Dim pLEP As ILabelEngineLayerProperties2
            Dim pAlpcol As IAnnotateLayerPropertiesCollection
            Dim pAlp As IAnnotateLayerProperties
            Dim pTextFont As stdole.IFontDisp

            Dim pAnnoFC As IFeatureClass
            Dim pFieldsEdit As IFields
            Dim pField As IField
            Dim pOCDesc As IObjectClassDescription
            Dim pGDefEdit As IGeometryDefEdit
            Dim pFWS As IFeatureWorkspace
            Dim pCSEdit As IClassSchemaEdit
            Dim pCloneL As IClone
            Dim pSymbolCol As ISymbolCollection2
            Dim pTextSymbol1 As ITextSymbol
            Dim pTextSymbol2 As ITextSymbol
            Dim pGLayerScale As IGraphicsLayerScale
            Dim pChrtR As ICharacterOrientation
            Dim pAFCDesc As IFeatureClassDescription

            pAnnoLayerFactory = New FDOGraphicsLayerFactory

            pAlpcol = New AnnotateLayerPropertiesCollection
            ' One label-engine properties object is added to the collection and is also read
            ' through pLEP as the source of symbol 1. It keeps unplaced elements, displays
            ' annotation, is not feature-linked and labels all features.
            pAlp = New LabelEngineLayerProperties
            pAlp.FeatureLayer = Nothing
            pAlp.GraphicsContainer = Nothing
            pAlp.CreateUnplacedElements = True
            pAlp.DisplayAnnotation = True
            pAlp.FeatureLinked = False
            pAlp.LabelWhichFeatures = esriLabelWhichFeatures.esriAllFeatures
            pAlp.UseOutput = True
            pAlpcol.Add(pAlp)

            pLEP = pAlp

            ' The engine's symbol is cloned, not edited in place, so changes to symbol 1 leave the
            ' symbol held by the label properties untouched.
            pCloneL = pLEP.Symbol
            pSymbolCol = New SymbolCollection
            pTextSymbol1 = pCloneL.Clone()
            pChrtR = pTextSymbol1
            ' Symbol 1 rotates CJK characters and is left-aligned on the baseline with the font
            ' set below; it is stored under ID 1.
            pChrtR.CJKCharactersRotation = True

            With pTextSymbol1
                .HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft
                .VerticalAlignment = esriTextVerticalAlignment.esriTVABaseline
                pTextFont = New stdole.StdFont
                pTextFont.Name = "ＭＳ ゴシック"
                .Font = pTextFont
            End With
            pSymbolCol.Symbol(1) = pTextSymbol1

            ' Symbol 2 starts from a new TextSymbol but shares symbol 1's font object. It keeps
            ' CJK characters unrotated, aligns to the top and is stored under ID 2.
            pTextSymbol2 = New TextSymbol
            pTextSymbol2.Font = pTextFont
            pChrtR = DirectCast(pTextSymbol2, ICharacterOrientation)
            pChrtR.CJKCharactersRotation = False
            With pTextSymbol2
                .HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft
                .VerticalAlignment = esriTextVerticalAlignment.esriTVATop
            End With
            pSymbolCol.Symbol(2) = pTextSymbol2

            pGLayerScale = New GraphicsLayerScale
            With pGLayerScale
                .Units = esriUnits.esriMeters
                .ReferenceScale = dblRefScale
            End With

            pAFCDesc = New AnnotationFeatureClassDescription
            pOCDesc = pAFCDesc
            ' The required annotation fields come from the description; the shape field's geometry
            ' definition is given pSR and that same object is passed to the factory.
            pFieldsEdit = pOCDesc.RequiredFields
            pField = pFieldsEdit.Field(pFieldsEdit.FindField(pAFCDesc.ShapeFieldName))

            pGDefEdit = pField.GeometryDef
            pGDefEdit.SpatialReference_2 = pSR

            pLyr = pAnnoLayerFactory.CreateAnnotationLayer(pWS, pFD, pAnnoFCName, pGDefEdit, Nothing, pAlpcol, pGLayerScale, _
                                                           pSymbolCol, True, False, False, True, Nothing, "")

            pFWS = DirectCast(pWS, IFeatureWorkspace)
            ' The factory returns a layer, not the class, so the class is fetched from the
            ' workspace by the same name that was given to the factory.
            pAnnoFC = pFWS.OpenFeatureClass(pAnnoFCName)

            If strAlias.Length > 0 Then
                pCSEdit = pAnnoFC
                pCSEdit.AlterAliasName(strAlias)
            End If

            Return pAnnoFC
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    '===============================================================================
    'Table
    '===============================================================================
    Function OpenTable(pWS As IWorkspace2, strName As String) As ITable

        ' Any failure, including an unknown name or a Nothing workspace, gives Nothing;
        ' CreateTable relies on this to detect a missing table.
        Try
            Dim pTbl As ITable = Nothing
            Dim pFWS As IFeatureWorkspace

            pFWS = DirectCast(pWS, IFeatureWorkspace)
            pTbl = pFWS.OpenTable(strName)

            Return pTbl
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes only when CanDelete is true and returns True regardless; unlike DeleteFeatureClass,
    ''' it does not release the COM wrapper.
    ''' </summary>
    Function DeleteTable(pWS As IWorkspace2, pTbl As ITable) As Boolean
        Try
            Dim pDS As IDataset = pTbl

            If pDS.CanDelete Then
                pDS.Delete()
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Same contract as CreateFeatureClass for non-spatial tables: Nothing for an empty name, an
    ''' existing table returned unchanged, otherwise a new table at workspace level with the plain
    ''' object ProgID and no extension. Default fields come from ObjectClassDescription, and
    ''' strAlias must not be Nothing.
    ''' </summary>
    Function CreateTable(pWS As IWorkspace2, strTableName As String, strAlias As String, _
                         pFields As IFields, strConfigKeyword As String) As ITable
        Try
            Dim pTbl As ITable = Nothing
            Dim pFWS As IFeatureWorkspace

            Dim pUID As UID
            Dim pObjDesc As IObjectClassDescription
            Dim pCSEdit As IClassSchemaEdit

            pFWS = DirectCast(pWS, IFeatureWorkspace)

            If String.IsNullOrEmpty(strTableName) Then
                Return Nothing
            End If

            pTbl = OpenTable(pWS, strTableName)

            If Not pTbl Is Nothing Then
                Return pTbl
            End If

            If pFields Is Nothing Then
                pObjDesc = New ObjectClassDescription
                pFields = pObjDesc.RequiredFields
            End If

            pUID = New UID
            pUID.Value = "esriGeoDatabase.Object"

            pTbl = pFWS.CreateTable(strTableName, pFields, pUID, Nothing, strConfigKeyword)
            If strAlias.Length > 0 Then
                pCSEdit = pTbl
                pCSEdit.AlterAliasName(strAlias)
            End If

            Return pTbl

        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    '===============================================================================
    'Raster Dataset
    '===============================================================================
    Function OpenRaster(pWS As IWorkspace2, strName As String) As IRasterDataset

        ' Opens a raster dataset through IRasterWorkspaceEx. Any failure, including a workspace
        ' without that interface, gives Nothing, which CreateRaster uses as its existence test.
        Try
            Dim pRWSEx As IRasterWorkspaceEx
            pRWSEx = DirectCast(pWS, IRasterWorkspaceEx)

            Return pRWSEx.OpenRasterDataset(strName)
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletion goes through the raster workspace using the dataset's CompleteName rather than
    ''' IDataset.Delete; True is returned even when CanDelete is false.
    ''' </summary>
    Function DeleteRaster(pWS As IWorkspace2, pRD As IRasterDataset) As Boolean
        Try
            Dim pDS As IDataset = pRD

            If pDS.CanDelete Then
                Dim pRWSEx As IRasterWorkspaceEx
                pRWSEx = DirectCast(pWS, IRasterWorkspaceEx)
                pRWSEx.DeleteRasterDataset(pRD.CompleteName)
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Returns Nothing for an empty name, an existing raster unchanged, or a new raster dataset
    ''' built from pPrms and pSR. pWS must implement IRasterWorkspaceEx, because the implicit
    ''' conversion below throws otherwise and the error is rethrown.
    ''' </summary>
    Function CreateRaster(pWS As IWorkspace2, pSR As ISpatialReference, strRasterName As String, pPrms As RasterPrms, strConfigKeyword As String) As IRasterDataset
        Try
            Dim pRDef As IRasterDef
            Dim pRSDef As IRasterStorageDef
            Dim pRD As IRasterDataset
            Dim pRWSEx As IRasterWorkspaceEx

            If String.IsNullOrEmpty(strRasterName) Then
                Return Nothing
            End If

            pRD = OpenRaster(pWS, strRasterName)
            If Not pRD Is Nothing Then
                Return pRD
            End If

            pRWSEx = pWS

            'Raster Definition
            pRDef = New RasterDef
            pRDef.Description = "rasterdataset"
            pRDef.SpatialReference = pSR

            ''Raster Storage Definition
            pRSDef = New RasterStorageDef
            ' Origin and cell size come straight from pPrms; nothing here checks that the cell
            ' sizes are positive.
            pRSDef.Origin.X = pPrms.dblOriginX
            pRSDef.Origin.Y = pPrms.dblOriginY
            pRSDef.CellSize.X = pPrms.dblCellSizeX
            pRSDef.CellSize.Y = pPrms.dblCellSizeY

            ' Band count and pixel type come from pPrms and are combined with the storage and
            ' raster definitions above; Nothing is passed for the geometry definition.
            Return pRWSEx.CreateRasterDataset(strRasterName, pPrms.intBands, pPrms.enmPixelType, pRSDef, strConfigKeyword, pRDef, Nothing)
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    '===============================================================================
    'TIN
    '===============================================================================
    Function OpenTin(strDir As String, strName As String) As ITin
        ' Opens strDir as a TIN workspace and the named TIN inside it. A missing folder or TIN, or
        ' any other error, gives Nothing, which CreateTin uses as its existence test.
        Try
            Dim pTinD As ITin
            Dim pTWSF As IWorkspaceFactory
            Dim pTWS As ITinWorkspace

            pTWSF = New TinWorkspaceFactory
            pTWS = DirectCast(pTWSF.OpenFromFile(strDir, 0), ITinWorkspace)
            pTinD = pTWS.OpenTin(strName)

            Return pTinD
        Catch ex As System.Runtime.InteropServices.COMException
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes through IDataset when allowed and returns True whether or not the TIN was removed.
    ''' </summary>
    Function DeleteTin(pTD As ITin) As Boolean
        Try
            Dim pDS As IDataset = pTD

            If pDS.CanDelete Then
                pDS.Delete()
            End If

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Returns Nothing for an empty name, an existing TIN unchanged, or a new empty TIN with pSR,
    ''' saved as "&lt;strDir&gt;\&lt;strTinName&gt;" and reopened through OpenTin. Because OpenTin
    ''' swallows errors, the result can still be Nothing if the saved TIN cannot be opened.
    ''' </summary>
    Function CreateTin(strDir As String, pSR As ISpatialReference, strTinName As String) As ITin
        Try
            Dim pTinD As ITin
            Dim pTinEdit As ITinEdit
            Dim pV As Object

            If String.IsNullOrEmpty(strTinName) Then
                Return Nothing
            End If

            pTinD = OpenTin(strDir, strTinName)
            If Not pTinD Is Nothing Then
                Return pTinD
            End If

            pTinEdit = New Tin
            pTinEdit.SetSpatialReference(pSR)

            ' The overwrite flag is held in an Object variable because SaveAs takes it as a
            ' variant by reference; True allows an existing item at that path to be replaced.
            pV = True
            pTinEdit.SaveAs(strDir & "\" & strTinName, pV)
            pTinD = OpenTin(strDir, strTinName)

            Return pTinD
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' estimate cell size(using 1st features)
    ''' </summary>
    ''' <param name="pFC"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function CalcGridSize(pFC As IFeatureClass) As Double
        ' Walks every feature, averages the padded extent sizes, triples the mean and rounds it to
        ' two decimals, giving a size suited to a spatial grid.
        Try
            Dim pFlCs As IFeatureCursor
            Dim pF As IFeature
            Dim dblSize As Double
            Dim lngC As Long

            ' Nothing as the filter selects all features, and the recycling cursor (True) reuses
            ' one feature object per row, which works here because only its extent is read before
            ' moving on.
            pFlCs = pFC.Search(Nothing, True)
            pF = pFlCs.NextFeature
            dblSize = 0
            lngC = 0

            Do Until pF Is Nothing
                ' Each feature adds the mean of its padded extent, which is (height + width) / 2 +
                ' 10. lngC starts at 0 and is bumped once per feature, so the divisor is the
                ' feature count.
                dblSize += ((pF.Extent.Height + 10 + pF.Extent.Width + 10) / 2)
                pF = pFlCs.NextFeature
                lngC += 1
            Loop
            ' Example: features of 20×30 and 40×50 give 35 and 55, a mean of 45 and a result of
            ' 135.00. An empty class gives 0 because Math.Max keeps the divisor at 1. The cursor
            ' is released before returning.
            If System.Runtime.InteropServices.Marshal.IsComObject(pFlCs) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFlCs)
            'セルサイズを小さくするためと、ArcObjectsサンプルに精度に関する記述あり
            Return Math.Round(dblSize / Math.Max(lngC, 1) * 3, 2)
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function


    '===============================================================================
    'Utility
    '===============================================================================
    ''' <summary>
    ''' Recreate Spatial Index(Tentatively)
    ''' </summary>
    ''' <param name="fc">Feature Class</param>
    ''' <param name="gridOneSize">Grid One Size</param>
    ''' <param name="gridTwoSize">Grid Two Size</param>
    ''' <param name="gridThreeSize">Grid Three Size</param>
    ''' <remarks></remarks>
    Public Sub RebuildSpatialIndex(fc As ESRI.ArcGIS.Geodatabase.IFeatureClass, Optional ByVal gridOneSize As Double = 0, Optional ByVal gridTwoSize As Double = 0, Optional ByVal gridThreeSize As Double = 0)
        ' Rebuilds the shape field's spatial index with three grid sizes, but only for file
        ' geodatabases: the workspace must be a local database and its path must end in ".gdb",
        ' which excludes personal geodatabases. Grid sizes left out default to 0.
        Try
            Dim ws As ESRI.ArcGIS.Geodatabase.IWorkspace = CType(fc, ESRI.ArcGIS.Geodatabase.IDataset).Workspace
            'File GDB以外は処理しない
            If ws.Type <> ESRI.ArcGIS.Geodatabase.esriWorkspaceType.esriLocalDatabaseWorkspace Then
                Exit Sub
            End If
            If System.IO.Path.GetExtension(ws.PathName).ToLower <> ".gdb" Then
                Exit Sub
            End If

            '初期化
            Dim indexes As ESRI.ArcGIS.Geodatabase.IIndexes = fc.Indexes
            Dim shpFldNm As String = fc.ShapeFieldName
            ' Only the first index found on the shape field is removed; if there is none, the new
            ' index is simply added.
            Dim ienum As IEnumIndex = indexes.FindIndexesByFieldName(shpFldNm)
            ienum.Reset()
            Dim geoIndex As ESRI.ArcGIS.Geodatabase.IIndex = Nothing
            geoIndex = ienum.Next
            If geoIndex IsNot Nothing Then
                fc.DeleteIndex(geoIndex)
            End If

            '再作成
            Dim idx As Integer = fc.FindField(shpFldNm)
            Dim fields As ESRI.ArcGIS.Geodatabase.IFields = fc.Fields
            Dim fld As ESRI.ArcGIS.Geodatabase.IField = fields.Field(idx)

            'original(modified)
            Dim cln As ESRI.ArcGIS.esriSystem.IClone = CType(fld, IClone)
            ' The shape field is cloned so the grid sizes are changed on a copy, leaving the
            ' class's own field object untouched.
            Dim newCopy As IClone = cln.Clone
            Dim newFld As IField = CType(newCopy, IField)

            Dim geoDef As ESRI.ArcGIS.Geodatabase.IGeometryDef = newFld.GeometryDef
            Dim geoDefEdit As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = CType(geoDef, _
                        ESRI.ArcGIS.Geodatabase.IGeometryDefEdit)
            ' Three grid levels are always declared and filled from the arguments in order, so any
            ' argument left at its default goes in as 0.
            geoDefEdit.GridCount_2 = 3
            geoDefEdit.GridSize(0) = gridOneSize
            geoDefEdit.GridSize(1) = gridTwoSize
            geoDefEdit.GridSize(2) = gridThreeSize

            Dim newIndex As ESRI.ArcGIS.Geodatabase.IIndex = _
                            New ESRI.ArcGIS.Geodatabase.IndexClass()
            Dim newIndexEdit As ESRI.ArcGIS.Geodatabase.IIndexEdit = CType(newIndex, ESRI.ArcGIS.Geodatabase.IIndexEdit)
            ' The index is named after the shape field, for example "Shape_Index" for a field
            ' called "Shape"; it is ascending and non-unique.
            newIndexEdit.Name_2 = shpFldNm & "_Index"
            newIndexEdit.IsAscending_2 = True
            newIndexEdit.IsUnique_2 = False
            Dim newFields As IFields = New ESRI.ArcGIS.Geodatabase.FieldsClass
            Dim newFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit = CType(newFields, _
                                ESRI.ArcGIS.Geodatabase.IFieldsEdit)
            newFieldsEdit.AddField(newFld)
            newIndexEdit.Fields_2 = newFields
            fc.AddIndex(newIndex)
        Catch ex As Exception
            'エラーは握りつぶす（インデックスは変更しなくても実体として出力されればよい）
        End Try
    End Sub

    ''' <summary>
    ''' Replaces every index that includes strFld with a single descending, non-unique index named
    ''' "Idx_" plus the field name. strFld must name an existing field, because its FindField
    ''' position is used directly; errors are rethrown.
    ''' </summary>
    Sub AddFldIndex(pTable As ITable, strFld As String)
        Try
            Dim pIdx As IIndex
            Dim pIdxs_fld As IEnumIndex

            Dim pFields As IFields
            Dim pFieldsEdit As IFieldsEdit

            Dim pIndex As ESRI.ArcGIS.Geodatabase.IIndex
            Dim pIndexEdit As ESRI.ArcGIS.Geodatabase.IIndexEdit

            pIdxs_fld = pTable.Indexes.FindIndexesByFieldName(strFld)
            pIdx = pIdxs_fld.Next()
            ' Every index the enumerator returns is deleted, including indexes over several fields
            ' that merely contain strFld.
            While Not pIdx Is Nothing
                pTable.DeleteIndex(pIdx)
                pIdx = pIdxs_fld.Next()
            End While

            pFields = New ESRI.ArcGIS.Geodatabase.Fields

            pFieldsEdit = DirectCast(pFields, ESRI.ArcGIS.Geodatabase.IFieldsEdit)
            ' The table's own field object goes into the index field set, not a copy.
            pFieldsEdit.AddField(pTable.Fields.Field(pTable.FindField(strFld)))

            pIndex = New ESRI.ArcGIS.Geodatabase.Index
            pIndexEdit = DirectCast(pIndex, ESRI.ArcGIS.Geodatabase.IIndexEdit)

            With pIndexEdit
                .Fields_2 = pFields
                .IsAscending_2 = False
                .IsUnique_2 = False
                .Name_2 = "Idx_" & strFld
            End With
            pTable.AddIndex(pIndex)
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Sub


    '===============================================================================
    'Create Base Fields
    '===============================================================================
    ''' <summary>
    ''' create base fields
    ''' </summary>
    ''' <param name="shapeType">Shape Type</param>
    ''' <param name="hasM">if using M Field, set True</param>
    ''' <param name="hasZ">if using Z Field, set True</param>
    ''' <param name="pSpaRef">Spatial Reference</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function CreateBasicFields(shapeType As ESRI.ArcGIS.Geometry.esriGeometryType, hasM As Boolean, hasZ As Boolean, _
                                      pSpaRef As ESRI.ArcGIS.Geometry.ISpatialReference) As ESRI.ArcGIS.Geodatabase.IFields

        ' Builds a minimal field set: an OID field named OBJECTID, then a nullable geometry field
        ' named Shape unless shapeType is esriGeometryNull. With esriGeometryNull the result holds
        ' only OBJECTID and suits CreateTable, while esriGeometryPolygon gives OBJECTID and Shape.
        ' The geometry definition takes the given type, M and Z flags and spatial reference, and
        ' no spatial grid is set here.
        Try
            Dim result As ESRI.ArcGIS.Geodatabase.IFields

            Dim objectIdField As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field()
            objectIdField.Name_2 = "OBJECTID"
            objectIdField.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID

            Dim pFS As ESRI.ArcGIS.Geodatabase.IFieldsEdit = New ESRI.ArcGIS.Geodatabase.Fields()
            pFS.AddField(objectIdField)

            If shapeType <> ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryNull Then
                Dim geometryDef As ESRI.ArcGIS.Geodatabase.IGeometryDefEdit = New ESRI.ArcGIS.Geodatabase.GeometryDef()
                geometryDef.GeometryType_2 = shapeType
                geometryDef.HasM_2 = hasM
                geometryDef.HasZ_2 = hasZ
                geometryDef.SpatialReference_2 = pSpaRef

                Dim geometryField As ESRI.ArcGIS.Geodatabase.IFieldEdit = New ESRI.ArcGIS.Geodatabase.Field()
                geometryField.Name_2 = "Shape"
                geometryField.IsNullable_2 = True
                geometryField.Type_2 = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeGeometry
                geometryField.GeometryDef_2 = geometryDef
                pFS.AddField(geometryField)
            End If

            result = pFS

            Return result
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds one field to an existing table. Length is always set, but precision and scale are set
    ''' only when positive, so passing 0 leaves the field's defaults. Returns True on success, and
    ''' any error from the table is rethrown.
    ''' </summary>
    Function AddField(pTbl As ITable, sFieldName As String, isN As Boolean, fieldType As ESRI.ArcGIS.Geodatabase.esriFieldType, _
                       fieldLength As Integer, fieldPrecision As Integer, fieldScale As Integer) As Boolean
        Try
            Dim pField As IField
            Dim pFieldEdit As IFieldEdit

            pFieldEdit = New Field()
            pFieldEdit.Name_2 = sFieldName
            pFieldEdit.IsNullable_2 = isN
            pFieldEdit.Type_2 = fieldType
            pFieldEdit.Length_2 = fieldLength

            If fieldPrecision > 0 Then
                pFieldEdit.Precision_2 = fieldPrecision
            End If
            If fieldScale > 0 Then
                pFieldEdit.Scale_2 = fieldScale
            End If

            pField = pFieldEdit

            pTbl.AddField(pField)

            Return True

        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds a projected coordinate system from its enumerated code through a new
    ''' SpatialReferenceEnvironment.
    ''' </summary>
    Function CreateSR(lngPrjType As ESRI.ArcGIS.Geometry.esriSRProjCSType) As ISpatialReference
        Try
            Dim pSRFactory As ISpatialReferenceFactory
            Dim pSR As ISpatialReference

            pSRFactory = New SpatialReferenceEnvironment

            pSR = pSRFactory.CreateProjectedCoordinateSystem(lngPrjType)

            Return pSR
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Geographic counterpart of the projected overload, taking an esriSRGeoCS3Type code.
    ''' </summary>
    Function CreateSR(lngGeoType As ESRI.ArcGIS.Geometry.esriSRGeoCS3Type) As ISpatialReference
        Try
            Dim pSRFactory As ISpatialReferenceFactory
            Dim pSR As ISpatialReference

            pSRFactory = New SpatialReferenceEnvironment
            pSR = pSRFactory.CreateGeographicCoordinateSystem(lngGeoType)

            Return pSR
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Gives pSR the default XY resolution and then an XY domain built from the coordinate system's
    ''' horizon, changing the passed object itself. Returns True or rethrows; pSR must implement
    ''' ISpatialReferenceResolution.
    ''' </summary>
    Function CreateXYDomain(ByRef pSR As ISpatialReference) As Boolean
        Dim pSRR As ISpatialReferenceResolution = pSR

        Try
            ' The resolution is set first, and the domain is then constructed from the horizon.
            pSRR.SetDefaultXYResolution()
            pSRR.ConstructFromHorizon()

            Return True
        Catch ex As System.Runtime.InteropServices.COMException
            Throw
        Catch ex As Exception
            Throw
        End Try


    End Function

End Class
