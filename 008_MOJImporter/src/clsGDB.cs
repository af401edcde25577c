/*
 * Opens or creates Access-based personal geodatabases, file geodatabases and SDE connections, and
 * then creates or opens the feature datasets, feature classes, annotation classes and tables
 * inside them. It also builds field sets and spatial references. Every workspace method returns an
 * IWorkspace2, which the dataset, class and table methods take as their first argument, so a
 * workspace must be obtained first. The personal and file GDB open methods, and the feature
 * dataset, feature class and table open methods, catch exceptions and return null. The Find and
 * Create methods treat that null as "not present" before they create anything. CreateBasicFields
 * produces an IFields that CreateFeatureClass or CreateTable can consume.
 */
using System;
using System.IO;

using System.Runtime.InteropServices;

// ESRIObjectのオープン
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.Geodatabase;

using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Display;
using ESRI.ArcGIS.Carto;

public partial class clsGDB
{
    private ISpatialFilter m_pSFilter = new SpatialFilterClass();
    private IQueryFilter m_pQFilter = new QueryFilterClass();

    // ラスタのパラメータ
    public struct RasterPrms
    {
        public int intBands;
        public rstPixelType enmPixelType;
        public double dblOriginX;
        public double dblOriginY;
        public double dblCellSizeX;
        public double dblCellSizeY;
    }

