/*
 * Exposes a SIMA file import as a geoprocessing tool. ParameterInfo declares six parameters in a
 * fixed order. Validate fills in defaults and rejects bad inputs while the user edits them, and
 * Execute reads the same six values by index and hands them to the Importer. Validate caches the
 * parameter definitions in m_Parameters, and both methods pass that cache to InternalValidate for
 * the framework's own checks. The output workspace's factory ProgID picks the output kind:
 * shapefile folders are refused in Validate and rejected again in Execute. One GP utilities COM
 * object is created per instance and released in the finalizer.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;

using ESRI.ArcGIS.DataSourcesFile;
using ESRI.ArcGIS.Geodatabase;
using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;
using ESRI.ArcGIS.Geoprocessing;
using OBVOZO.ArcGIS.SIMAConverter;
using OBVOZO.ArcGIS.GPJPDataCnv;
using UtlString = OBVOZO.ArcGIS.GPJPDataCnv.UtlString;


namespace OBVOZO.ArcGIS.GPTool
{
	public class SIMAImporterFunction : IGPFunction 
	{
		/// <summary>
		/// Null until the first Validate call fills it from ParameterInfo; Execute passes it to
		/// InternalValidate as the list of definitions to check against.
		/// </summary>
		private IArray m_Parameters;
		/// <summary>
		/// FullName passes this string to GetFunctionName, so the tool is looked up by this value.
		/// </summary>
		private string m_ToolName = "SIMAtoGeodatabase";
		private string m_MetaDataFile = "SIMAtoGeodatabase.xml";
		private IGPUtilities3 m_GPUtilities = null;

		public SIMAImporterFunction()
		{
			Type t = typeof(GPUtilitiesClass);
			// Created through Activator from the coclass type; the one instance is reused by
			// Validate and Execute for packing and unpacking parameter values.
			m_GPUtilities = System.Activator.CreateInstance(t) as IGPUtilities3;
		}
		~SIMAImporterFunction()
		{
			// Releases the reference at finalization, and only when the field actually holds a COM
			// object.
			if (Marshal.IsComObject(m_GPUtilities)) Marshal.ReleaseComObject(m_GPUtilities);
		}

		#region IGPFunction メンバ
		// ツールの内部名
		public string Name 
		{
			get
			{
				return m_ToolName;
			}
		}

		// ツールの表示名
		public string DisplayName 
		{
			get
			{
				return "SIMA → ジオデータベース （SIMA to Geodatabase）";
			}
		}

		// 入力・出力パラメータ
		public ESRI.ArcGIS.esriSystem.IArray ParameterInfo 
		{
			// Builds a new array on every read. The order of the Add calls fixes the indices 0 to
			// 5 that Validate and Execute use with get_Element, so reordering them here breaks
			// both methods.
			get
			{
				IGPParameterEdit	param;
				IArray parameters = new ArrayClass();

				//----------------------------
				// 入力ＳＩＭＡファイル
				//----------------------------
				param					= new GPParameterClass();
				param.DataType			= new DEFileTypeClass();
				param.Value				= new DEFileClass();
				param.Direction			= esriGPParameterDirection.esriGPParameterDirectionInput;
				param.DisplayName		= "入力 SIMA ファイル";
				param.Name				= "input_file";
				param.ParameterType		= esriGPParameterType.esriGPParameterTypeRequired;
				IGPFileDomain fileDomain= new GPFileDomainClass();
				// The file domain limits selection to the sim extension.
				fileDomain.AddType("sim");
				param.Domain			= fileDomain as IGPDomain;
				parameters.Add(param);

				//----------------------------
				// 出力ジオデータベース
				//----------------------------
				param					= new GPParameterClass();
				param.DataType			= new DEWorkspaceTypeClass();
				param.Value				= new DEWorkspaceClass();
				param.Direction			= esriGPParameterDirection.esriGPParameterDirectionInput;
				param.DisplayName		= "出力ジオデータベース";
				param.Name				= "output_ws";
				param.ParameterType		= esriGPParameterType.esriGPParameterTypeRequired;
				parameters.Add(param);

				//----------------------------
				// 出力フィーチャクラス名
				//----------------------------
				param					= new GPParameterClass();
				param.DataType			= new GPStringTypeClass();
				param.Value				= new GPStringClass();
				// Declared with Output direction although it is a plain string; Validate fills it
				// from the input file name when it is left empty.
				param.Direction			= esriGPParameterDirection.esriGPParameterDirectionOutput;
				param.DisplayName		= "出力フィーチャクラス名";
				param.Name				= "output_pfx";
				param.ParameterType		= esriGPParameterType.esriGPParameterTypeRequired;
				parameters.Add(param);
				//----------------------------
				// 入力空間参照
				//----------------------------
				param					= new GPParameterClass();
				// No initial Value is set; when it is left empty, Validate packs an unknown
				// coordinate system into it.
				param.DataType			= new GPCoordinateSystemTypeClass();
				param.Direction			= esriGPParameterDirection.esriGPParameterDirectionInput;
				param.DisplayName		= "空間参照";
				param.Name				= "input_coord";
				param.ParameterType		= esriGPParameterType.esriGPParameterTypeOptional;
				parameters.Add(param);

				//----------------------------
				// 出力フィーチャクラスにZ値を含む
				//----------------------------
				param					= new GPParameterClass();
				param.DataType			= new GPBooleanTypeClass();
				IGPBoolean boolValue	= new GPBooleanClass();
				// Z values default to on, while the simplify flag below keeps the GPBooleanClass
				// default.
				boolValue.Value			= true;
				param.Value				= boolValue as IGPValue;
				param.Direction			= esriGPParameterDirection.esriGPParameterDirectionInput;
				param.DisplayName		= "出力フィーチャクラスにZ値を含む";
				param.Name				= "chk_z";
				param.ParameterType		= esriGPParameterType.esriGPParameterTypeOptional;
				parameters.Add(param);

				//----------------------------
				// ジオメトリの修正
				//----------------------------
				param					= new GPParameterClass();
				param.DataType			= new GPBooleanTypeClass();
				boolValue				= new GPBooleanClass();
				param.Value				= boolValue as IGPValue;
				param.Direction			= esriGPParameterDirection.esriGPParameterDirectionInput;
				param.DisplayName		= "ジオメトリの修正";
				param.Name				= "chk_simplify";
				param.ParameterType		= esriGPParameterType.esriGPParameterTypeOptional;
				parameters.Add(param);

				return parameters;
			}
		}

		public IGPMessages Validate(
			ESRI.ArcGIS.esriSystem.IArray paramvalues,
			bool updateValues,
			ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr)
		{

			// ParameterInfo creates new objects on each read, so the definitions are cached once
			// here for InternalValidate.
			if(m_Parameters == null)
			{
				m_Parameters = ParameterInfo;
			}

			IGPMessages uMsgs = new GPMessagesClass(); 
			uMsgs.InitializeMessages(paramvalues.Count);

			//------------------------
			// 入力ＳＩＭＡファイル
			//------------------------
			IGPParameter param	= paramvalues.get_Element(0) as IGPParameter;
			IGPValue simaFile	= param.Value;
			string srcLocaleVal	= param.Value.GetAsText();
			string pfx;

			// The feature class name is defaulted only when an input file has been chosen.
			if(!string.IsNullOrEmpty(srcLocaleVal))
			{
				//------------------------
				// 出力フィーチャクラス名
				//------------------------
				param				= paramvalues.get_Element(2) as IGPParameter;
				pfx					= param.Value.GetAsText().Trim();
				if(string.IsNullOrEmpty(pfx))
				{
					// ファイル名の取り出し（パスを除く）
					pfx				= System.IO.Path.GetFileNameWithoutExtension(srcLocaleVal);
					UtlString utlStr= new UtlString();

					// Each character at a position where IsKigo returns true is replaced by an
					// underscore. Remove followed by Insert keeps the length unchanged, so the
					// loop bound and index stay valid.
					for(int i=0; i<pfx.Length; i++)
					{
						if(utlStr.IsKigo(pfx, i))
						{
							pfx		= pfx.Remove(i, 1);
							pfx		= pfx.Insert(i, "_");
						}
					}

					IGPString strValue = new GPStringClass();
					strValue.Value	= pfx;
					// Written back into parameter 2 so that the derived name appears as the
					// parameter's value.
					m_GPUtilities.PackGPValue(strValue as IGPValue, param);
				}
			}

			//------------------------
			// 出力ジオデータベース
			//------------------------
			param					= paramvalues.get_Element(1) as IGPParameter;
			string dstLocaleVal		= param.Value.GetAsText().Trim();
			// Unpacked before the emptiness check; its ProgID is read only when the text is
			// present.
			IDEWorkspace dstWorkspace= m_GPUtilities.UnpackGPValue((object)param) as IDEWorkspace;

			if(!string.IsNullOrEmpty(dstLocaleVal))
			{
				string typID	= dstWorkspace.WorkspaceFactoryProgID;
				// An empty factory ProgID or a shapefile workspace means a folder was chosen. That
				// case is reported as an error on parameter 1 and returns at once, skipping the
				// remaining checks.
				if(string.IsNullOrEmpty(typID) ||
					typID.Contains("ShapefileWorkspace"))
				{
					uMsgs.ReplaceError(1, -1, "フォルダーには出力できません:" + dstLocaleVal);
					return uMsgs;
				}
			}

			//------------------------
			// 出力フィーチャクラス名
			//------------------------
			param				= paramvalues.get_Element(2) as IGPParameter;
			pfx					= param.Value.GetAsText().Trim();
			// A name typed by the user is not rewritten here; any character that IsKigo flags
			// produces an error on parameter 2 instead.
			if(!string.IsNullOrEmpty(pfx))
			{
				UtlString utlStr= new UtlString();
				for(int i=0; i<pfx.Length; i++)
				{
					if(utlStr.IsKigo(pfx, i))
					{
						uMsgs.ReplaceError(2, -1, "「出力データ名」に使用できない文字が含まれています");
						return uMsgs;
					}
				}

				if(!string.IsNullOrEmpty(dstLocaleVal))
				{
					IWorkspace2 outWS	= null;
					IFeatureClass chkfc	= null;
					ChkFc fc			= new ChkFc();
					try
					{
						// Opens the chosen workspace and looks for a feature class named with the
						// _A01 suffix. For example, the name parcel is checked as parcel_A01, and
						// finding it reports a conflict.
						outWS			= fc.DEWS_WS(dstWorkspace, dstLocaleVal);
						chkfc			= fc.OpenFC(outWS, pfx + "_A01");
						if(null != chkfc)
						{
							uMsgs.ReplaceError(2, -1, "出力フィーチャクラスが既に存在しています");
							return uMsgs;
						}
					}
					finally
					{
						// The finally block runs on both the early return and normal exit, so the
						// opened feature class and workspace are released on each Validate call.
						if(null != chkfc)
						{
							if (Marshal.IsComObject(chkfc)) Marshal.ReleaseComObject(chkfc);
							chkfc			= null;
						}
						if(null != outWS)
						{
							fc.CloseWorkspace(outWS);
							if (Marshal.IsComObject(outWS)) Marshal.ReleaseComObject(outWS);
							outWS			= null;
						}
					}
				}
			}

			//----------------------------
			// 入力空間参照
			//----------------------------
			param					= paramvalues.get_Element(3) as IGPParameter;
			IGPValue ipValue		= m_GPUtilities.UnpackGPValue((object)param);
			IGPCoordinateSystem ipSRef = ipValue as IGPCoordinateSystem;
			// An empty coordinate system is replaced with an unknown one; Execute later treats a
			// reference named Unknown as no reference.
			if(null == ipSRef)
			{
				ipSRef				= new GPCoordinateSystemClass();
				ipSRef.SpatialReference = new UnknownCoordinateSystemClass();
				m_GPUtilities.PackGPValue(ipSRef as IGPValue, param);
			}

			// The framework's own checks run last, after the defaults above have been packed, so
			// they see the filled-in values.
			IGPMessages returnMsg = m_GPUtilities.InternalValidate(m_Parameters, paramvalues, updateValues, true, envMgr);
			IGPMessage errMsg = returnMsg as IGPMessage;
			if(errMsg.IsError())
				return returnMsg;

			return returnMsg;
		}

		// ツール処理
		public void Execute(
			ESRI.ArcGIS.esriSystem.IArray paramvalues,
			ESRI.ArcGIS.esriSystem.ITrackCancel TrackCancel,
			ESRI.ArcGIS.Geoprocessing.IGPEnvironmentManager envMgr,
			ESRI.ArcGIS.Geodatabase.IGPMessages message)
		{

			// Parameters are validated again at run time, because Execute can be called without
			// the dialog. Any error stops the run, and the messages are copied to the output.
			IGPMessages returnMsg		= m_GPUtilities.InternalValidate(m_Parameters, paramvalues, false, false, envMgr);
			IGPMessage errMsg			= returnMsg as IGPMessage;
			if(errMsg.IsError())
			{
				message.AddMessages(returnMsg);
				return;
			}

			// Any exception raised while reading parameters or during the import, including the
			// invalid workspace case, is turned into a single error message by the catch below.
			try
			{
				OBVOZO.ArcGIS.SIMAConverter.Importer	importer			= new Importer();
				IGPParameter param		= paramvalues.get_Element(0) as IGPParameter;
				string inFile			= param.Value.GetAsText();

				param					= paramvalues.get_Element(1) as IGPParameter;
				string outLocale		= param.Value.GetAsText();
				IGPValue ipValue		= m_GPUtilities.UnpackGPValue((object)param);
				IDEWorkspace outWS		= ipValue as IDEWorkspace;
				// OUT_SHP is only a starting value; every branch below either replaces it or
				// throws.
				OutTypeEnum outType		= OutTypeEnum.OUT_SHP;
				if(outWS.WorkspaceFactoryProgID.Contains("AccessWorkspace"))
				{
					outType				= OutTypeEnum.OUT_GDB;
				}
				else if(outWS.WorkspaceFactoryProgID.Contains("FileGDBWorkspace"))
				{
					outType				= OutTypeEnum.OUT_FGDB;
				}
				else if(outWS.WorkspaceFactoryProgID.Contains("SdeWorkspace"))
				{
					outType				= OutTypeEnum.OUT_SDE;
				}
				else
				{
					throw new Exception("無効な出力ワークスペースが指定されました");
				}

				param					= paramvalues.get_Element(2) as IGPParameter;
				string outName			= param.Value.GetAsText().Trim();

				param					= paramvalues.get_Element(3) as IGPParameter;
				ipValue					= m_GPUtilities.UnpackGPValue(param);
				IGPCoordinateSystem ipSRef		= ipValue as IGPCoordinateSystem;
				ISpatialReference ipSRefVal		= null;
				if(null != ipSRef)
				{
					if(null != ipSRef.SpatialReference)
					{
						// A null reference and a reference named Unknown (case-insensitive) both
						// leave ipSRefVal null, so the importer receives no spatial reference.
						if(!ipSRef.SpatialReference.Name.Equals("Unknown",
							System.StringComparison.CurrentCultureIgnoreCase))
						{
							ipSRefVal			= ipSRef.SpatialReference;
						}
					}
				}

				param					= paramvalues.get_Element(4) as IGPParameter;
				ipValue					= m_GPUtilities.UnpackGPValue(param);
				// Direct casts are used here: a value that is not a GP boolean throws
				// InvalidCastException, which the outer catch reports.
				IGPBoolean boolValue	= (IGPBoolean)ipValue;
				importer.WithZ			= boolValue.Value;

				param					= paramvalues.get_Element(5) as IGPParameter;
				ipValue					= m_GPUtilities.UnpackGPValue(param);
				boolValue				= (IGPBoolean)ipValue;
				importer.Simplify		= boolValue.Value;

				try
				{
					// Enables cancelling by click or key press, and the tracker goes to the
					// importer only when it has a progressor. If any of this throws, TrackCancel
					// is set to null so the outer catch does not call Cancel on it.
					TrackCancel.CancelOnClick = true;
					TrackCancel.CancelOnKeyPress = true;
					if(null != TrackCancel.Progressor)
						importer.TrackCancel = TrackCancel;
				}
				catch(Exception)
				{
					TrackCancel			= null;
				}

				// Geodatabase outputs are addressed by the path text from parameter 1, whereas SDE
				// outputs are given the workspace's connection properties instead.
				if(OutTypeEnum.OUT_SDE != outType)
				{
					importer.Execute(inFile, outLocale, outType, ipSRefVal, outName);
				}
				else
				{
					importer.Execute(inFile, outWS.ConnectionProperties, ipSRefVal, outName);
				}
			}
			catch(Exception ex)
			{
				// Cancels the tracker, when one is still held, before reporting the exception text
				// as an error with code -1.
				if(null != TrackCancel)
					TrackCancel.Cancel();
				message.AddError(-1, ex.Message);
			}
		}

		public IName FullName 
		{
			get
			{
				// Resolves the tool's name object from the function factory using m_ToolName.
				IGPFunctionFactory funcFactory	= new GPFunctionFactory();
				return funcFactory.GetFunctionName(m_ToolName) as IName;
			}
		}

		public System.Object GetRenderer(IGPParameter pParam) 
		{
			// No custom renderer is supplied for any parameter.
			return null;
		}

		public int HelpContext 
		{
			get
			{
				return 0;
			}
		}

		public string HelpFile 
		{
			get
			{
				return "";
			}
		}

		// ツールのライセンス状態の取得に使用されます
		public bool IsLicensed() 
		{
			// No license check is made; the tool always reports itself as licensed.
			return true;
		}

		public string MetadataFile 
		{
			get 
			{
				return m_MetaDataFile;
			}
		}

		public UID DialogCLSID 
		{
			get
			{
				// Returning null means no custom dialog class is supplied.
				return null;
			}
		}
		#endregion
	}
}
