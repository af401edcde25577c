/*
 * Wraps ArcObjects geodatabase calls so the importer can open or create personal, file and SDE
 * workspaces, and then open, create or delete the feature datasets, feature classes, annotation
 * classes, tables, rasters and TINs inside them. Every method returns an IWorkspace2 or works on
 * one, so callers first get a workspace from a Find/Open/Create method and then pass it to the
 * dataset methods. The Create methods for feature classes, tables, rasters and TINs first try the
 * matching Open method and return what already exists. Open methods turn failures into null, while
 * create and delete methods let exceptions reach the caller. Helpers for fields, spatial
 * references and spatial indexes build the inputs and settings these create calls need.
 */
using System;
using System.IO;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.DataSourcesRaster;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

/// <summary>
/// Holds no workspace state of its own; each call builds its own factory, so one instance can serve
/// workspaces of different kinds.
/// </summary>
public class clsGDB
{
    /// <summary>
    /// Connection values for an SDE workspace. OpenSDE copies each field into a property set under
    /// a key spelled the same as the field, so the field names must match the keys the SDE factory
    /// expects.
    /// </summary>
    public struct SDEPrms
    {
        public System.String SERVER;
        public System.String INSTANCE;
        public System.String DATABASE;
        public System.String USER;
        public System.String PASSWORD;
        public System.String VERSION;
    }
    /// <summary>
    /// パーソナルジオデータベースをオープンする
    /// </summary>
    /// <param name="strGdbPath"></param>
    /// <param name="strGdbName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 OpenGDB(string strGdbPath, string strGdbName)
    {
        // The path and name are joined with a backslash, so a folder of "work" and a name of
        // "a.mdb" give "work\a.mdb". The name must carry its own extension.
        try
        {
            //ワークスペースを象るワークスペースファクトリを取得
            string strGDBFullPath = strGdbPath + "\\" + strGdbName;

            // The Access workspace factory is created from its COM class type and handles personal
            // geodatabases stored as Access database files.
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass);
            IWorkspaceFactory workspaceFatory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            // The second argument is a parent window handle; 0 passes none, so no dialog is tied
            // to a window.
            IWorkspace aWorkspace = (IWorkspace)workspaceFatory.OpenFromFile(strGDBFullPath, 0);
            // Every workspace this class hands out is cast to IWorkspace2, so callers get one
            // interface for every kind of workspace.
            IWorkspace2 pws = (IWorkspace2)aWorkspace;

            return pws;

        }
        catch (System.Runtime.InteropServices.COMException)
        {
            // A COM failure, such as a missing file, becomes null rather than an exception. This
            // is what lets FindGDB fall through to creating the database.
            return null;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Opens the personal geodatabase if it can; otherwise it creates it. Either way the caller
    /// gets a workspace, or null when neither step works.
    /// </summary>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 FindGDB(string strGdbPath, string strGdbName)
    {
        try
        {
            ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS = OpenGDB(strGdbPath, strGdbName);

            if (pWS == null)
            {
                // Reached only after OpenGDB returned null from a COM failure; exceptions of other
                // kinds from OpenGDB do not get here.
                pWS = CreateGDB(strGdbPath, strGdbName);
                // CreateGDB returns null when a file already exists at the path. A file that is
                // there but could not be opened therefore ends as null, not as a new database.
                if (pWS == null) return null;
            }

            return pWS;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// パーソナルジオデータベースを作成する
    /// </summary>
    /// <param name="strGdbPath"></param>
    /// <param name="strGdbName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 CreateGDB(string strGdbPath, string strGdbName)
    {
        try
        {
            //ワークスペースを象る作業用クラスを取得
            string strGDBFullPath = strGdbPath + "\\" + strGdbName;
            // An existing file is never overwritten; the caller gets null and must decide what to
            // do with the file.
            if (System.IO.File.Exists(strGDBFullPath)) return null;

            //MDBワークスペースの作成
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass);
            IWorkspaceFactory workspaceFatory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            // Create takes the folder and name separately, with no connection properties and no
            // window handle. It returns a workspace name, not an open workspace.
            IWorkspaceName aWSName = workspaceFatory.Create(strGdbPath, strGdbName, null, 0);
            IName pName = (IName)aWSName; //ワークスペースネームからIWorkspaceへのキャスト
            // Opening the name object yields the live workspace, which is cast to IWorkspace2 to
            // match the other open paths.
            IWorkspace2 pWorkspace = (IWorkspace2)pName.Open();
            return pWorkspace;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// ファイルジオデータベースをオープンする
    /// </summary>
    /// <param name="strGdbPath"></param>
    /// <param name="strGdbName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 OpenFGDB(string strGdbPath, string strGdbName)
    {
        try
        {
            //ワークスペースを象るワークスペースファクトリを取得
            string strGDBFullPath = strGdbPath + "\\" + strGdbName;

            // Same flow as OpenGDB, but uses the file geodatabase factory, so the name normally
            // ends in ".gdb".
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass);
            IWorkspaceFactory workspaceFatory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            IWorkspace aWorkspace = (IWorkspace)workspaceFatory.OpenFromFile(strGDBFullPath, 0);
            IWorkspace2 pws = (IWorkspace2)aWorkspace;

            return pws;

        }
        catch (System.Runtime.InteropServices.COMException)
        {
            // As in OpenGDB, a COM failure becomes null so that FindFGDB can go on to create the
            // database.
            return null;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Open-or-create for a file geodatabase, following the same order and null rules as FindGDB.
    /// </summary>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 FindFGDB(string strGdbPath, string strGdbName)
    {
        try
        {
            ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS = OpenFGDB(strGdbPath, strGdbName);

            if (pWS == null)
            {
                pWS = CreateFGDB(strGdbPath, strGdbName);
                if (pWS == null) return null;
            }

            return pWS;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// ファイルジオデータベースを作成する
    /// </summary>
    /// <param name="strGdbPath"></param>
    /// <param name="strGdbName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 CreateFGDB(string strGdbPath, string strGdbName)
    {
        try
        {
            //ワークスペースを象る作業用クラスを取得
            string strGDBFullPath = strGdbPath + "\\" + strGdbName;
            // The guard tests File.Exists on the combined path before creating anything; when it
            // is true the method returns null and creates nothing.
            if (System.IO.File.Exists(strGDBFullPath)) return null;


            //ワークスペースの作成
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass);
            IWorkspaceFactory workspaceFatory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            // Creates the file geodatabase in the given folder and returns its workspace name; it
            // is opened on the next lines.
            IWorkspaceName aWSName = workspaceFatory.Create(strGdbPath, strGdbName, null, 0);
            IName pName = (IName)aWSName; //ワークスペースネームからIWorkspaceへのキャスト
            IWorkspace2 pWorkspace = (IWorkspace2)pName.Open();
            return pWorkspace;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// フィーチャアクセス(SDE)をオープンする
    /// </summary>
    /// <param name="pPrms"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 OpenSDE(SDEPrms pPrms)
    {
        try
        {
            // Each struct field is stored under its own key. A null field is still set, so the key
            // is present with a null value.
            IPropertySet pSDEProperty = new PropertySetClass();
            pSDEProperty.SetProperty("SERVER", pPrms.SERVER);
            pSDEProperty.SetProperty("INSTANCE", pPrms.INSTANCE);
            pSDEProperty.SetProperty("DATABASE", pPrms.DATABASE);
            pSDEProperty.SetProperty("USER", pPrms.USER);
            pSDEProperty.SetProperty("PASSWORD", pPrms.PASSWORD);
            pSDEProperty.SetProperty("VERSION", pPrms.VERSION);

            // Hands off to the property-set overload, so both entry points open SDE workspaces in
            // the same way.
            return OpenSDE(pSDEProperty);
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            // Unlike the file-based opens, SDE failures are not turned into null. Callers,
            // including FindSDE, see the COM exception.
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// フィーチャアクセス(SDE)をオープンする
    /// </summary>
    /// <param name="pSDEProperty"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 OpenSDE(IPropertySet pSDEProperty)
    {
        try
        {
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass);
            IWorkspaceFactory aFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            // Open takes the connection property set directly, with no window handle. Any missing
            // or wrong key surfaces as a COMException.
            IWorkspace2 pWorkspace = (IWorkspace2)aFactory.Open(pSDEProperty, 0);

            return pWorkspace;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// フィーチャアクセス(SDE)をオープンする
    /// </summary>
    /// <param name="strConFile"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 OpenSDE(string strConFile)
    {
        try
        {
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass);
            IWorkspaceFactory aFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            // Opens from a saved connection file, so all connection values come from that file
            // rather than from code.
            IWorkspace2 pWorkspace = (IWorkspace2)aFactory.OpenFromFile(strConFile, 0);

            return pWorkspace;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Only wraps OpenSDE(string). Because that method rethrows COM errors, a failed connection
    /// reaches the caller as an exception, and no create step follows.
    /// </summary>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 FindSDE(string strConFile)
    {
        try
        {
            ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS = OpenSDE(strConFile);

            if (pWS == null) return null;

            return pWS;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Same as the connection-file overload, but for a prepared property set; nothing is created
    /// when the open fails.
    /// </summary>
    public ESRI.ArcGIS.Geodatabase.IWorkspace2 FindSDE(IPropertySet pProps)
    {
        try
        {
            ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS = OpenSDE(pProps);

            if (pWS == null) return null;

            return pWS;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Ends editing on a workspace that is in an edit session. A null workspace is skipped, and
    /// true is returned whenever no exception is thrown.
    /// </summary>
    public bool CloseWorkspace(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS)
    {
        try
        {
            if (pWS != null)
            {
                IWorkspaceEdit aWSEdit = (IWorkspaceEdit)pWS;
                // The open edit operation is stopped first, then the session. StopEditing(true)
                // saves the edits made in the session.
                aWSEdit.StopEditOperation();
                aWSEdit.StopEditing(true);
            }
            return true;
        }
        catch (Exception ex)
        {
            throw;
        }

    }

    /// <summary>
    /// データセットをオープンする
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="strDataset"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IFeatureDataset OpenFeatureDataset(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, string strDataset)
    {
        try
        {
            IFeatureDataset pFeatureDataset = null;
            IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;
            // Returns null when no workspace is given, without calling the geodatabase.
            if (pWS == null) return null;

            pFeatureDataset = aFWS.OpenFeatureDataset(strDataset);
            return pFeatureDataset;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            // Any failure, such as a dataset name that does not exist, yields null, so callers
            // cannot tell a missing dataset from other errors.
            return null;
        }
        catch (Exception ex)
        {
            return null;
        }
    }

    /// <summary>
    /// データセットを作成する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="strDataset"></param>
    /// <param name="pSpatRef"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IFeatureDataset CreateFeatureDataset(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, string strDataset, ESRI.ArcGIS.Geometry.ISpatialReference pSpatRef)
    {
        try
        {
            IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;
            if (pWS == null) return null;

            // Creates the dataset with the given spatial reference. Feature classes later created
            // inside it through CreateFeatureClass or CreateAnnoFClass use that dataset.
            IFeatureDataset pFDataset = aFWS.CreateFeatureDataset(strDataset, pSpatRef);

            return pFDataset;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// フィーチャークラスをオープンする
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="strName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IFeatureClass OpenFeatureClass(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, string strName)
    {
        // Errors of every kind become null. CreateFeatureClass relies on this and reads null as
        // "no class by that name yet".
        try
        {
            IFeatureClass pFClass = null;
            IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;
            pFClass = aFWS.OpenFeatureClass(strName);

            return pFClass;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            return null;
        }
        catch (Exception ex)
        {
            return null;
        }
    }

    /// <summary>
    /// フィーチャークラスを削除する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="pFC"></param>
    /// <returns></returns>
    public bool DeleteFeatureClass(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, ESRI.ArcGIS.Geodatabase.IFeatureClass pFC)
    {
        try
        {
            IDataset pDataset = (IDataset)pFC;
            // Deletion is tried only when the dataset reports it can be deleted. True is returned
            // in both cases, so true does not prove the class is gone.
            if (pDataset.CanDelete())
            {
                pDataset.Delete();
            }

            return true;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// フィーチャークラスを作成する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="pFD"></param>
    /// <param name="strName"></param>
    /// <param name="strAlias"></param>
    /// <param name="pFields"></param>
    /// <param name="strConfigKeyword"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IFeatureClass CreateFeatureClass(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, IFeatureDataset pFD, string strName, string strAlias, ESRI.ArcGIS.Geodatabase.IFields pFields, string strConfigKeyword)
    {
        // The workspace cast is done before the try block, so a workspace that is not a feature
        // workspace throws before any of the checks below.
        IFeatureClass pFC = null;
        IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;
        try
        {
            // A null or empty name returns null without touching the workspace.
            if (string.IsNullOrEmpty(strName)) return null;

            //既にフィーチャクラスが存在している場合はそれを返す 
            pFC = OpenFeatureClass(pWS, strName);
            // An existing class is returned unchanged; the fields, keyword and alias passed in are
            // ignored for it.
            if (pFC != null) return pFC;

            //フィールドの作成
            if (pFields == null)
            {
                // With no field set given, the required fields of a standard feature class
                // description are used, which include an object ID field and a shape field.
                IObjectClassDescription ocd = new FeatureClassDescriptionClass();
                pFields = ocd.RequiredFields;

            }
            string shpFieldName = "";
            // Scans for the first geometry field; its name is passed as the shape field. If there
            // is none, the name stays an empty string.
            for (int i = 0; i <= pFields.FieldCount - 1; i++)
            {
                if (pFields.get_Field(i).Type == esriFieldType.esriFieldTypeGeometry)
                {
                    shpFieldName = pFields.get_Field(i).Name;
                    break;
                }
            }

            //フィーチャークラス保存用のCLSIDを指定
            ESRI.ArcGIS.esriSystem.UID UID = new ESRI.ArcGIS.esriSystem.UIDClass();
            // The class is registered with the simple feature behaviour class, matching the
            // esriFTSimple type used below.
            UID.Value = "esriGeoDatabase.Feature";
            // Without a feature dataset the class goes at the workspace root; otherwise it goes
            // inside the dataset and follows that dataset's spatial reference.
            if (pFD == null)
            {
                pFC = aFWS.CreateFeatureClass(strName, pFields, UID, null, esriFeatureType.esriFTSimple, shpFieldName, strConfigKeyword);
            }
            else
            {
                pFC = pFD.CreateFeatureClass(strName, pFields, UID, null, esriFeatureType.esriFTSimple, shpFieldName, strConfigKeyword);
            }

            // strAlias must not be null; pass an empty string to keep the class name as the alias.
            if (strAlias.Length > 0)
            {
                IClassSchemaEdit pCSEdit = (IClassSchemaEdit)pFC;
                pCSEdit.AlterAliasName(strAlias);
            }

            return pFC;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }

    }

    /// <summary>
    /// アノテーションフィーチャクラスを作成する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="pFD"></param>
    /// <param name="pSR"></param>
    /// <param name="pAnnoFCName"></param>
    /// <param name="strAlias"></param>
    /// <param name="dblRefScale"></param>
    /// <param name="dblMaskSize"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IFeatureClass CreateAnnoFClass(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, ESRI.ArcGIS.Geodatabase.IFeatureDataset pFD,
        ESRI.ArcGIS.Geometry.ISpatialReference2 pSR, string pAnnoFCName, string strAlias, double dblRefScale, double dblMaskSize)
    {
        // Builds an annotation feature class that has one label class and a two-symbol collection,
        // then reopens it by name. Unlike CreateFeatureClass, it does not check whether the name
        // already exists.
        try
        {
            //アノテーションフィーチャクラスの作成
            IAnnotationLayerFactory pLayerFactory = (IAnnotationLayerFactory)new FDOGraphicsLayerFactoryClass();
            // The collection holds one label-engine properties object, which the annotation class
            // takes as its single label class.
            IAnnotateLayerPropertiesCollection pLayerProps = new AnnotateLayerPropertiesCollectionClass();
            IAnnotateLayerProperties pLabelLayerProps = (IAnnotateLayerProperties)new LabelEngineLayerPropertiesClass();

            // No feature layer or graphics container is tied to the label class, and FeatureLinked
            // is false, so the annotation is stand-alone rather than linked to features.
            pLabelLayerProps.FeatureLayer = null;
            pLabelLayerProps.GraphicsContainer = null;
            pLabelLayerProps.CreateUnplacedElements = true;
            pLabelLayerProps.DisplayAnnotation = true;
            pLabelLayerProps.FeatureLinked = false;
            pLabelLayerProps.LabelWhichFeatures = esriLabelWhichFeatures.esriAllFeatures;
            pLabelLayerProps.UseOutput = true;

            pLayerProps.Add(pLabelLayerProps);
            ILabelEngineLayerProperties2 pLabelEngineLayerProps = (ILabelEngineLayerProperties2)pLabelLayerProps;
            // Both text symbols below are clones of the label engine's default symbol, so the
            // engine's own symbol is left unchanged.
            IClone aClone = (IClone)pLabelEngineLayerProps.Symbol;

            //Add Horizontal/Vertical symbol pair to the symbol colleciton(required for dynamic annotation generation).
            ISymbolCollection2 pSymbolCollection = (ISymbolCollection2)new ESRI.ArcGIS.Display.SymbolCollectionClass();
            // Two separate clones are needed because the horizontal and vertical symbols get
            // different orientation and alignment settings.
            ITextSymbol pHorzSymbolClone = (ITextSymbol)aClone.Clone();
            ITextSymbol pVertSymbolClone = (ITextSymbol)aClone.Clone();

            //ＭＳ ゴシック
            stdole.IFontDisp pFont = new stdole.StdFontClass() as stdole.IFontDisp;
            // The font object is shared by both symbols; it sets the face name only and keeps the
            // other font settings at their defaults.
            pFont.Name = "ＭＳ ゴシック";

            pHorzSymbolClone.Font = pFont;
            ICharacterOrientation aCharacterOrientation = (ICharacterOrientation)pHorzSymbolClone;
            // Symbol 1 has CJK character rotation on and is aligned left and top.
            aCharacterOrientation.CJKCharactersRotation = true;
            pHorzSymbolClone.HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft;
            pHorzSymbolClone.VerticalAlignment = esriTextVerticalAlignment.esriTVATop;

            // A halo mask is added only for a positive mask size; at zero or below, the symbol has
            // no mask.
            if (dblMaskSize > 0)
            {
                IMask aMask = (IMask)pHorzSymbolClone;
                aMask.MaskStyle = esriMaskStyle.esriMSHalo;
                aMask.MaskSize = dblMaskSize;
                pHorzSymbolClone = (ITextSymbol)aMask;
            }

            // Stored as symbol ID 1 in the collection.
            pSymbolCollection.set_Symbol(1, (ISymbol)pHorzSymbolClone);

            pVertSymbolClone.Font = pFont;
            aCharacterOrientation = (ICharacterOrientation)pVertSymbolClone;
            // Symbol 2 has CJK character rotation off and is aligned left and bottom, the reverse
            // of symbol 1 on both of these settings.
            aCharacterOrientation.CJKCharactersRotation = false;
            pVertSymbolClone.HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft;
            pVertSymbolClone.VerticalAlignment = esriTextVerticalAlignment.esriTVABottom;

            if (dblMaskSize > 0)
            {
                IMask aMask = (IMask)pVertSymbolClone;
                aMask.MaskStyle = esriMaskStyle.esriMSHalo;
                aMask.MaskSize = dblMaskSize;
                pVertSymbolClone = (ITextSymbol)aMask;
            }

            // Stored as symbol ID 2, so the collection holds exactly the IDs 1 and 2.
            pSymbolCollection.set_Symbol(2, (ISymbol)pVertSymbolClone);

            //Create the graphics layer scale object
            IGraphicsLayerScale pGraphLayerScale = new GraphicsLayerScaleClass();
            // The reference scale is given in meters. For example, dblRefScale 2500 sets a
            // reference scale of 1:2500.
            pGraphLayerScale.Units = esriUnits.esriMeters;
            pGraphLayerScale.ReferenceScale = dblRefScale;

            //アノテーションフィーチャクラスを作成
            IFeatureClassDescription pFCDesc = new AnnotationFeatureClassDescriptionClass();
            IObjectClassDescription aOCDEsc = (IObjectClassDescription)pFCDesc;
            // Starts from the annotation description's required fields, so the schema already has
            // the columns an annotation class needs.
            IFields pFields = aOCDEsc.RequiredFields;

            // The shape field is found by the description's shape field name rather than by index.
            int shapeFieldIndex = pFields.FindField(pFCDesc.ShapeFieldName);
            IField aField = pFields.get_Field(shapeFieldIndex);

            IGeometryDefEdit aGeomDefEdit = (IGeometryDefEdit)aField.GeometryDef;
            // The geometry definition is edited in place, so the class is created with the spatial
            // reference pSR.
            aGeomDefEdit.SpatialReference_2 = pSR;

            // The layer factory creates the class in the workspace, or in pFD when one is given.
            // The returned layer object is not used further.
            IAnnotationLayer pAnnoLayer = pLayerFactory.CreateAnnotationLayer((IFeatureWorkspace)pWS, pFD, pAnnoFCName,
                (IGeometryDef)aGeomDefEdit, null, pLayerProps, pGraphLayerScale,
                 (ISymbolCollection)pSymbolCollection,
                true, true, false, true, null, "");

            //作成したアノテーションフィーチャクラスを開く
            IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;
            // The class is reopened by name through the workspace so that a plain IFeatureClass is
            // returned; this needs the name to be visible from the workspace root.
            IFeatureClass aFC = aFWS.OpenFeatureClass(pAnnoFCName);

            // As in CreateFeatureClass, strAlias must not be null; an empty string skips the
            // alias.
            if (strAlias.Length > 0)
            {
                IClassSchemaEdit pCSEdit = (IClassSchemaEdit)aFC;
                pCSEdit.AlterAliasName(strAlias);
            }


            return aFC;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// テーブルをオープンする
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="strName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.ITable OpenTable(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, string strName)
    {
        // Errors of every kind become null; CreateTable reads null as "no table by that name yet".
        try
        {
            ITable pTbl = null;
            IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;
            pTbl = aFWS.OpenTable(strName);

            return pTbl;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            return null;
        }
        catch (Exception ex)
        {
            return null;
        }
    }

    /// <summary>
    /// テーブルを削除する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="pTbl"></param>
    /// <returns></returns>
    public bool DeleteTable(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, ESRI.ArcGIS.Geodatabase.ITable pTbl)
    {
        try
        {
            IDataset pDataset = (IDataset)pTbl;
            if (pDataset.CanDelete())
            {
                pDataset.Delete();
            }

            // Returns true even when CanDelete is false and nothing was deleted.
            return true;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// テーブルを作成する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="strTableName"></param>
    /// <param name="strAlias"></param>
    /// <param name="pFields"></param>
    /// <param name="strConfigKeyword"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.ITable CreateTable(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, string strTableName, string strAlias, ESRI.ArcGIS.Geodatabase.IFields pFields, string strConfigKeyword)
    {
        try
        {
            ITable pTable = null;
            // The cast does not check for null; a workspace that is not a feature workspace throws
            // here.
            IFeatureWorkspace aFWS = (IFeatureWorkspace)pWS;

            // A null or empty name returns null without touching the workspace.
            if (string.IsNullOrEmpty(strTableName)) return null;

            //登録済みテーブルの場合はそれを返す
            pTable = OpenTable(pWS, strTableName);
            // An existing table is returned as it is, with no alias or field changes applied.
            if (pTable != null) return pTable;

            //フィールドの作成
            if (pFields == null)
            {
                // With no field set given, an object class description supplies the required
                // fields, mainly an object ID field, with no shape field.
                IObjectClassDescription ocd = new ObjectClassDescriptionClass();
                pFields = ocd.RequiredFields;
            }

            ESRI.ArcGIS.esriSystem.UID UID = new ESRI.ArcGIS.esriSystem.UIDClass();
            // Registers the table with the plain object behaviour class instead of the feature
            // class used for feature classes.
            UID.Value = "esriGeoDatabase.Object";
            pTable = aFWS.CreateTable(strTableName, pFields, UID, null, strConfigKeyword);

            // strAlias must not be null; an empty string leaves the alias as it is.
            if (strAlias.Length > 0)
            {
                IClassSchemaEdit pCSEdit = (IClassSchemaEdit)pTable;
                pCSEdit.AlterAliasName(strAlias);
            }

            return pTable;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Layout settings for CreateRaster: band count, pixel type, and the storage origin and cell
    /// size for X and Y.
    /// </summary>
    public struct RasterPrms
    {
        public Int32 intBands;
        public rstPixelType enmPixelType;
        public double dblOriginX;
        public double dblOriginY;
        public double dblCellSizeX;
        public double dblCellSizeY;
    }
    /// <summary>
    /// ラスタを開く
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="strName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IRasterDataset OpenRaster(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, string strName)
    {
        try
        {
            // The workspace must support IRasterWorkspaceEx; if it does not, the cast fails and
            // the method returns null like any other error.
            IRasterWorkspaceEx aRWS = (IRasterWorkspaceEx)pWS;
            return (aRWS.OpenRasterDataset(strName));
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            return null;
        }
        catch (Exception ex)
        {
            return null;
        }
    }

    /// <summary>
    /// ラスタを削除する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="pRD"></param>
    /// <returns></returns>
    public bool DeleteRaster(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, ESRI.ArcGIS.Geodatabase.IRasterDataset pRD)
    {
        try
        {
            IDataset pDataset = (IDataset)pRD;
            if (pDataset.CanDelete())
            {
                IRasterWorkspaceEx aRWS = (IRasterWorkspaceEx)pWS;
                // The raster is deleted through the workspace by its complete name, not through
                // IDataset.Delete. Deletion happens only when CanDelete allows it, yet true is
                // returned either way.
                aRWS.DeleteRasterDataset(pRD.CompleteName);
            }

            return true;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// ラスタを作成する
    /// </summary>
    /// <param name="pWS"></param>
    /// <param name="pSR"></param>
    /// <param name="strRasterName"></param>
    /// <param name="pPrms"></param>
    /// <param name="strConfigKeyword"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IRasterDataset CreateRaster(ESRI.ArcGIS.Geodatabase.IWorkspace2 pWS, ESRI.ArcGIS.Geometry.ISpatialReference pSR, string strRasterName, RasterPrms pPrms, string strConfigKeyword)
    {
        try
        {
            // A null or empty name returns null. An existing raster of that name is returned
            // without applying pPrms.
            if (string.IsNullOrEmpty(strRasterName)) return null;

            IRasterDataset aRD;
            aRD = OpenRaster(pWS, strRasterName);
            if (aRD != null) return aRD;


            //ラスタの作成
            IRasterWorkspaceEx aRWS = (IRasterWorkspaceEx)pWS;

            IRasterDef pRasterDef = new RasterDefClass();
            // Fixed description text for every raster created here; pSR sets its spatial
            // reference.
            pRasterDef.Description = "rasterdataset";
            pRasterDef.SpatialReference = pSR;

            IRasterStorageDef pRasterStorage = new RasterStorageDefClass();
            // Origin and cell size come from pPrms. For example, origin (1000, 2000) with cell
            // size 5 by 5 places the raster grid starting at that point in 5-unit cells.
            pRasterStorage.Origin.X = pPrms.dblOriginX;
            pRasterStorage.Origin.Y = pPrms.dblOriginY;
            pRasterStorage.CellSize.X = pPrms.dblCellSizeX;
            pRasterStorage.CellSize.Y = pPrms.dblCellSizeY;

            // Band count and pixel type also come from pPrms, together with the storage
            // definition, keyword and raster definition built above.
            return aRWS.CreateRasterDataset(strRasterName, pPrms.intBands,
                pPrms.enmPixelType, pRasterStorage, strConfigKeyword, pRasterDef, null);

        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }

    }


    /// <summary>
    /// TINをオープンする
    /// </summary>
    /// <param name="strDir"></param>
    /// <param name="strName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.ITin OpenTin(string strDir, string strName)
    {
        try
        {
            // A TIN workspace is the folder that holds the TIN, so strDir is the folder and
            // strName is the TIN inside it.
            IWorkspaceFactory pWorkspaceFactory = new TinWorkspaceFactoryClass();
            ITinWorkspace pTinWorkspace = (ITinWorkspace)pWorkspaceFactory.OpenFromFile(strDir, 0);

            return pTinWorkspace.OpenTin(strName);
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            // Any failure, including a TIN that is not there, gives null; CreateTin uses this to
            // decide whether to build a new one.
            return null;
        }
        catch (Exception ex)
        {
            return null;
        }
    }

    /// <summary>
    /// TINを削除する
    /// </summary>
    /// <param name="pTD"></param>
    /// <returns></returns>
    public bool DeleteTin(ESRI.ArcGIS.Geodatabase.ITin pTD)
    {
        try
        {
            // Returns true even when CanDelete is false and the TIN is kept.
            IDataset pDataset = (IDataset)pTD;
            if (pDataset.CanDelete())
            {
                pDataset.Delete();
            }

            return true;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// TINを作成する
    /// </summary>
    /// <param name="strDir"></param>
    /// <param name="pSR"></param>
    /// <param name="strTinName"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.ITin CreateTin(string strDir, ESRI.ArcGIS.Geometry.ISpatialReference pSR, string strTinName)
    {
        try
        {
            ESRI.ArcGIS.Geodatabase.ITin pTin;

            // A null or empty name returns null. An existing TIN is returned as it is, ignoring
            // pSR.
            if (string.IsNullOrEmpty(strTinName)) return null;

            pTin = OpenTin(strDir, strTinName);
            if (pTin != null)
                return pTin;

            // A new, empty TIN is built in memory and given pSR before it is saved.
            ITinEdit pTinEdit = new TinClass();
            pTinEdit.SetSpatialReference(pSR);

            // SaveAs needs its second argument by ref as an object, so the boolean is boxed into a
            // local variable first.
            object objTruePathName = true;
            pTinEdit.SaveAs(strDir + "\\" + strTinName, ref objTruePathName);

            // The saved TIN is reopened from disk, so the result matches what OpenTin returns. If
            // that reopen fails, the result is null.
            return OpenTin(strDir, strTinName);
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// 基本フィールドからなるフィールドを作る
    /// </summary>
    /// <param name="shapeType"></param>
    /// <param name="hasM"></param>
    /// <param name="hasZ"></param>
    /// <param name="pSpaRef"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geodatabase.IFields CreateBasicFields(esriGeometryType shapeType, bool hasM, bool hasZ, ESRI.ArcGIS.Geometry.ISpatialReference pSpaRef)
    {
        // Builds a field set whose first field is always OBJECTID. A shape field is added only for
        // a real geometry type.
        try
        {
            //OBJECTIDフィールドの作成
            IFieldEdit pField = (IFieldEdit)new FieldClass();
            pField.Name_2 = "OBJECTID";
            pField.Type_2 = esriFieldType.esriFieldTypeOID;

            IFieldsEdit aFieldsEdit = (IFieldsEdit)new FieldsClass();
            aFieldsEdit.AddField(pField);

            // With esriGeometryNull the result has just the OBJECTID field, which suits
            // CreateTable. Any other type adds "Shape" as a second field.
            if (shapeType != esriGeometryType.esriGeometryNull)
            {
                //形状フィールドの作成
                IGeometryDefEdit aGeoDefEdit = (IGeometryDefEdit)new GeometryDefClass();
                aGeoDefEdit.GeometryType_2 = shapeType;
                aGeoDefEdit.HasM_2 = hasM;
                aGeoDefEdit.HasZ_2 = hasZ;
                aGeoDefEdit.SpatialReference_2 = pSpaRef;

                pField = (IFieldEdit)new FieldClass();
                pField.Name_2 = "Shape";
                // The shape field allows nulls, and its geometry definition carries the type, M
                // and Z flags, and the spatial reference passed in.
                pField.IsNullable_2 = true;
                pField.Type_2 = esriFieldType.esriFieldTypeGeometry;
                pField.GeometryDef_2 = (IGeometryDef)aGeoDefEdit;
                aFieldsEdit.AddField(pField);
            }

            // The editable field set is returned as IFields and can be passed to
            // CreateFeatureClass or CreateTable.
            return aFieldsEdit;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// フィールドを追加する
    /// </summary>
    /// <param name="pTbl"></param>
    /// <param name="sFieldName"></param>
    /// <param name="sAliasName"></param>
    /// <param name="isN"></param>
    /// <param name="fieldType"></param>
    /// <param name="fieldLength"></param>
    /// <param name="fieldPrecision"></param>
    /// <param name="fieldScale"></param>
    /// <returns></returns>
    public bool AddField(ESRI.ArcGIS.Geodatabase.ITable pTbl, string sFieldName, string sAliasName, bool isN,
        ESRI.ArcGIS.Geodatabase.esriFieldType fieldType, int fieldLength, int fieldPrecision, int fieldScale)
    {
        // Adds one field to an existing table or feature class and returns true when no exception
        // is thrown.
        try
        {

            //フィールドの作成
            IFieldEdit aFieldEdit = (IFieldEdit)new FieldClass();
            aFieldEdit.Name_2 = sFieldName;
            // An empty or null alias is skipped, so the field keeps its default alias.
            if (!string.IsNullOrEmpty(sAliasName)) aFieldEdit.AliasName_2 = sAliasName;

            aFieldEdit.IsNullable_2 = isN;
            aFieldEdit.Type_2 = fieldType;
            // Length, precision and scale are set only when positive; 0 leaves each at its
            // default. For example, a text field with length 50, precision 0 and scale 0 sets only
            // the length.
            if (fieldLength > 0) aFieldEdit.Length_2 = fieldLength;
            if (fieldPrecision > 0) aFieldEdit.Precision_2 = fieldPrecision;
            if (fieldScale > 0) aFieldEdit.Scale_2 = fieldScale;

            IField pField = aFieldEdit;
            // The new field is added straight to the table's schema.
            pTbl.AddField(pField);

            return true;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// 空間分析環境を作成する
    /// </summary>
    /// <param name="lngPrjType"></param>
    /// <param name="lngVerticalType"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geometry.ISpatialReference CreateSR(esriSRProjCSType lngPrjType, esriSRVerticalCSType lngVerticalType = default(esriSRVerticalCSType))
    {
        // Builds a projected spatial reference from an enum code, with a vertical system added
        // when one is given. The factory is released in the finally block on every path.
        ISpatialReferenceFactory4 pSpatialRefFactory = null;
        try
        {
            Type factoryType = typeof(SpatialReferenceEnvironmentClass);
            pSpatialRefFactory = (ISpatialReferenceFactory4)Activator.CreateInstance(factoryType);

            // The enum value is converted to its integer code, which the factory uses to look up
            // the projected coordinate system.
            ISpatialReference3 pPrjCoordinateSys =
                (ISpatialReference3)pSpatialRefFactory.CreateProjectedCoordinateSystem(System.Convert.ToInt32(lngPrjType));

            // The default vertical argument is 0, so a vertical coordinate system is attached only
            // when a non-zero code is passed.
            if (lngVerticalType > 0)
            {
                pPrjCoordinateSys.VerticalCoordinateSystem = pSpatialRefFactory.CreateVerticalCoordinateSystem(System.Convert.ToInt32(lngVerticalType));
            }
            return pPrjCoordinateSys;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
        finally
        {
            // The factory's COM reference is released whether the method returns or throws. The
            // returned spatial reference is a separate object and is not released here.
            if (pSpatialRefFactory != null) if (System.Runtime.InteropServices.Marshal.IsComObject(pSpatialRefFactory)) System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRefFactory);
        }
    }

    /// <summary>
    /// 空間分析環境を作成する
    /// </summary>
    /// <param name="lngGeoType"></param>
    /// <param name="lngVerticalType"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geometry.ISpatialReference CreateSR(esriSRGeoCS3Type lngGeoType, esriSRVerticalCSType lngVerticalType = default(esriSRVerticalCSType))
    {
        // Same flow as the projected overload, but builds a geographic coordinate system from the
        // enum code.
        ISpatialReferenceFactory4 pSpatialRefFactory = null;
        try
        {
            Type factoryType = typeof(SpatialReferenceEnvironmentClass);
            pSpatialRefFactory = (ISpatialReferenceFactory4)Activator.CreateInstance(factoryType);

            ISpatialReference3 pPrjCoordinateSys =
                (ISpatialReference3)pSpatialRefFactory.CreateGeographicCoordinateSystem(System.Convert.ToInt32(lngGeoType));

            // As in the projected overload, a vertical system is added only for a non-zero code.
            if (lngVerticalType > 0)
            {
                pPrjCoordinateSys.VerticalCoordinateSystem = pSpatialRefFactory.CreateVerticalCoordinateSystem(System.Convert.ToInt32(lngVerticalType));
            }
            return pPrjCoordinateSys;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
        finally
        {
            if (pSpatialRefFactory != null) if (System.Runtime.InteropServices.Marshal.IsComObject(pSpatialRefFactory)) System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRefFactory);
        }
    }

    /// <summary>
    /// 垂直ＣＳを作成する
    /// </summary>
    /// <param name="lngVerticalType"></param>
    /// <returns></returns>
    public ESRI.ArcGIS.Geometry.IVerticalCoordinateSystem CreateVCS(esriSRVerticalCSType lngVerticalType)
    {
        // Returns only a vertical coordinate system for the given code; the factory is released in
        // the finally block.
        ISpatialReferenceFactory4 pSpatialRefFactory = null;
        try
        {
            Type factoryType = typeof(SpatialReferenceEnvironmentClass);
            pSpatialRefFactory = (ISpatialReferenceFactory4)Activator.CreateInstance(factoryType);

            return pSpatialRefFactory.CreateVerticalCoordinateSystem(System.Convert.ToInt32(lngVerticalType));
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
        finally
        {
            if (pSpatialRefFactory != null) if (System.Runtime.InteropServices.Marshal.IsComObject(pSpatialRefFactory)) System.Runtime.InteropServices.Marshal.ReleaseComObject(pSpatialRefFactory);
        }

    }

    /// <summary>
    /// 空間参照にXY領域を作成する
    /// </summary>
    /// <param name="pSR"></param>
    /// <returns></returns>
    public bool CreateXYDomain(ref ESRI.ArcGIS.Geometry.ISpatialReference pSR)
    {
        // Gives a spatial reference its default XY resolution and an XY domain. The object is
        // changed in place, so the ref keyword does not replace the caller's reference.
        try
        {
            ISpatialReferenceResolution pSRResolution = (ISpatialReferenceResolution)pSR;
            // The resolution is set before the domain is built from the coordinate system's
            // horizon; these are the two steps that fill in the XY domain.
            pSRResolution.SetDefaultXYResolution();
            pSRResolution.ConstructFromHorizon();

            return true;
        }
        catch (System.Runtime.InteropServices.COMException)
        {
            throw;
        }
        catch (Exception ex)
        {
            throw;
        }
    }

    /// <summary>
    /// Query and spatial filter objects that are created with each clsGDB instance.
    /// </summary>
    private ESRI.ArcGIS.Geodatabase.ISpatialFilter m_pSFilter = new ESRI.ArcGIS.Geodatabase.SpatialFilterClass();
    private ESRI.ArcGIS.Geodatabase.IQueryFilter m_pQFilter = new ESRI.ArcGIS.Geodatabase.QueryFilterClass();


	/// <summary>
	/// シェープフィールドに作成すつ空間インデックスを再構築する
	/// </summary>
	/// <param name="fc"></param>
	/// <param name="gridOneSize"></param>
	/// <param name="gridTwoSize"></param>
	/// <param name="gridThreeSize"></param>
	public void RebuildSpatialIndex(ESRI.ArcGIS.Geodatabase.IFeatureClass fc, double gridOneSize = 0, double gridTwoSize = 0, double gridThreeSize = 0)
    {
        // Rebuilds the shape field's spatial index with three grid levels, for file geodatabases
        // only. Any exception is caught and dropped, so the method never throws and gives no
        // result.
        try
        {
            //ファイルジオデータベース以外の場合はGRIDレベルの設定を行わない
            var pws = ((ESRI.ArcGIS.Geodatabase.IDataset)fc).Workspace;
            // Only local database workspaces go on; SDE and shapefile workspaces leave the method
            // with no change.
            if (pws.Type != esriWorkspaceType.esriLocalDatabaseWorkspace)
            {
                return;
            }
            // Personal and file geodatabases are both local databases, so the ".gdb" extension
            // check keeps only file geodatabases. For example, a path ending in ".mdb" returns
            // here.
            if (System.IO.Path.GetExtension(pws.PathName).ToLower() != ".gdb")
            {
                return;
            }

            //シェープフィールドの空間インデックスを削除する
            var pIndexes = fc.Indexes;
            var strShpFldN = fc.ShapeFieldName;
            // Only the first index found on the shape field is deleted, before the new one is
            // added.
            var pEnumIdx = pIndexes.FindIndexesByFieldName(strShpFldN);
            pEnumIdx.Reset();
            ESRI.ArcGIS.Geodatabase.IIndex pIndex = pEnumIdx.Next();
            if (pIndex != null)
            {
                fc.DeleteIndex(pIndex);
            }

            //空間インデックスを作成する
            var idx = fc.FindField(strShpFldN);  //シェープフィールドのインデックス番号を取得
                                                 //IFieldを作成
            var pFs = fc.Fields;
            // The shape field is cloned so that its geometry definition can be edited without
            // changing the class's live field.
            ESRI.ArcGIS.Geodatabase.IField f = pFs.get_Field(idx);
            ESRI.ArcGIS.esriSystem.IClone pClone = f as ESRI.ArcGIS.esriSystem.IClone;
            ESRI.ArcGIS.esriSystem.IClone pClone2 = pClone.Clone();
            ESRI.ArcGIS.Geodatabase.IField pField = pClone2 as ESRI.ArcGIS.Geodatabase.IField;
            //空間インデックスレベルを設定する
            var pGDef = pField.GeometryDef;
            var pGDefEdit = pGDef as ESRI.ArcGIS.Geodatabase.IGeometryDefEdit;
            // Three grid levels are set from the arguments in order. With the defaults, all three
            // sizes are 0.
            pGDefEdit.GridCount_2 = 3;
            pGDefEdit.set_GridSize(0, gridOneSize);
            pGDefEdit.set_GridSize(1, gridTwoSize);
            pGDefEdit.set_GridSize(2, gridThreeSize);
            //IFieldsを作成
            ESRI.ArcGIS.Geodatabase.IIndex fIndex = new ESRI.ArcGIS.Geodatabase.IndexClass();
            ESRI.ArcGIS.Geodatabase.IIndexEdit pIndexEdit = fIndex as ESRI.ArcGIS.Geodatabase.IIndexEdit;
            // The index name is the shape field name plus "_Index", so a field named "Shape" gives
            // "Shape_Index".
            pIndexEdit.Name_2 = strShpFldN + "_Index";
            pIndexEdit.IsAscending_2 = true;
            pIndexEdit.IsUnique_2 = false;
            ESRI.ArcGIS.Geodatabase.IFields pFields = new ESRI.ArcGIS.Geodatabase.FieldsClass();
            ESRI.ArcGIS.Geodatabase.IFieldsEdit pFieldsEdit = pFields as ESRI.ArcGIS.Geodatabase.IFieldsEdit;
            // The index holds only the cloned shape field, which carries the new grid settings.
            pFieldsEdit.AddField(pField);
            pIndexEdit.Fields_2 = pFields;

            // Adding the index applies the new grid sizes to the class.
            fc.AddIndex(fIndex);
        }
        catch (Exception ex)
        {

        }
    }
}