    // パーソナルGDBを開く
    public IWorkspace2 OpenGDB(string strGdbPath, string strGdbName)
    {
        try{
            // The folder and name are joined with a single backslash, e.g. "C:\data" and "a.mdb"
            // give "C:\data\a.mdb".
            string strFullPath = strGdbPath + "\\" + strGdbName;

            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass);
            IWorkspaceFactory workspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            // If the file cannot be opened as an Access workspace, OpenFromFile throws a
            // COMException, which the catch below turns into null.
            IWorkspace pWorkspace2 = workspaceFactory.OpenFromFile(strFullPath, 0);

            IWorkspace2 pWorkspace = (IWorkspace2)pWorkspace2;

            return pWorkspace;
        }
        catch (System.Runtime.InteropServices.COMException e)    //ファイルがない
        {
            // Null is the only failure signal; callers cannot tell a missing file from one that
            // exists but failed to open.
            return null;
        }
            
    }

    // パーソナルGDBを照合する
    public IWorkspace2 FindGDB(string strGdbPath, string strGdbName)
    {
        IWorkspace2 pWorkspace;
        pWorkspace = OpenGDB(strGdbPath, strGdbName);
        if (pWorkspace != null)
        {
            return pWorkspace;
        }

        // Creation is attempted only after opening failed. If the file exists but would not open,
        // CreateGDB returns null, so FindGDB returns null as well.
        pWorkspace = CreateGDB(strGdbPath, strGdbName);
        return pWorkspace;
    }

    // パーソナルGDBを作成する
    public IWorkspace2 CreateGDB(string strGdbPath, string strGdbName)
    {
        string strFullPath = strGdbPath + "\\" + strGdbName;

        // An existing file is never overwritten; the caller gets null instead of a workspace.
        if (File.Exists(strFullPath) == true)
        {
            return null;
        }

        Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactoryClass); 
        IWorkspaceFactory workspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
        // Create receives folder and name separately and returns only a workspace name object, not
        // an open workspace. No connection properties are given, and the window handle is 0.
        IWorkspaceName workspaceName = workspaceFactory.Create(strGdbPath, strGdbName, null, 0);
                                                
        IName name = (IName)workspaceName;

        // Opening the name object is what yields the usable workspace for the new database.
        IWorkspace2 pWorkspace = (IWorkspace2)name.Open();

        return pWorkspace;
    }
    
    // FILE GDBを開く
    public IWorkspace2 OpenFGDB(string strGdbPath, string strGdbName)
    {
        try
        {
            string strFullPath = strGdbPath + "\\" + strGdbName;
            // Same flow as OpenGDB, but with the file geodatabase factory, so strGdbName is
            // expected to name the .gdb location.
            Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass);
            IWorkspaceFactory workspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
            IWorkspace pWorkspace = workspaceFactory.OpenFromFile(strFullPath, 0);
            IWorkspace2 pWorkspace2 = (IWorkspace2)pWorkspace;
            return pWorkspace2;
        }
        catch (System.Runtime.InteropServices.COMException e)     //ファイルがない
        {
            return null;
        }
    }

    // ファイルGDBを照合する
    public IWorkspace2 FindFGDB(string strGdbPath, string strGdbName)
    {
        IWorkspace2 pWorkspace;
        pWorkspace = OpenFGDB(strGdbPath, strGdbName);
        if (pWorkspace != null)
        {
            return pWorkspace;
        }

        // Same fallback as FindGDB: create only when opening returned null.
        pWorkspace = CreateFGDB(strGdbPath, strGdbName);
        return pWorkspace;
    }

    // ファイルGDBを作成する
    public IWorkspace2 CreateFGDB(string strGdbPath, string strGdbName)
    {
        string strFullPath = strGdbPath + "\\" + strGdbName;

        if (File.Exists(strFullPath) == true)
        {
            return null;
        }
        Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass); 
        IWorkspaceFactory workspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
        // As with the personal GDB, Create returns a name that must be opened before use.
        IWorkspaceName workspaceName = workspaceFactory.Create(strGdbPath, strGdbName, null, 0);

        IName name = (IName)workspaceName;
        IWorkspace2 pWorkspace = (IWorkspace2)name.Open();
        return pWorkspace;
    }

    // SDE DBを開く
    public struct SDEPrms
    {
        public String SERVER;
        public String INSTANCE;
        public String DATABASE;
        public String USER;
        public String PASSWORD;
        public String VERSION;
    }
    /// <summary>
    /// Copies each struct field into a property set under the identical key name, then delegates to
    /// the property-set overload.
    /// </summary>
    public IWorkspace2 OpenSDE(SDEPrms pPrms)
    {
        IPropertySet pSdeProps = new PropertySetClass();
        pSdeProps.SetProperty("SERVER",pPrms.SERVER);
        pSdeProps.SetProperty("INSTANCE",pPrms.INSTANCE);
        pSdeProps.SetProperty("DATABASE",pPrms.DATABASE);
        pSdeProps.SetProperty("USER",pPrms.USER);
        pSdeProps.SetProperty("PASSWORD",pPrms.PASSWORD);
        pSdeProps.SetProperty("VERSION", pPrms.VERSION);
        return OpenSDE(pSdeProps);
    }
    public IWorkspace2 OpenSDE(IPropertySet pSDEProperty)
    {
        Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass);
        IWorkspaceFactory workspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
        // No try/catch here, so a failed connection surfaces to the caller as an exception rather
        // than as null.
        IWorkspace2 pWorkspace = (IWorkspace2)workspaceFactory.Open(pSDEProperty, 0);

        return pWorkspace;
    }

    // SDE DBを開く
    public IWorkspace2 OpenSDE(System.String strConFile)
    {
        Type factoryType = typeof(ESRI.ArcGIS.DataSourcesGDB.SdeWorkspaceFactoryClass);
        IWorkspaceFactory workspaceFactory = (IWorkspaceFactory)Activator.CreateInstance(factoryType);
        // strConFile is the path of a connection file; as with the other SDE overload, errors
        // propagate.
        IWorkspace2 pWorkspace = (IWorkspace2)workspaceFactory.OpenFromFile(strConFile, 0);
        return pWorkspace;
    }

    // SDE DBを照合する
    public IWorkspace2 FindSDE(System.String strConFile)
    {
        IWorkspace2 pWorkspace;
        // Unlike FindGDB and FindFGDB, there is no create fallback; this only opens the
        // connection.
        pWorkspace = OpenSDE(strConFile);
        return pWorkspace;
    }
    public IWorkspace2 FindSDE(IPropertySet pProps)
    {
        IWorkspace2 pWorkspace;
        pWorkspace = OpenSDE(pProps);
        return pWorkspace;
    }
    /// <summary>
    /// Ends editing on a workspace; a null workspace is ignored.
    /// </summary>
    public void CloseWorkspace(IWorkspace2 pWS)
    {
        if (pWS != null)
        {
            IWorkspaceEdit pWorkspaceEdit = (IWorkspaceEdit)pWS;
            // The open edit operation is stopped first, then the edit session is ended with true,
            // which saves the edits.
            pWorkspaceEdit.StopEditOperation();
            pWorkspaceEdit.StopEditing(true);
        }
    }

}

