' Imports cadastral survey text files into an ArcGIS geodatabase, as one implementation of
' IStrategyImporter. Callers first set the output type, the workspace path or connection
' properties, the input file list and the output name, then call Execute. Execute opens the target
' workspace through clsGDB into m_pWS and prepares the progress dialog. It then hands the input
' folder and area names to CreateEachGDB, which runs each file kind's reader module and builds
' that kind's tables and feature classes in the shared workspace. Reset clears the spatial
' reference and closes and releases the workspace; Execute calls it only at the end of a run that
' did not throw.
Imports ESRI.ArcGIS.Geodatabase				'ArcGIS Geodatabase ライブラリ
Imports ESRI.ArcGIS.Geometry                'ArcGIS 図形定義 ライブラリ
Imports ESRI.ArcGIS.DataSourcesFile         'ArcGIS データソース(ファイル) ライブラリ
Imports ESRI.ArcGIS.DataSourcesGDB			'ArcGIS データソース(地理データベース) ライブラリ
Imports ESRI.ArcGIS.esriSystem              'ArcGIS COM コンポーネント支援 ライブラリ
Imports System.Runtime.InteropServices      'COM ライブラリ

Public Class ChisekiImporter
	Implements IStrategyImporter

	''' <summary>
	''' Shared helper that opens, closes and indexes the workspace and its classes, used by Execute,
	''' CreateEachGDB and Reset.
	''' </summary>
	Private m_pGDB As New clsGDB
	''' <summary>
	''' Nothing until Execute finds a workspace, and Nothing again after Reset; every CreateEachGDB
	''' step writes through it.
	''' </summary>
	Private m_pWS As IWorkspace2 = Nothing

	Private m_OutType As OutTypeEnum = OutTypeEnum.OUT_GDB
	Private m_strInFile As New ArrayList
	Private m_strOutWS As String = ""
	Private m_pOutWSP As IPropertySet = Nothing
	Private m_strDS As String = ""
	Private m_strFC As String = ""
	Private m_pSR As ISpatialReference = Nothing
	Private m_OverWrite As Boolean = True
	Private m_Abort As Boolean = False
	Private m_TrackCancel As ITrackCancel = Nothing

	Public Property OutType() As OutTypeEnum Implements IStrategyImporter.OutType
		Get
			Return m_OutType
		End Get
		Set(ByVal pValue As OutTypeEnum)
			m_OutType = pValue
		End Set
	End Property

	''' <summary>
	''' Execute uses the folder of item 0 for every input and the extension-free name of each item
	''' as an area name; an empty list makes the read of item 0 throw.
	''' </summary>
	Public Property InFile() As ArrayList Implements IStrategyImporter.InFile
		Get
			Return m_strInFile
		End Get
		Set(ByVal pValue As ArrayList)
			m_strInFile = pValue
		End Set
	End Property

	Public Property OutWS() As String Implements IStrategyImporter.OutWS
		Get
			Return m_strOutWS
		End Get
		Set(ByVal pValue As String)
			m_strOutWS = pValue
		End Set
	End Property

	''' <summary>
	''' Read only for OUT_SDE, and only when OutWS is an empty string.
	''' </summary>
	Public Property OutWSP() As IPropertySet Implements IStrategyImporter.OutWSP
		Get
			Return m_pOutWSP
		End Get
		Set(ByVal pValue As IPropertySet)
			m_pOutWSP = pValue
		End Set
	End Property

	Public Property OutDS() As String Implements IStrategyImporter.OutDS
		Get
			Return m_strDS
		End Get
		Set(ByVal pValue As String)
			m_strDS = pValue
		End Set
	End Property

	Public Property OutFC() As String Implements IStrategyImporter.OutFC
		Get
			Return m_strFC
		End Get
		Set(ByVal pValue As String)
			m_strFC = pValue
		End Set
	End Property

	''' <summary>
	''' Stored in m_pSR, which Reset sets back to Nothing, so a value set before one run does not
	''' survive into the next.
	''' </summary>
	Public Property OutPrj() As ISpatialReference Implements IStrategyImporter.OutPrj
		Get
			Return m_pSR
		End Get
		Set(ByVal pValue As ISpatialReference)
			m_pSR = pValue
		End Set
	End Property

	Public WriteOnly Property OverWrite() As Boolean Implements IStrategyImporter.OverWrite
		Set(ByVal Value As Boolean)
			m_OverWrite = Value
		End Set
	End Property

	Public WriteOnly Property Abort() As Boolean Implements IStrategyImporter.Abort
		Set(ByVal Value As Boolean)
			m_Abort = Value
		End Set
	End Property

	Public WriteOnly Property TrackCancel() As ITrackCancel Implements IStrategyImporter.TrackCancel
		Set(ByVal Value As ITrackCancel)
			m_TrackCancel = Value
		End Set
	End Property

	Public Function Execute() As Boolean Implements IStrategyImporter.Execute
		Try
			Dim strOutPath As String = Nothing
			'出力ファイルからファイルのパスとファイル名を抽出
			Select Case OutType
				Case OutTypeEnum.OUT_GDB
					m_pWS = m_pGDB.FindGDB(System.IO.Path.GetDirectoryName(OutWS), System.IO.Path.GetFileName(OutWS))
				Case OutTypeEnum.OUT_FGDB
					m_pWS = m_pGDB.FindFGDB(System.IO.Path.GetDirectoryName(OutWS), System.IO.Path.GetFileName(OutWS))
				Case OutTypeEnum.OUT_SDE
					' An empty OutWS means the connection was given as properties through OutWSP
					' rather than as a string.
					If OutWS.Length = 0 Then
						m_pWS = m_pGDB.FindSDE(OutWSP)
					Else
						m_pWS = m_pGDB.FindSDE(OutWS)
					End If
			End Select
			'データベースにアクセスできなければFalse
			If m_pWS Is Nothing Then
				Return False
			End If
			'進捗ダイアログ
			If m_TrackCancel IsNot Nothing Then
				Dim pStep As IStepProgressor = m_TrackCancel.Progressor
				If pStep IsNot Nothing Then
					pStep.MinRange = 0
					' The range is 0 to 11 with a step of 1; CreateEachGDB sets Position itself,
					' starting at 1 and adding 1 before each later file kind, so the first message
					' reads "1/11".
					pStep.MaxRange = 11
					pStep.StepValue = 1
					pStep.Message = "地籍データ読み込み 処理中:"
					pStep.Show()
				End If
			End If
			'入力ファイルからファイルのパスとファイル名を抽出しインポート先のデータベースを作成
			strOutPath = System.IO.Path.GetDirectoryName(m_strInFile(0))
			Dim strFiles(m_strInFile.Count - 1) As String
			For i As Integer = 0 To m_strInFile.Count - 1
				strFiles(i) = IO.Path.GetFileNameWithoutExtension(m_strInFile(i))
			Next
			CreateEachGDB(strOutPath, strFiles, m_strFC)
			'ワークスペース閉じる & メモリ解放
			Call Reset()

		Catch ex As Exception
			' A bare Throw keeps the original stack trace, so the cancel exception from
			' CreateEachGDB reaches the caller as raised.
			Throw
		End Try
		Return True
	End Function

	''' <summary>
	''' If a workspace is open, closes it through clsGDB and drops the COM wrapper's reference
	''' before clearing the field; a second call finds m_pWS Nothing and only clears m_pSR. Returns
	''' True.
	''' </summary>
	Public Function Reset() As Boolean Implements IStrategyImporter.Reset
		m_pSR = Nothing
		'ワークスペースを閉じて、解放する
		If m_pWS IsNot Nothing Then
			m_pGDB.CloseWorkspace(m_pWS)
			If Marshal.IsComObject(m_pWS) Then Marshal.ReleaseComObject(m_pWS)
			m_pWS = Nothing
		End If
		Return True
	End Function

	''' <summary>
	''' Runs ten file kinds in a fixed order, HED first. For each kind it checks for cancel, calls
	''' that kind's reader with the folder and area names, then builds outputs named as a prefix
	''' plus strFC, e.g. strFC "Town" gives "HED_Town", "MAP_Town_N" and "POL_Town_LINE". Returns
	''' False only when the HED reader fails, returns True after the last kind, and throws on
	''' cancel.
	''' </summary>
	Public Function CreateEachGDB(ByVal strFolder As String, ByVal strAreas() As String, ByVal strFC As String) As Boolean
		Dim pFC As IFeatureClass = Nothing
		Dim pTabel As ITable = Nothing
		Dim strFCName As String
		Dim pStep As IStepProgressor = Nothing
		' Both start at zero and are passed to GetHEDDataFromTxtFile before any CreateShapefile
		' call receives them.
		Dim intOutEPSG As Integer
		Dim intFader As Integer

		If m_TrackCancel IsNot Nothing Then
			pStep = m_TrackCancel.Progressor
			If pStep IsNot Nothing Then
				pStep.Position = 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:地区別情報ファイル(HED)"
			End If
			' When Continue is False, the jump skips all later kinds and ends in the exception at
			' EXIT_CANCEL.
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		' The only reader whose failure ends the run; the results of the MAP, PNT, POL and ATR
		' readers are not checked.
		If mdlHed.GetHEDDataFromTxtFile(strFolder, strAreas, intOutEPSG, intFader) = False Then Return False
		'地区別情報ファイル(HEDファイル)読込
		strFCName = "HED_" & strFC
		pTabel = CreateEachTable(strFCName, "", "HED", False, 2, CType(m_pWS, IWorkspace))
		' UBound(strAreas) is the last index, not the count, e.g. 3 area names give 2.
		CreateTableValue("", strFCName, "HED", UBound(strAreas), False, "", 2, CType(m_pWS, IWorkspace))

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:地図番号情報ファイル(MAP)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'地図番号情報ファイル(MAPファイル)読込
		Call mdlMap.GetMAPDataFromTxtFile(strFolder, strAreas)
		strFCName = "MAP_" & strFC
		' pFC keeps this MAP class through the table calls below, so the spatial index rebuild at
		' the end of this block applies to it.
		pFC = CreateShapefile(False, strFCName, "", "MAP", intOutEPSG, intFader, "", 2, CType(m_pWS, IWorkspace))
		CreatePolygonFeature(strFCName, "", "MAP", "", 2, CType(m_pWS, IWorkspace))
		pTabel = CreateEachTable(strFCName & "_N", "", "MAP", True, 2, CType(m_pWS, IWorkspace))
		CreateTableValue("", strFCName & "_N", "MAP", UBound(strAreas), True, "", 2, CType(m_pWS, IWorkspace))
		m_pGDB.RebuildSpatialIndex(pFC, 0, 0, 0)

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:筆界点情報ファイル(PNT)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'筆界点情報ファイル(PNTファイル)読込
		Call mdlPnt.GetPNTDataFromTxtFile(strFolder, strAreas)
		strFCName = "PNT_" & strFC
		pFC = CreateShapefile(False, strFCName, "", "PNT", intOutEPSG, intFader, "", 2, CType(m_pWS, IWorkspace))
		' Unlike the other calls, this one passes the workspace as IFeatureWorkspace; CType asks
		' the same COM object for that interface.
		CreatePointFeature(strFCName, "", "PNT", "", 2, CType(m_pWS, IFeatureWorkspace))
		' The field and spatial indexes are added after the call above has written the features.
		m_pGDB.AddFldIndex(pFC, "SORTID")
		m_pGDB.RebuildSpatialIndex(pFC, 0, 0, 0)

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:筆・長狭物図形情報ファイル(POL)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'筆・長狭物図形情報ファイル(POLファイル)読込
		Call mdlPol.GetPOLDataFromTxtFile(strFolder, strAreas)
		strFCName = "POL_" & strFC
		pFC = CreateShapefile(True, strFCName, "", "POL", intOutEPSG, intFader, "", 2, CType(m_pWS, IWorkspace))
		CreatePolygonFeature(strFCName, "", "POL", "", 2, CType(m_pWS, IWorkspace))
		m_pGDB.AddFldIndex(pFC, "KEYFLD")
		m_pGDB.RebuildSpatialIndex(pFC, 0, 0, 0)

		' pFC is reassigned here to the _LINE class, so the index calls that follow apply to it
		' and no longer to the POL_ class.
		pFC = CreateShapefile(False, strFCName & "_LINE", "", "POL", intOutEPSG, intFader, "", 2, CType(m_pWS, IWorkspace))
		CreateLineFeature(strFCName & "_LINE", "", "POL", 2, CType(m_pWS, IWorkspace))
		m_pGDB.AddFldIndex(pFC, "KEYFLD")
		m_pGDB.AddFldIndex(pFC, "SORTID")
		m_pGDB.RebuildSpatialIndex(pFC, 0, 0, 0)

		' pTabel now holds the POL _N table, which is the target of the two field indexes below.
		pTabel = CreateEachTable(strFCName & "_N", "", "POL", True, 2, CType(m_pWS, IWorkspace))
		CreateTableValue("", strFCName & "_N", "POL", UBound(strAreas), True, "", 2, CType(m_pWS, IWorkspace))
		m_pGDB.AddFldIndex(pTabel, "KEYFLD")
		m_pGDB.AddFldIndex(pTabel, "SORTID")

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:筆属性情報ファイル(ATR)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'筆属性情報ファイル(ATRファイル)読込
		Call mdlAtr.GetATRDataFromTxtFile(strFolder, strAreas)
		strFCName = "ATR_" & strFC
		pTabel = CreateEachTable(strFCName, "", "ATR", False, 2, CType(m_pWS, IWorkspace))
		CreateTableValue("", strFCName, "ATR", UBound(strAreas), False, "", 2, CType(m_pWS, IWorkspace))
		m_pGDB.AddFldIndex(pTabel, "KEYFLD")
		pTabel = CreateEachTable(strFCName & "_N", "", "ATR", True, 2, CType(m_pWS, IWorkspace))
		CreateTableValue("", strFCName & "_N", "ATR", UBound(strAreas), True, "", 2, CType(m_pWS, IWorkspace))
		m_pGDB.AddFldIndex(pTabel, "KEYFLD")

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:共有者情報ファイル(COS)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'共有者情報ファイル(COSファイル)読込
		If mdlCos.GetCOSDataFromTxtFile(strFolder, strAreas) Then
			strFCName = "COS_" & strFC
			pTabel = CreateEachTable(strFCName, "", "COS", False, 2, CType(m_pWS, IWorkspace))
			CreateTableValue("", strFCName, "COS", UBound(strAreas), False, "", 2, CType(m_pWS, IWorkspace))
			pTabel = CreateEachTable(strFCName & "_N", "", "COS", True, 2, CType(m_pWS, IWorkspace))
			CreateTableValue("", strFCName & "_N", "COS", UBound(strAreas), True, "", 2, CType(m_pWS, IWorkspace))
		End If

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:筆界未定構成筆属性情報ファイル(UND)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'筆界未定構成筆属性情報ファイル(UNDファイル)読込
		If mdlUnd.GetUNDDataFromTxtFile(strFolder, strAreas) Then
			strFCName = "UND_" & strFC
			pTabel = CreateEachTable(strFCName, "", "UND", False, 2, CType(m_pWS, IWorkspace))
			CreateTableValue("", strFCName, "UND", UBound(strAreas), False, "", 2, CType(m_pWS, IWorkspace))
			pTabel = CreateEachTable(strFCName & "_N", "", "UND", True, 2, CType(m_pWS, IWorkspace))
			CreateTableValue("", strFCName & "_N", "UND", UBound(strAreas), True, "", 2, CType(m_pWS, IWorkspace))
		End If

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:仮行政界線情報ファイル(LIN)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'仮行政界線情報ファイル(LINファイル)読込
		If mdlLin.GetLINDataFromTxtFile(strFolder, strAreas) Then
			strFCName = "LIN_" & strFC
			pFC = CreateShapefile(False, strFCName, "", "LIN", intOutEPSG, intFader, "", 2, CType(m_pWS, IWorkspace))
			CreateLineFeature(strFCName, "", "LIN", 2, CType(m_pWS, IWorkspace))
			m_pGDB.RebuildSpatialIndex(pFC, 0, 0, 0)
			pTabel = CreateEachTable(strFCName & "_N", "", "LIN", True, 2, CType(m_pWS, IWorkspace))
			CreateTableValue("", strFCName & "_N", "LIN", UBound(strAreas), True, "", 2, CType(m_pWS, IWorkspace))
		End If

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:図根点等情報ファイル(TCP)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'図根点等情報ファイル(TCPファイル)読込
		If mdlTcp.GetTCPDataFromTxtFile(strFolder, strAreas) Then
			strFCName = "TCP_" & strFC
			pFC = CreateShapefile(False, strFCName, "", "TCP", intOutEPSG, intFader, "", 2, CType(m_pWS, IWorkspace))
			CreatePointFeature(strFCName, "", "TCP", "", 2, CType(m_pWS, IFeatureWorkspace))
			m_pGDB.RebuildSpatialIndex(pFC, 0, 0, 0)
		End If

		If m_TrackCancel IsNot Nothing Then
			If pStep IsNot Nothing Then
				pStep.Position = pStep.Position + 1
				pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:国土調査登記情報ファイル(TXT)"
			End If
			If m_TrackCancel.Continue = False Then
				GoTo EXIT_CANCEL
			End If
		End If
		'国土調査登記情報ファイル(TXTファイル)読込
		If mdlTxt.GetTXTDataFromTxtFile(strFolder, strAreas) Then
			strFCName = "TXT_" & strFC
			pTabel = CreateEachTable(strFCName, "", "TXT", False, 2, CType(m_pWS, IWorkspace))
			CreateTableValue("", strFCName, "TXT", UBound(strAreas), False, "", 2, CType(m_pWS, IWorkspace))
		End If

		'終了
		Return True

' Reached only by GoTo from a cancel check; Cancel is called on the tracker and the exception ends
' the run, which Execute rethrows without calling Reset.
EXIT_CANCEL:
		'[処理中のキャンセル]
		If m_TrackCancel IsNot Nothing Then
			m_TrackCancel.Cancel()
		End If
		Throw New Exception("処理をキャンセルしました")
	End Function

End Class
