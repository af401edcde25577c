Imports ESRI.ArcGIS.Geodatabase				'ArcGIS Geodatabase ライブラリ
Imports ESRI.ArcGIS.esriSystem              'ArcGIS COM コンポーネント支援 ライブラリ
Imports System.Runtime.InteropServices      'COM ライブラリ

''' <summary>
''' Export strategy. Execute opens the input workspace chosen by InType, writes one text file per
''' file type named in InFCs through ExportEachFile, then closes the workspace with Reset.
''' </summary>
Public Class ChisekiExporter
	Implements IStrategyExporter

	Private m_pGDB As New clsGDB
	Private m_pWS As IWorkspace2 = Nothing

	Private m_InType As InTypeEnum = InTypeEnum.IN_GDB
	Private m_strInWS As String = ""
	Private m_pInWSP As IPropertySet = Nothing
	Private m_InFCs As Hashtable = Nothing
	Private m_OutFile As String = ""
	Private m_OverWrite As Boolean = True
	Private m_Abort As Boolean = False
	Private m_TrackCancel As ITrackCancel = Nothing

	Public Property InType() As InTypeEnum Implements IStrategyExporter.InType
		Get
			Return m_InType
		End Get
		Set(ByVal pValue As InTypeEnum)
			m_InType = pValue
		End Set
	End Property

	Public Property InWS() As String Implements IStrategyExporter.InWS
		Get
			Return m_strInWS
		End Get
		Set(ByVal pValue As String)
			m_strInWS = pValue
		End Set
	End Property

	Public Property InWSP() As IPropertySet Implements IStrategyExporter.InWSP
		Get
			Return m_pInWSP
		End Get
		Set(ByVal pValue As IPropertySet)
			m_pInWSP = pValue
		End Set
	End Property

	Public Property InFCs() As Hashtable Implements IStrategyExporter.InFCs
		Get
			Return m_InFCs
		End Get
		Set(ByVal pValue As Hashtable)
			m_InFCs = pValue
		End Set
	End Property

	Public Property OutFile() As String Implements IStrategyExporter.OutFile
		Get
			Return m_OutFile
		End Get
		Set(ByVal pValue As String)
			m_OutFile = pValue
		End Set
	End Property

	Public WriteOnly Property OverWrite() As Boolean Implements IStrategyExporter.OverWrite
		Set(ByVal Value As Boolean)
			m_OverWrite = Value
		End Set
	End Property

	Public WriteOnly Property Abort() As Boolean Implements IStrategyExporter.Abort
		Set(ByVal Value As Boolean)
			m_Abort = Value
		End Set
	End Property

	Public WriteOnly Property TrackCancel() As ITrackCancel Implements IStrategyExporter.TrackCancel
		Set(ByVal Value As ITrackCancel)
			m_TrackCancel = Value
		End Set
	End Property

	Public Function Execute() As Boolean Implements IStrategyExporter.Execute
		Try
			'入力ワークスペースを開く
			Select Case InType
				Case InTypeEnum.IN_GDB
					m_pWS = m_pGDB.OpenGDB(System.IO.Path.GetDirectoryName(InWS), System.IO.Path.GetFileName(InWS))
				Case InTypeEnum.IN_FGDB
					m_pWS = m_pGDB.OpenFGDB(System.IO.Path.GetDirectoryName(InWS), System.IO.Path.GetFileName(InWS))
				Case InTypeEnum.IN_SDE
					' An empty InWS means the connection comes from the InWSP property set;
					' otherwise InWS itself is the connection.
					If InWS.Length = 0 Then
						m_pWS = m_pGDB.OpenSDE(InWSP)
					Else
						m_pWS = m_pGDB.OpenSDE(InWS)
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
					' ExportEachFile moves the bar from 1 to 10, one step per file type.
					pStep.MaxRange = 10
					pStep.StepValue = 1
					pStep.Message = "地籍データ出力 処理中:"
					pStep.Show()
				End If
			End If
			'種別ごとにファイルを書き出す
			ExportEachFile(m_OutFile, m_InFCs)
			'ワークスペース閉じる & メモリ解放
			Call Reset()

		Catch ex As Exception
			Throw
		End Try
		Return True
	End Function

	''' <summary>
	''' m_pWS is set to Nothing, so a second call does nothing.
	''' </summary>
	Public Function Reset() As Boolean Implements IStrategyExporter.Reset
		'ワークスペースを閉じて、解放する
		If m_pWS IsNot Nothing Then
			m_pGDB.CloseWorkspace(m_pWS)
			If Marshal.IsComObject(m_pWS) Then Marshal.ReleaseComObject(m_pWS)
			m_pWS = Nothing
		End If
		Return True
	End Function

	''' <summary>
	''' For each file type listed in htFCs, the mdl*_R writer turns the named table or feature
	''' class into strOut &amp; "." &amp; the type, e.g. C:\out\A01 with HED_A01 gives C:\out\A01.HED.
	''' Types missing from htFCs are skipped. The first writer that returns False ends the export
	''' with an exception naming the file type and the table, and the files written before it stay.
	''' </summary>
	Public Function ExportEachFile(ByVal strOut As String, ByVal htFCs As Hashtable) As Boolean
		Dim strTypes() As String = New String() {"HED", "MAP", "PNT", "POL", "ATR", "COS", "UND", "LIN", "TCP", "TXT"}
		Dim strTitles() As String = New String() {"地区別情報ファイル", "地図番号情報ファイル", "筆界点情報ファイル", "筆・長狭物図形情報ファイル", _
			"筆属性情報ファイル", "共有者情報ファイル", "筆界未定構成筆属性情報ファイル", "仮行政界線情報ファイル", "図根点等情報ファイル", "国土調査登記情報ファイル"}
		Dim pStep As IStepProgressor = Nothing
		Dim strPath As String
		Dim strFC As String
		Dim blnRet As Boolean

		If m_TrackCancel IsNot Nothing Then
			pStep = m_TrackCancel.Progressor
		End If
		For i As Integer = 0 To UBound(strTypes)
			If m_TrackCancel IsNot Nothing Then
				If pStep IsNot Nothing Then
					pStep.Position = i + 1
					pStep.Message = CStr(pStep.Position) & "/" & CStr(pStep.MaxRange) & " 処理中:" & strTitles(i) & "(" & strTypes(i) & ")"
				End If
				' Cancellation is checked before each file type. Files written by earlier steps
				' stay.
				If m_TrackCancel.Continue = False Then
					GoTo EXIT_CANCEL
				End If
			End If
			'指定の無い種別は書き出さない
			If htFCs.ContainsKey(strTypes(i)) = False Then Continue For

			strPath = strOut & "." & strTypes(i)
			strFC = CStr(htFCs(strTypes(i)))
			Select Case strTypes(i)
				Case "HED"
					blnRet = GetHEDAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "MAP"
					blnRet = GetMAPAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "PNT"
					blnRet = GetPNTAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "POL"
					blnRet = GetPOLAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "ATR"
					blnRet = GetATRAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "COS"
					blnRet = GetCOSAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "UND"
					blnRet = GetUNDAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "LIN"
					blnRet = GetLINAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "TCP"
					blnRet = GetTCPAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
				Case "TXT"
					blnRet = GetTXTAttributes(strPath, strFC, CType(m_pWS, IWorkspace))
			End Select
			If blnRet = False Then Throw New Exception(strTitles(i) & "(" & strTypes(i) & ")を出力できませんでした" & vbNewLine & "（データ名：" & strFC & "）")
		Next

		'終了
		Return True

' Reached only by GoTo; the normal path returns True above.
EXIT_CANCEL:
		'[処理中のキャンセル]
		If m_TrackCancel IsNot Nothing Then
			m_TrackCancel.Cancel()
		End If
		Throw New Exception("処理をキャンセルしました")
	End Function

End Class