public partial class clsGDB
{
    // フィーチャデータセット
    // フィーチャデータセットを開く
    public IFeatureDataset OpenFeatureDataset(IWorkspace2 pWS, string strDataset)
    {
        IFeatureWorkspace pFWS;

        try
        {
            // A null workspace returns null before the cast. Any exception below, such as an
            // unknown dataset name, also returns null.
            if (pWS == null)
            {
                return null;
            }

            pFWS = (IFeatureWorkspace)pWS;

            IFeatureDataset pFD = pFWS.OpenFeatureDataset(strDataset);
            return 	pFD;
        }
        catch(Exception e)
        {
            return null;
        }

    }
    // フィーチャデータセットを作成する
    public IFeatureDataset CreateFeatureDataset(IWorkspace2 pWS, string strDataset,ISpatialReference pSpatRef)
    {
        IFeatureWorkspace pFWS;

        if (pWS == null)
        {
            return null;
        }

        pFWS = (IFeatureWorkspace)pWS;

        // Not wrapped in try/catch, so a duplicate name or an invalid spatial reference throws to
        // the caller.
        IFeatureDataset pFD = pFWS.CreateFeatureDataset(strDataset, pSpatRef);

        return pFD;

    }

    // フィーチャークラスを開く
    public IFeatureClass OpenFeatureClass(IWorkspace2 pWS, string strName)
    {
        try
        {
            if (pWS == null)
            {
                return null;
            }

            IFeatureWorkspace pFWS = (IFeatureWorkspace)pWS;
            IFeatureClass pFC = pFWS.OpenFeatureClass(strName);
            return pFC;
        }
        catch (Exception e)
        {
            return null;
        }

    }

    // フィーチャークラスを削除
    public void DeleteFeatureClass(IWorkspace2 pWS, IFeatureClass pFC)
    {
        IDataset pDataset = (IDataset)pFC;
        // If the dataset reports it cannot be deleted, nothing happens and no error is raised; pWS
        // is not consulted.
        if (pDataset.CanDelete())
        {
            pDataset.Delete();
        }
    }

    // フィーチャークラスを作成する
    public IFeatureClass CreateFeatureClass(IWorkspace2 pWS, IFeatureDataset pFD, string strName,string strAlias, IFields pFields, string strConfigKeyword = "")
    {
        // A null or empty name returns null before any workspace access.
        if (strName == null || strName == "")
        {
            return null;
        }

        IFeatureClass pFC;

        // An existing class with this name is returned as it stands; pFields, pFD, strAlias and
        // strConfigKeyword are then ignored.
        pFC = OpenFeatureClass(pWS, strName);

        if (pFC != null)
        {
            return pFC;
        }

        if (pFields == null)
        {
            // With no fields supplied, the description's required fields are used.
            IObjectClassDescription pOjbClassDesc = new FeatureClassDescriptionClass();
            pFields = pOjbClassDesc.RequiredFields;
        }

        // SHAPE Field の検索
        string sShapeFieldName = "";
        // The first geometry-type field supplies the shape field name. If there is none, an empty
        // string is passed on.
        for (int i = 0; i <= pFields.FieldCount - 1; i++)
        {
            if (pFields.get_Field(i).Type == esriFieldType.esriFieldTypeGeometry)
            {
                sShapeFieldName = pFields.get_Field(i).Name;
                break;
            }
        }

        UID pUID = new UIDClass();
        // The class ID string makes rows of the new class plain simple features.
        pUID.Value = "esriGeoDatabase.Feature";

        // A null dataset creates the class directly in the workspace root; otherwise it is created
        // inside pFD and takes that dataset's spatial reference.
        if (pFD == null) // シェープを直接持っているフィーチャークラス
        {
            pFC = ((IFeatureWorkspace)pWS).CreateFeatureClass(strName, pFields, pUID, null, esriFeatureType.esriFTSimple, sShapeFieldName, strConfigKeyword);
        }
        else   // データセットの下に作成するフィーチャークラス
        {
            pFC = pFD.CreateFeatureClass(strName, pFields, pUID, null, esriFeatureType.esriFTSimple, sShapeFieldName, strConfigKeyword);
        }
        // The alias is applied after creation through the schema-edit interface; an empty or null
        // alias leaves the default.
        if (!string.IsNullOrEmpty(strAlias))
        {
            ((IClassSchemaEdit)pFC).AlterAliasName(strAlias);
        }

        return pFC;
    }

    // アノテーションフィーチャークラスを作成する。具体的な動きの説明はIAnnotationLayerFactory::CreateAnnotationLayeｒメソッドを参照
    public IFeatureClass CreateAnnoFClass(IWorkspace2 pWS, IFeatureDataset pFD, ISpatialReference2 pSR, string pAnnoFCName, string strAlias, double dblRefScale, double dblMaskSize)
    {
        // The factory builds a standalone annotation feature class from the collections prepared
        // below.
        IAnnotationLayerFactory pFact = new FDOGraphicsLayerFactoryClass();

        // レイヤープロパティを作成　引数１
        IAnnotateLayerPropertiesCollection pLayerProp = new AnnotateLayerPropertiesCollectionClass();
        // A single label-engine properties object defines the class's one annotation class.
        IAnnotateLayerProperties pIAnnoProp = new LabelEngineLayerPropertiesClass();
        pIAnnoProp.FeatureLayer = null;
        pIAnnoProp.GraphicsContainer = null;
        // Unplaced elements are kept, and features are not linked, so the annotation is stored on
        // its own rather than tied to source features.
        pIAnnoProp.CreateUnplacedElements = true;
        pIAnnoProp.DisplayAnnotation = true;          // アノテーションの属性テーブルへの格納のために必要
        pIAnnoProp.FeatureLinked = false;
        pIAnnoProp.LabelWhichFeatures = esriLabelWhichFeatures.esriAllFeatures;
        pIAnnoProp.UseOutput = true;
        pLayerProp.Add(pIAnnoProp);

        // TextSymbolの詳細を設定　引数２
        ILabelEngineLayerProperties2 pPrimary = (ILabelEngineLayerProperties2)pIAnnoProp;
        // The label engine's default symbol is cloned twice, so the two symbols below can be
        // changed independently of it and of each other.
        IClone pTxtSymClone = (IClone)pPrimary.Symbol;

        ISymbolCollection2 pSymCol = new SymbolCollectionClass();

        ITextSymbol p1TxtSym = (ITextSymbol)pTxtSymClone.Clone();           //縦用       
        ITextSymbol p2TxtSym = (ITextSymbol)pTxtSymClone.Clone();           //横用
        // One font object is assigned to both symbols.
        stdole.IFontDisp pFontDisp = (stdole.IFontDisp)new stdole.StdFontClass();
        pFontDisp.Name = "ＭＳ ゴシック";
        p1TxtSym.Font = pFontDisp;
        ICharacterOrientation pCharOri = (ICharacterOrientation)p1TxtSym;
        // Rotating CJK characters together with the top-left alignment sets up the vertical
        // symbol.
        pCharOri.CJKCharactersRotation = true;
        p1TxtSym.HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft;
        p1TxtSym.VerticalAlignment = esriTextVerticalAlignment.esriTVATop;

        // A halo mask is added only for a positive size; 0 or less leaves the symbol unmasked.
        if (dblMaskSize > 0)
        {
            IMask pMask = (IMask)p1TxtSym;
            pMask.MaskStyle = esriMaskStyle.esriMSHalo;
            pMask.MaskSize = dblMaskSize;
            p1TxtSym = (ITextSymbol)pMask;
        }

        // The vertical symbol is stored under ID 1 and the horizontal one under ID 2 in the symbol
        // collection passed to the factory.
        pSymCol.set_Symbol(1, (ISymbol)p1TxtSym);       //縦用

        p2TxtSym.Font = pFontDisp;
        pCharOri = (ICharacterOrientation)p2TxtSym;
        // CJK rotation is off and alignment is bottom-left for the horizontal symbol.
        pCharOri.CJKCharactersRotation = false;
        p2TxtSym.HorizontalAlignment = esriTextHorizontalAlignment.esriTHALeft;
        p2TxtSym.VerticalAlignment = esriTextVerticalAlignment.esriTVABottom;

        if (dblMaskSize > 0)
        {
            IMask pMask = (IMask) p2TxtSym;
            pMask.MaskStyle = esriMaskStyle.esriMSHalo;
            pMask.MaskSize = dblMaskSize;
            p2TxtSym = (ITextSymbol) pMask;
        }

        pSymCol.set_Symbol(2, (ISymbol)p2TxtSym);

        // 作成アノテーション縮尺設定を作成　引数 3
        IGraphicsLayerScale pGraphicLyrScale = new GraphicsLayerScaleClass();

        // 引数１　フィーチャワークスペース　（SDEではこのやり方でフィーチャクラスを作成する）
        IFeatureWorkspace pFWS = (IFeatureWorkspace)pWS;

        // 引数２　参照スケール
        pGraphicLyrScale.Units = esriUnits.esriMeters;
        // Text sizes are defined at this reference scale in metres; e.g. 2500 means symbols
        // display at their nominal size at 1:2500.
        pGraphicLyrScale.ReferenceScale = dblRefScale;

        // 引数３　ジオメトリ定義  引数としては何も入っていない。これを編集する必要がある
        IFeatureClassDescription pFCDesc = new AnnotationFeatureClassDescriptionClass();
        IObjectClassDescription pObjectClassDescription = (IObjectClassDescription)pFCDesc;
        IFields pDescFields = pObjectClassDescription.RequiredFields;
        // The annotation description's shape field is looked up by name, and its geometry
        // definition is edited in place so the new class receives pSR.
        IField pField = pDescFields.get_Field(pDescFields.FindField(pFCDesc.ShapeFieldName));
        IGeometryDefEdit pGDefEdit = (IGeometryDefEdit)pField.GeometryDef;
        pGDefEdit.SpatialReference_2 = (ISpatialReference)pSR;

        // アノテーションフィーチャクラスを作成
        pFact.CreateAnnotationLayer(pFWS, pFD, pAnnoFCName, (IGeometryDef)pGDefEdit, null, pLayerProp, pGraphicLyrScale, (ISymbolCollection)pSymCol, true, true, false, true,  null,"");

        // この時点でreadonlyなので、もう一度開く

        IFeatureWorkspace pFWS2 = (IFeatureWorkspace)pWS;
        // The class is reopened by name from the workspace, and the reopened instance receives the
        // alias and is returned.
        IFeatureClass pFC = pFWS2.OpenFeatureClass(pAnnoFCName);

        // As in CreateFeatureClass, the alias is set only when one is given.
        if (!string.IsNullOrEmpty(strAlias))
        {
            ((IClassSchemaEdit)pFC).AlterAliasName(strAlias);
        }

        return pFC;
    }
}

 // テーブル
public partial class clsGDB
{
    public ITable OpenTable(IWorkspace2 pWS, string strName)
    {
        ITable pTbl = null;

        // A null pWS casts to null, and the following call then throws a NullReferenceException.
        // That exception and any COM error, e.g. an unknown name, all end in a null return.
        try
        {
            IFeatureWorkspace pFWS = (IFeatureWorkspace)pWS;
            pTbl = pFWS.OpenTable(strName);

            return pTbl;
        }
        catch (System.Runtime.InteropServices.COMException e)
        {
            return null;
        }
        catch (Exception e)
        {
            return null;
        }
    }

    // テーブルを削除
    public void DeleteTable(IWorkspace2 pWS, ITable pTbl)
    {
        IDataset pDataset = (IDataset)pTbl;
        // As with feature classes, a table that cannot be deleted is left silently in place.
        if (pDataset.CanDelete())
        {
            pDataset.Delete();
        }
    }

    public ITable CreateTable(IWorkspace2 pWS, string strTableName,string strAlias, IFields pFields, string strConfigKeyword ="")
    {
        // Mirrors CreateFeatureClass: an empty name gives null, and an existing table of that name
        // is returned unchanged with the other arguments ignored.
        if (strTableName == null || strTableName == "")
        {
            return null;
        }
        ITable pTbl = OpenTable(pWS, strTableName);

        if (pTbl != null)
        {
            return pTbl;
        }

        if (pFields == null)
        {
            // Without supplied fields, the object class description's required fields are used.
            IObjectClassDescription pOCDesc = new ObjectClassDescriptionClass();
            pFields = pOCDesc.RequiredFields;
        }

        IFeatureWorkspace pFWS = (IFeatureWorkspace)pWS;
        UID pUID = new UIDClass();
        // The class ID makes the table a plain object class.
        pUID.Value = "esriGeoDatabase.Object";

        pTbl = pFWS.CreateTable(strTableName, pFields, pUID, null, strConfigKeyword);

        if (!string.IsNullOrEmpty(strAlias))
        {
            ((IClassSchemaEdit)pTbl).AlterAliasName(strAlias);
        }
        

        return pTbl;
    }

}

// フィールド系の関数
public partial class clsGDB
{
    // フィーチャクラス・テーブルの基本フィールド群を作成
    public IFields  CreateBasicFields( esriGeometryType shapeType, bool hasM, bool hasZ, ISpatialReference pSpaRef)
    {
        //OBJECTID
        IField pFld = new FieldClass();
        // The object ID field always comes first and is named OBJECTID.
        IFieldEdit pFieldEdit = (IFieldEdit)pFld;
        pFieldEdit.Name_2 = "OBJECTID";
        pFieldEdit.Type_2 = esriFieldType.esriFieldTypeOID;

        IFields pFlds = new FieldsClass();
        IFieldsEdit pFieldsEdit = (IFieldsEdit)pFlds;
        pFieldsEdit.AddField(pFld);

        // Shapeフィールド
        if (shapeType != esriGeometryType.esriGeometryNull)
        {
            // ジオメトリ定義
            IGeometryDef pGeoDef = new GeometryDefClass();
            IGeometryDefEdit pGeoDefEdit = (IGeometryDefEdit)pGeoDef;

            // The geometry definition takes the requested type, the M and Z flags and the spatial
            // reference as given; pSpaRef is stored without a null check.
            pGeoDefEdit.GeometryType_2 = shapeType;
             pGeoDefEdit.HasM_2 = hasM;
            pGeoDefEdit.HasZ_2 = hasZ;

            //空間参照
            pGeoDefEdit.SpatialReference_2 = pSpaRef;

            // フィールド
            pFld = new FieldClass();
            pFieldEdit = (IFieldEdit)pFld;
            pFieldEdit.Name_2 = "Shape";
            // The shape field is named Shape and is nullable. CreateFeatureClass finds it by its
            // geometry type, not by its name.
            pFieldEdit.IsNullable_2 = true;
            pFieldEdit.Type_2 = esriFieldType.esriFieldTypeGeometry;
            pFieldEdit.GeometryDef_2 = pGeoDef;

            // With esriGeometryNull, this block is skipped and the result holds only OBJECTID,
            // which suits CreateTable.
            pFieldsEdit.AddField(pFld);
        }

        return pFlds;
    }

	// フィールドを追加する　地物クラス、テーブル、地物データセットで共通
    public void AddField(ITable pTbl, string sFieldName, string sAliasName, bool isN, esriFieldType fieldType, int fieldLength = 0,int fieldPrecision = 0, int fieldScale = 0)
    {
        // Builds one field and adds it to an existing table's schema.
        IField pFld = new FieldClass();
        IFieldEdit pFldEdit = (IFieldEdit)pFld;

        // Name
        pFldEdit.Name_2 = sFieldName;

        // AliasName
        if (!string.IsNullOrEmpty(sAliasName))
        {
            // An empty alias leaves the alias unset.
            pFldEdit.AliasName_2 = sAliasName;
        }
        
        // Nullable
        pFldEdit.IsNullable_2 = isN; // NullableがONのフィールド

        // フィールドタイプの設定
        pFldEdit.Type_2 = fieldType;

        // フィールドタイプに合わせて、サイズの設定
        if (fieldLength > 0)
        {
            // A value of 0 or less leaves the property at its default. E.g. a text field with
            // fieldLength 50 gets length 50, while 0 keeps the type's default length; precision
            // and scale work the same way.
            pFldEdit.Length_2 = fieldLength;
        }
        if (fieldPrecision > 0)
        {
            pFldEdit.Precision_2 = fieldPrecision;
        }
        if (fieldScale > 0)
        {
            pFldEdit.Scale_2 = fieldScale;
        }

        // フィールドの書き込み
        pTbl.AddField(pFld);
    }
}

//　空間参照系の関数
public partial class clsGDB
{
	// 空間参照の作成
    public ISpatialReference CreateSR(int prjType, esriSRVerticalCSType lngVerticalType = default(esriSRVerticalCSType))
    {
        ISpatialReferenceFactory4 pSrFactory = null;

        try
        {
            Type factoryType = typeof(SpatialReferenceEnvironmentClass);
            // The factory is created through Activator, and the finally block releases it whether
            // creation succeeds or throws.
            pSrFactory = (ISpatialReferenceFactory4)Activator.CreateInstance(factoryType);

            // prjType is passed straight to the factory as a projected coordinate system code.
            ISpatialReference3 pSpat = (ISpatialReference3)pSrFactory.CreateProjectedCoordinateSystem(prjType);
            // The default argument is the enum's zero value, so calling without a vertical type
            // skips the vertical system.
            if (lngVerticalType > 0)
            {
                pSpat.VerticalCoordinateSystem = pSrFactory.CreateVerticalCoordinateSystem((int)lngVerticalType);
            }

            return pSpat;
        }
        finally
        {
            if (pSrFactory != null)
            {
                // Only the factory reference is released; the spatial reference already created is
                // returned to the caller.
                if (Marshal.IsComObject(pSrFactory)) Marshal.ReleaseComObject(pSrFactory);
            }
        }
    }

    // 空間参照の作成
    public IVerticalCoordinateSystem CreateVCS(esriSRVerticalCSType lngVerticalType)
    {
        ISpatialReferenceFactory4 pSrFactory = null;

        try
        {
            Type factoryType = typeof(SpatialReferenceEnvironmentClass);
            pSrFactory = (ISpatialReferenceFactory4)Activator.CreateInstance(factoryType);

            // Same factory lifecycle as CreateSR, but returns only the vertical coordinate system.
            return pSrFactory.CreateVerticalCoordinateSystem((int)lngVerticalType); 
        }
        finally
        {
            if (pSrFactory != null)
            {
                if (Marshal.IsComObject(pSrFactory)) Marshal.ReleaseComObject(pSrFactory);
            }
        }
    }

    // 空間参照のドメインを設定する。空間参照を作成した時と、エクスポートした時は、DefaultになっていないとGDBが処理をしないらしい
    public void CreateXYDomain(ref ISpatialReference pSR)
    {
        // The spatial reference is changed in place; the ref parameter itself is never reassigned.
        ISpatialReferenceResolution pSRRes = (ISpatialReferenceResolution)pSR;
        
        // calculates the default scaled resolution of the spatial reference using an approximated accuracy.
        pSRRes.SetDefaultXYResolution();
        
        // これをやっておかないと、ArcMapでラスタセルと合わないことがある(結果が浮動小数点の影響で境界上になることがあるらしい)
        pSRRes.ConstructFromHorizon();
    }
}
