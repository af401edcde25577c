' Converts a comma-separated SIMA text file, read as Shift_JIS, into feature classes and tables of
' an ArcGIS output workspace. The caller sets the properties and calls Execute, which opens the
' workspace, prepares coordinate domains and calls ReadSIMAFile. ReadSIMAFile counts record codes
' in one pass, then for each output type in a fixed list builds the schema with CreateShapefile
' and fills it through CreateFeature or CreateTableValue; nearly every builder rereads the file
' from its start. A01 is built first because PointFeature_A01 fills m_dcFeatA01, the point-number
' lookup the B01, D00, E01 and F00 builders use for coordinates. PolygonFeature_D00 passes
' point-less D00 lines to Table_D00 through mstrKakuchiData and m_blnB01, and Reset releases the
' workspace and clears the lookup.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesRaster
''' <summary>
''' Implements IStrategyImporter. One instance keeps its workspace, counts, lookup and flags in
''' fields across method calls, so two runs on one instance must not overlap. ReadSIMAFile zeroes
''' the counts when it finishes so the next run starts from zero.
''' </summary>
Class SIMAImporter
    Implements IStrategyImporter

    ''' <summary>
    ''' Helper that finds the output workspace, opens, deletes and creates feature classes and
    ''' tables, adds field indexes and rebuilds spatial indexes; most schema and workspace
    ''' operations here go through it.
    ''' </summary>
    Private m_pGDB As New clsGDB
    ''' <summary>
    ''' Output workspace found by Execute. CreateFeature, CreateTableValue and, for non-shapefile
    ''' output, CreateShapefile all cast it to IFeatureWorkspace, so it must be set before
    ''' ReadSIMAFile runs.
    ''' </summary>
    Private m_pWS As IWorkspace2 = Nothing

    ''' <summary>
    ''' Number of lines read in the first pass of ReadSIMAFile, whatever their code; blank lines
    ''' count too. Zeroed at the end of ReadSIMAFile.
    ''' </summary>
    Private mlngRecCount As Integer

    ''' <summary>
    ''' Per-code line counts from the first pass. ReadSIMAFile skips a type whose count is zero.
    ''' PolygonFeature_D00 uses the D00 count as a loop bound and stop value, and PolygonFeature_E01
    ''' sizes its arrays from the E01 count and loops on the E00 count. Several builders zero their
    ''' own counter when done, and ReadSIMAFile zeroes them all at its end; the first pass only
    ''' adds, so without that they would grow from run to run.
    ''' </summary>
    Private mlngRecCount_A01 As Integer
    Private mlngRecCount_B01 As Integer
    Private mlngRecCount_B04 As Integer
    Private mlngRecCount_C01 As Integer
    Private mlngRecCount_C03 As Integer
    Private mlngRecCount_C04 As Integer
    Private mlngRecCount_D00 As Integer
    Private mlngRecCount_E00 As Integer
    Private mlngRecCount_E01 As Integer
    Private mlngRecCount_E03 As Integer
    Private mlngRecCount_F00 As Integer
    Private mlngRecCount_F03 As Integer

    ''' <summary>
    ''' Extent of A01 coordinates, set by CalculateXY when no spatial reference is given and already
    ''' swapped to map axes, so m_dblMinX comes from the SIMA Y column. Zeroed at the end of
    ''' ReadSIMAFile.
    ''' </summary>
    Private m_dblMinX As Double
    Private m_dblMaxX As Double
    Private m_dblMinY As Double
    Private m_dblMaxY As Double
    Private m_dblMinZ As Double
    Private m_dblMaxZ As Double

    ''' <summary>
    ''' Raw D00 lines of blocks whose D00 is followed directly by D99. PolygonFeature_D00 collects
    ''' them in file order, and Table_D00 writes one row for each into the D00_T table.
    ''' </summary>
    Private mstrKakuchiData() As String
    ''' <summary>
    ''' Shared flag. PointFeature_B01 sets it when a block has a found point and clears it at the
    ''' block's end. PolygonFeature_D00 clears it at its start and sets it when it stores a
    ''' point-less D00 line; ReadSIMAFile then reads it to decide whether to build the D00_T table.
    ''' </summary>
    Private m_blnB01 As Boolean
    ''' <summary>
    ''' A01 point features keyed by point number, each a separate feature buffer holding the point
    ''' shape and attributes. The later builders read coordinates and names from it, so A01 must be
    ''' loaded first. Dictionary.Add throws on a repeated key, so point numbers must be unique among
    ''' A01 lines that have coordinates. Cleared by Reset.
    ''' </summary>
    Private m_dcFeatA01 As New Dictionary(Of Long, IFeature)

    ''' <summary>
    ''' Output kind. It picks the workspace lookup in Execute, the workspace factory in
    ''' CreateShapefile, and zero versus null in SetZeroOrNull. It also decides per-feature simplify
    ''' for SDE and whether RepairGeometry runs.
    ''' </summary>
    Private m_OutType As OutTypeEnum = OutTypeEnum.OUT_GDB
    Private m_strInFile As String = ""
    Private m_strOutWS As String = ""
    Private m_pOutWSP As IPropertySet = Nothing
    Private m_strDS As String = "" 'データセット名（未使用）
    ''' <summary>
    ''' Example: a value of "Site" gives names such as Site_A01, Site_D00_Line and Site_D00_T.
    ''' ReadSIMAFile resets it to an empty string when done, so it must be set again before each
    ''' Execute.
    ''' </summary>
    Private m_strFC As String = "" 'フィーチャクラス名・テーブル名（接頭語）
    ''' <summary>
    ''' When Nothing, each new class gets an unknown coordinate system with fixed domains. When set,
    ''' Execute passes it to CreateXYDomain, and it is assigned to each D00 and E01 geometry before
    ''' insert.
    ''' </summary>
    Private m_pSR As ISpatialReference = Nothing
    Private m_OverWrite As Boolean = True
    Private m_Abort As Boolean = False
    ''' <summary>
    ''' Optional. When set, its progressor shows one step per output type and Continue is checked
    ''' before each type, so a cancel stops between types but not inside one.
    ''' </summary>
    Private m_TrackCancel As ITrackCancel = Nothing

    ''' <summary>
    ''' Controls HasZ on new feature classes and the Z awareness of built geometry; when False, Z
    ''' values are written as zero or not at all.
    ''' </summary>
    Private m_WithZ As Boolean = True
    ''' <summary>
    ''' Affects only D00 polygons outside SDE, where CreateFeature runs RepairGeometry on the
    ''' finished class.
    ''' </summary>
    Private m_Simplify As Boolean = True


    ''' <summary>
    ''' The properties only store and return their fields; nothing is checked until Execute runs.
    ''' </summary>
    Public Property OutType() As OutTypeEnum Implements IStrategyImporter.OutType
        Get
            Return m_OutType
        End Get
        Set(ByVal value As OutTypeEnum)
            m_OutType = value
        End Set
    End Property
    Public Property InFile() As String Implements IStrategyImporter.InFile
        Get
            Return m_strInFile
        End Get
        Set(ByVal value As String)
            m_strInFile = value
        End Set
    End Property
    Public Property OutWS() As String Implements IStrategyImporter.OutWS
        Get
            Return m_strOutWS
        End Get
        Set(ByVal value As String)
            m_strOutWS = value
        End Set
    End Property
    Public Property OutWSP() As IPropertySet Implements IStrategyImporter.OutWSP
        Get
            Return m_pOutWSP
        End Get
        Set(ByVal value As IPropertySet)
            m_pOutWSP = value
        End Set
    End Property
    Public Property OutDS() As String Implements IStrategyImporter.OutDS
        Get
            Return m_strDS
        End Get
        Set(ByVal value As String)
            m_strDS = value
        End Set
    End Property
    Public Property OutFC() As String Implements IStrategyImporter.OutFC
        Get
            Return m_strFC
        End Get
        Set(ByVal value As String)
            m_strFC = value
        End Set
    End Property
    Public Property OutPrj() As ISpatialReference Implements IStrategyImporter.OutPrj
        Get
            Return m_pSR
        End Get
        Set(ByVal value As ISpatialReference)
            m_pSR = value
        End Set
    End Property
    Public WriteOnly Property OverWrite() As Boolean Implements IStrategyImporter.OverWrite
        Set(ByVal value As Boolean)
            m_OverWrite = value
        End Set
    End Property

    Public WriteOnly Property Abort() As Boolean Implements IStrategyImporter.Abort
        Set(ByVal value As Boolean)
            m_Abort = value
        End Set
    End Property

    Public WriteOnly Property TrackCancel() As ITrackCancel Implements IStrategyImporter.TrackCancel
        Set(ByVal value As ITrackCancel)
            m_TrackCancel = value
        End Set
    End Property

    Public Property WithZ() As Boolean Implements IStrategyImporter.WithZ
        Get
            Return m_WithZ
        End Get
        Set(value As Boolean)
            m_WithZ = value
        End Set
    End Property

    Public Property Simplify() As Boolean Implements IStrategyImporter.Simplify
        Get
            Return m_Simplify
        End Get
        Set(value As Boolean)
            m_Simplify = value
        End Set
    End Property

    ''' <summary>
    ''' Returns False when no workspace could be obtained. Otherwise it returns True once
    ''' ReadSIMAFile returns, whatever that method returned, and any other failure, including a
    ''' cancel, reaches the caller as an exception. Only the GDB, FGDB and SDE cases assign m_pWS
    ''' here, so another output type reaches the check with m_pWS as it was.
    ''' </summary>
    Public Function Execute() As Boolean Implements IStrategyImporter.Execute
        Try
            Dim strDataType() As String = Nothing 'データ種別格納用配列


            '-------------------------------------------------------
            '①出力先ワークスペースの取得
            '-------------------------------------------------------
            Select Case OutType
                Case OutTypeEnum.OUT_GDB
                    '出力先GDBのパスからフォルダパスとファイル名を取得してGDBを検索、存在する場合そのワークスペースを取得。ない場合はパスからファイル名を外してワークスペースを取得してからファイル名でGDBを作成。
                    m_pWS = m_pGDB.FindGDB(System.IO.Path.GetDirectoryName(OutWS), System.IO.Path.GetFileName(OutWS))
                Case OutTypeEnum.OUT_FGDB
                    '出力先のフォルダパスとファイル名からワークスペースを取得。
                    m_pWS = m_pGDB.FindFGDB(System.IO.Path.GetDirectoryName(OutWS), System.IO.Path.GetFileName(OutWS))
                ' An empty OutWS means the connection is described by the OutWSP property set;
                ' otherwise the OutWS string is passed to FindSDE.
                Case OutTypeEnum.OUT_SDE
                    If OutWS.Length = 0 Then
                        m_pWS = m_pGDB.FindSDE(OutWSP)
                    Else
                        m_pWS = m_pGDB.FindSDE(OutWS)
                    End If
            End Select

            ' Stops before the input file is opened when no workspace was found.
            If m_pWS Is Nothing Then
                Return False
            End If

            '-------------------------------------------------------
            '②空間参照の設定
            '-------------------------------------------------------
            '空間参照の設定に応じて処理を分岐
            If m_pSR Is Nothing Then                  '設定なし
                ' With no spatial reference, the A01 extents are computed into the m_dbl fields,
                ' and CreateShapefile gives each class an unknown coordinate system with its own
                ' fixed domains.
                CalculateXY(m_strInFile)    '→xy座標の最大・最小を計算
            Else
                ' With a spatial reference, CreateXYDomain is applied to it before any class is
                ' created, and CreateShapefile uses it for every geometry field.
                m_pGDB.CreateXYDomain(m_pSR)
            End If

            '出力するテーブルの名前を配列に格納
            strDataType = New String() {"A01", "B01", "B04", "C01", "C03", "C04", "D00", "D00_Line", "E01", "F00"}


            '-------------------------------------------------------
            '③SIMAファイルの読み込み
            '-------------------------------------------------------
            'プログレスバーの設定（最大値、最小値、ステップ幅、現在値など）
            If Not m_TrackCancel Is Nothing Then
                Dim pStepProgressor As IStepProgressor = CType(m_TrackCancel.Progressor, IStepProgressor)
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.MinRange = 0
                    ' The list has ten output types, so ReadSIMAFile moves the bar from 1 to 10,
                    ' one step per type whether or not that type has records.
                    pStepProgressor.MaxRange = strDataType.Length
                    pStepProgressor.StepValue = 1
                    pStepProgressor.Message = "SIMA データ読み込み 処理中:"
                    pStepProgressor.Show()
                End If
            End If
            '読み込み関数呼び出し
            ReadSIMAFile(strDataType)
            'データの読み込みが終わったところでワークスペースと空間参照を解放して抜ける。
            Reset()
        Catch ex As Exception
            ' The exception goes to the caller unchanged. Reset is not reached on this path, so
            ' m_dcFeatA01 keeps its points until Reset is called.
            Throw
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Drops the spatial reference, closes and releases the workspace when one is held, and empties
    ''' the point lookup so a later run cannot reuse points from an earlier file.
    ''' </summary>
    Public Function Reset() As Boolean Implements IStrategyImporter.Reset
        m_pSR = Nothing
        '一応解放
        If Not m_pWS Is Nothing Then
            m_pGDB.CloseWorkspace(m_pWS)
            ' Releases the runtime wrapper now rather than waiting for garbage collection.
            If Marshal.IsComObject(m_pWS) Then Marshal.ReleaseComObject(m_pWS)
            m_pWS = Nothing
        End If

        ' The entries are feature buffers from the last run's point class; clearing them drops
        ' this instance's references to them.
        m_dcFeatA01.Clear()
        Return True
    End Function

    '*******************************************************************************
    '機　能：SIMAファイルの読み込み処理
    '引　数：String()	- （I)検索するデータ種別格納用
    '戻り値：Boolean
    '機能詳細：SIMAファイルの読み込み
    '*******************************************************************************
    Public Function ReadSIMAFile(ByVal strDataType() As String) As Boolean


        '変数定義
        Dim strBuffer As String = ""             'バッファー用文字列 (1行分のデータが入る)
        ' Works in two passes. The first counts record codes over the whole file; the second walks
        ' the type list and, for each type with records, recreates its output and fills it.
        ' Returns True after all types; an early Exit Function returns False and leaves the
        ' counters unreset.
        Dim strValue() As String                         '1レコードを分解したものを格納
        Dim strFC As String                             '書き込み対象の属性テーブル
        Dim idx_row As Integer

        Dim strType As String = ""             '種別判断用

        ' Cleared so that a value left from an earlier run cannot trigger D00_T creation before
        ' this run's builders have set it.
        m_blnB01 = False

        'ここで一度全件レコード数を調べる
        Dim strm_sfile As New System.IO.StreamReader(m_strInFile, System.Text.Encoding.GetEncoding("shift_jis"))
        Do Until strm_sfile.EndOfStream
            strBuffer = strm_sfile.ReadLine
            ' Codes are matched exactly as the first field reads, without trimming, so a code with
            ' surrounding spaces counts only toward the total. A blank line splits into one empty
            ' field and also counts only toward the total.
            strValue = Split(strBuffer, ",")

            'レコード数をカウント
            Select Case strValue(0)
                Case "A01"
                    mlngRecCount_A01 = mlngRecCount_A01 + 1
                Case "B01"
                    mlngRecCount_B01 = mlngRecCount_B01 + 1
                Case "B04"
                    mlngRecCount_B04 = mlngRecCount_B04 + 1
                Case "C01"
                    mlngRecCount_C01 = mlngRecCount_C01 + 1
                Case "C03"
                    mlngRecCount_C03 = mlngRecCount_C03 + 1
                Case "C04"
                    mlngRecCount_C04 = mlngRecCount_C04 + 1
                Case "D00"
                    mlngRecCount_D00 = mlngRecCount_D00 + 1
                Case "E00"
                    mlngRecCount_E00 = mlngRecCount_E00 + 1
                Case "E01"
                    mlngRecCount_E01 = mlngRecCount_E01 + 1
                Case "E03"
                    mlngRecCount_E03 = mlngRecCount_E03 + 1
                Case "F00"
                    mlngRecCount_F00 = mlngRecCount_F00 + 1
                Case "F03"
                    mlngRecCount_F03 = mlngRecCount_F03 + 1

            End Select

            '全体のレコード数をカウント
            mlngRecCount = mlngRecCount + 1
        Loop

        ' The counting reader is closed before the builders open the file again on their own
        ' readers.
        strm_sfile.Close()

        strm_sfile.Dispose()
        strm_sfile = Nothing
        Dim pStepProgressor As IStepProgressor = Nothing

        If Not m_TrackCancel Is Nothing Then
            pStepProgressor = CType(m_TrackCancel.Progressor, IStepProgressor)
        End If

        For idx_row = 0 To UBound(strDataType)
            If Not m_TrackCancel Is Nothing Then
                If Not pStepProgressor Is Nothing Then
                    pStepProgressor.Position = idx_row + 1
                    ' Example: the fourth entry, C01, shows "4/10 処理中:C01"; addition binds tighter
                    ' than concatenation, so the numbers are added before joining.
                    pStepProgressor.Message = idx_row + 1 & "/" & UBound(strDataType) + 1 & " 処理中:" & strDataType(idx_row)
                End If
                ' Continue returns False once the user cancels. The exception then passes through
                ' Execute, and outputs already written stay in place.
                If Not m_TrackCancel.Continue() Then
                    m_TrackCancel.Cancel()
                    Throw New Exception("処理をキャンセルしました")
                End If
            End If

            strType = strDataType(idx_row)
            Select Case strType
                ' A01 comes first: its point class must exist and m_dcFeatA01 must be filled
                ' before B01, D00, D00_Line, E01 and F00 look up points.
                Case "A01"
                    '個数が１個以上の場合に、以降の処理を開始する
                    If mlngRecCount_A01 > 0 Then
                        strFC = m_strFC & "_A01"
                        'フィーチャクラスを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "A01") Then
                            ' CreateShapefile either returns True or throws, so failures reach the
                            ' caller as exceptions rather than through this exit.
                            Exit Function
                        End If
                        Call CreateFeature(strFC, m_strInFile, m_strOutWS, "A01")
                        ' The point class is reopened as a plain table only to add an attribute
                        ' index on PNTNO after all points are inserted.
                        Dim pFeatWS As IFeatureWorkspace = CType(m_pWS, IFeatureWorkspace)
                        Dim pTable As ITable = pFeatWS.OpenTable(strFC)
                        m_pGDB.AddFldIndex(pTable, "PNTNO")
                        pFeatWS = CType(m_pWS, IFeatureWorkspace)
                    End If
                Case "B01"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_B01 > 0 Then
                        strFC = m_strFC & "_B01"
                        'フィーチャクラスを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "B01") Then
                            Exit Function
                        End If
                        Call CreateFeature(strFC, m_strInFile, m_strOutWS, "B01")
                    End If

                Case "B04"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_B04 > 0 Then
                        strFC = m_strFC & "_B04"
                        'テーブルを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "B04") Then
                            Exit Function
                        End If
                        Call CreateTableValue(strFC, m_strInFile, m_strOutWS, "B04")
                    End If

                Case "C01"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_C01 > 0 Then
                        strFC = m_strFC & "_C01"
                        'テーブルを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "C01") Then
                            Exit Function
                        End If
                        Call CreateTableValue(strFC, m_strInFile, m_strOutWS, "C01")
                    End If
                Case "C03"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_C03 > 0 Then
                        strFC = m_strFC & "_C03"
                        'テーブルを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "C03") Then
                            Exit Function
                        End If
                        Call CreateTableValue(strFC, m_strInFile, m_strOutWS, "C03")
                    End If
                Case "C04"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_C04 > 0 Then
                        strFC = m_strFC & "_C04"
                        'テーブルを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "C04") Then
                            Exit Function
                        End If
                        Call CreateTableValue(strFC, m_strInFile, m_strOutWS, "C04")
                    End If
                ' D00 and D00_Line read the same D00 blocks and are both gated on the D00 count;
                ' one yields polygons, the other polylines closed back to their first point.
                Case "D00"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_D00 > 0 Then
                        strFC = m_strFC & "_D00"
                        'フィーチャクラスを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "D00") Then
                            Exit Function
                        End If
                        '幾何情報の書き込み
                        Call CreateFeature(strFC, m_strInFile, m_strOutWS, "D00")

                        ' True here means PolygonFeature_D00 stored at least one D00 line without
                        ' points in mstrKakuchiData. The D00_T table is then recreated and filled
                        ' from those lines.
                        If m_blnB01 Then
                            If Not CreateShapefile(m_strFC & "_D00_T", m_strOutWS, "D00_T") Then
                                Exit Function
                            End If
                            Call CreateTableValue(m_strFC & "_D00_T", m_strInFile, m_strOutWS, "D00_T")
                        End If
                    End If

                ' The D00_T table is built again after the polyline pass. CreateShapefile deletes
                ' the table from the D00 pass first, so it ends with one set of rows.
                Case "D00_Line"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_D00 > 0 Then
                        strFC = m_strFC & "_D00_Line"
                        'フィーチャクラスを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "D00_Line") Then
                            Exit Function
                        End If
                        '幾何情報の書き込み
                        Call CreateFeature(strFC, m_strInFile, m_strOutWS, "D00_Line")

                        If m_blnB01 Then
                            If Not CreateShapefile(m_strFC & "_D00_T", m_strOutWS, "D00_T") Then
                                Exit Function
                            End If
                            Call CreateTableValue(m_strFC & "_D00_T", m_strInFile, m_strOutWS, "D00_T")
                        End If
                    End If
                ' The gate uses the E00 count. PolygonFeature_E01 then loops on the E00 count and
                ' sizes its arrays from the E01 count.
                Case "E01"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_E00 > 0 Then
                        strFC = m_strFC & "_E01"
                        'フィーチャクラスを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "E01") Then
                            Exit Function
                        End If
                        '幾何情報の書き込み
                        Call CreateFeature(strFC, m_strInFile, m_strOutWS, "E01")
                    End If
                Case "F00"
                    '個数が１個以上の場合、以降の処理を開始する
                    If mlngRecCount_F00 > 0 Then
                        strFC = m_strFC & "_F00"
                        'フィーチャクラスを作成
                        If Not CreateShapefile(strFC, m_strOutWS, "F00") Then
                            Exit Function
                        End If
                        '幾何情報の書き込み
                        Call CreateFeature(strFC, m_strInFile, m_strOutWS, "F00")
                    End If
            End Select
        Next idx_row

            '初期化処理
            mlngRecCount = 0

            ' Counts are zeroed so that another Execute on this instance starts from zero; the
            ' first pass only adds to them.
            mlngRecCount_A01 = 0
            mlngRecCount_B01 = 0
            mlngRecCount_B04 = 0
            mlngRecCount_C01 = 0
            mlngRecCount_C03 = 0
            mlngRecCount_C04 = 0
            mlngRecCount_D00 = 0
            mlngRecCount_E00 = 0
            mlngRecCount_E01 = 0
            mlngRecCount_E03 = 0
            mlngRecCount_F00 = 0
            mlngRecCount_F03 = 0

            ' The prefix, spatial reference and extents are cleared too, so OutFC and OutPrj must
            ' be supplied again for the next run.
            m_strFC = ""
            m_pWS = Nothing

            m_pSR = Nothing
            m_dblMinX = 0
            m_dblMaxX = 0
            m_dblMinY = 0
            m_dblMaxY = 0
            m_dblMinZ = 0
            m_dblMaxZ = 0


        ReadSIMAFile = True
    End Function


#Region "汎用関数 "
#Region "フィーチャクラスの作成"
    '-------------------------------------------------------------------------------
    '   機能：フィーチャクラス・テーブル作成
    '   引数：strFile    : フィーチャクラス名・テーブル名
    '         strOutPath : 出力先パス
    '         strType    : データ種別
    '-------------------------------------------------------------------------------
    Private Function CreateShapefile(ByVal strFile As String, ByVal strOutPath As String, ByVal strType As String) As Boolean
        ' Builds the field list for one output and replaces any existing class or table of that
        ' name. Every output starts with an OBJECTID field. Geometry codes add a Shape field of
        ' the matching type, and SetFields adds the type's own attributes; D00, D00_Line and D00_T
        ' share the D00 attributes.
        Try
            '-------------------------------------------------------
            '「フィーチャクラス作成」用, フィーチャの Shape（定義）フィールドの変数
            '-------------------------------------------------------
            Dim pFeatureWorkspace As IFeatureWorkspace = Nothing
            Dim pWorkspaceFactory As IWorkspaceFactory
            Dim pUID As UID = Nothing
            Dim strShpField As String  'Shape フィールドの名前を保持しておく変数
            Dim pGeometryDef As IGeometryDef

            Dim pGeodef As IGeometryDefEdit
            Dim pNewSR As ISpatialReference
            Dim pFClass As IFeatureClass
            Dim pField As IField = Nothing
            Dim pFieldEdit As IFieldEdit = Nothing
            Dim pFields As IFields
            Dim pFieldsEdit As IFieldsEdit
            '-------------------------------------------------------
            '「フィーチャクラス作成」用, フィーチャの Shape（定義）フィールドの変数ここまで
            '-------------------------------------------------------

            'まず，ワークスペースに挿入するデータに対応するフィーチャクラス作成
            If Not m_pSR Is Nothing Then
                ' The same spatial reference object from OutPrj is used for every class. Without
                ' one, each call makes a new unknown system, so the domains set below apply to
                ' that class only.
                pNewSR = m_pSR
            Else
                pNewSR = CType(New UnknownCoordinateSystem, ISpatialReference)
            End If

            strShpField = "Shape"

            ' Shapefile output opens the folder named by OutWS as its own workspace; other kinds
            ' reuse m_pWS from Execute.
            If m_OutType = OutTypeEnum.OUT_SHP Then
                pWorkspaceFactory = New ShapefileWorkspaceFactory
                pFeatureWorkspace = CType(pWorkspaceFactory.OpenFromFile(strOutPath, 0), IFeatureWorkspace)
            Else
                pFeatureWorkspace = CType(m_pWS, IFeatureWorkspace)
            End If

            'はきだし先がshapefile の場合は予め OBJECTID カラムを作っておく必要あり
            'フィールドコレクション　作成
            pFields = New Fields
            pFieldsEdit = CType(pFields, IFieldsEdit)
            'OBJECTIDフィールドの定義を作成
            pField = New Field
            pFieldEdit = CType(pField, IFieldEdit)

            ' OBJECTID is not nullable; the workspace assigns its values on insert.
            With pFieldEdit
                .Name = "OBJECTID"
                .Type = esriFieldType.esriFieldTypeOID
                .AliasName = "OBJECTID"
                .IsNullable = False
            End With
            pFieldsEdit.AddField(pField)

            Select Case strType
                ' Point for A01 and B01, polygon for D00 and E01, and polyline for F00 and
                ' D00_Line; M values are not stored for any of them.
                Case "A01", "B01", "D00", "D00_Line", "E01", "F00"
                    'Shape フィールドの作成（ポイント・ポリゴン・ポリラインに対応）
                    '---------------------------------------------------------------------

                    pField = New Field
                    pFieldEdit = CType(pField, IFieldEdit)
                    pFieldEdit.Name = strShpField
                    pFieldEdit.Type = esriFieldType.esriFieldTypeGeometry

                    pGeometryDef = New GeometryDef
                    pGeodef = CType(pGeometryDef, IGeometryDefEdit)
                    With pGeodef
                        Select Case strType
                            Case "A01", "B01"
                                .GeometryType = esriGeometryType.esriGeometryPoint
                            Case "D00", "E01"
                                .GeometryType = esriGeometryType.esriGeometryPolygon
                            Case "F00", "D00_Line"
                                .GeometryType = esriGeometryType.esriGeometryPolyline
                        End Select

                        .HasM = False
                        .HasZ = m_WithZ
                        ' Applies only when no spatial reference is given. X and Y span -4.5e11 to
                        ' 4.5e11, and with Z enabled, Z spans -100000 to 9e11.
                        If m_pSR Is Nothing Then
                            'XYドメイン設定      minX  ,                  maxX ,                minY          ,       maxY
                            pNewSR.SetDomain(-450000000000.0, 450000000000.0, -450000000000.0, 450000000000.0)
                            If strType = "A01" Or strType = "B01" Or strType = "D00" Or strType = "D00_Line" Or strType = "E01" Or strType = "F00" Then
                                If m_WithZ = True Then
                                    'Zドメイン設定
                                    pNewSR.SetZDomain(-100000, 900000000000.0)
                                End If
                            End If
                        End If
                        .SpatialReference = pNewSR
                    End With

                    pFieldEdit.GeometryDef = pGeometryDef
                    pFieldsEdit.AddField(pField)
                ' These codes get no Shape field, so the FindField test below sends them to table
                ' creation.
                Case "B03", "B04", "C01", "C03", "C04", "E03", "D00_T" 'This data type does not use the shape field.
                    pUID = New UID
                    pUID.Value = "esriGeoDatabase.Object"
            End Select

            ' Each case adds the attribute fields for its code after OBJECTID and, where present,
            ' Shape.
            Select Case strType
                Case "A01"
                    SetFields.SetFields_A01(pFieldsEdit)
                Case "B01"
                    SetFields.SetFields_B01(pFieldsEdit)
                Case "B04"
                    SetFields.SetFields_B04(pFieldsEdit)
                Case "C01"
                    SetFields.SetFields_C01(pFieldsEdit)
                Case "C03"
                    SetFields.SetFields_C03(pFieldsEdit)
                Case "C04"
                    SetFields.SetFields_C04(pFieldsEdit)
                Case "D00", "D00_Line", "D00_T"
                    SetFields.SetFields_D00(pFieldsEdit)
                Case "E01"
                    SetFields.SetFields_E01(pFieldsEdit)
                Case "F00"
                    SetFields.SetFields_F00(pFieldsEdit)
            End Select

            Dim pTable As ITable = Nothing

            '既存のフィーチャクラス・テーブルを削除してから作成
            If pFieldsEdit.FindField("Shape") <> -1 Then '形状を持っている
                ' Any previous output with the same name is dropped before creation, so rerunning
                ' on the same workspace replaces data rather than appending to it.
                pFClass = m_pGDB.OpenFeatureClass(CType(pFeatureWorkspace, IWorkspace2), strFile)
                If Not (pFClass Is Nothing) Then
                    m_pGDB.DeleteFeatureClass(CType(pFeatureWorkspace, IWorkspace2), pFClass)
                End If
                pFClass = m_pGDB.CreateFeatureClass(CType(pFeatureWorkspace, IWorkspace2), Nothing, strFile, strFile, pFields, Nothing)
            Else
                pTable = m_pGDB.OpenTable(CType(pFeatureWorkspace, IWorkspace2), strFile)

                If Not (pTable Is Nothing) Then
                    m_pGDB.DeleteTable(CType(pFeatureWorkspace, IWorkspace2), pTable)
                End If
                pTable = m_pGDB.CreateTable(CType(pFeatureWorkspace, IWorkspace2), strFile, strFile, pFields, Nothing)

            End If


        Catch ex As Exception
            ' The message names the class or table and adds the original message on a new line;
            ' the original exception object is not attached.
            Dim sMsg As String
            sMsg = "フィーチャクラス/テーブルを作成できません：" & strFile
            Throw (New Exception(sMsg + vbLf + ex.Message))

        End Try
        Return True
    End Function

    '-------------------------------------------------------------------------------
    '   機能：幾何情報の書き込み
    '   引数：strEachFileName = 書き込み先フィーチャクラス名
    '         strSIMFile      = SIMAファイル（フルパス）
    '         strOutPath      = 出力先パス
    '         strType         = データ種別
    '   機能説明：  フィーチャの書き込みを行う
    '-------------------------------------------------------------------------------
    Private Sub CreateFeature(ByVal strEachFileName As String, ByVal strSIMFile As String, ByVal strOutPath As String, ByVal strType As String)

        '-------------------------------------------------------------
        '「幾何情報書き込み」用必要な変数
        '-------------------------------------------------------------
        Dim pFeatureInsertCursor As IFeatureCursor
        ' Opens the class written by CreateShapefile, runs the builder for the code through one
        ' buffered insert cursor, flushes it, and then post-processes the class. A code without a
        ' builder case opens and flushes the cursor without inserting anything.
        Dim pFCInsert As IFeatureClass  'INSERT 制御用フィーチャクラス

        Dim pFeatureWorkspace As IFeatureWorkspace = Nothing

        'ファイルを挿入する FeatureWorkspace を取得
        pFeatureWorkspace = CType(m_pWS, IFeatureWorkspace)
        ' The layer serves only to open the class, which is read back into pFCInsert below.
        Dim pFeatureLayer As IFeatureLayer = New FeatureLayerClass

        pFeatureLayer.FeatureClass = pFeatureWorkspace.OpenFeatureClass(strEachFileName)
        pFeatureLayer.Name = pFeatureLayer.FeatureClass.AliasName

        pFCInsert = pFeatureLayer.FeatureClass
        ' Insert(True) buffers inserts. The builders flush every 100 features, and the Flush below
        ' writes the remainder.
        pFeatureInsertCursor = pFCInsert.Insert(True)

        Select Case strType
            Case "A01"
                '点データの書き込み
                Call PointFeature_A01(strEachFileName, pFCInsert, pFeatureInsertCursor, strSIMFile)
            Case "B01"
                '付属点データ
                Call PointFeature_B01(pFCInsert, pFeatureInsertCursor, strSIMFile)

            Case "D00"
                'ポリゴンデータの書き込み
                Call PolygonFeature_D00(pFCInsert, pFeatureInsertCursor, strSIMFile, strOutPath, strType)
            Case "D00_Line"
                'ポリラインデータの書き込み
                Call PolygonFeature_D00(pFCInsert, pFeatureInsertCursor, strSIMFile, strOutPath, strType)

            Case "E01"
                'ポリゴンデータの書き込み
                Call PolygonFeature_E01(pFCInsert, pFeatureInsertCursor, strSIMFile, strOutPath)
            Case "F00"
                Call PolylineFeature_F00(pFCInsert, pFeatureInsertCursor, strSIMFile, strOutPath)

            Case Else

        End Select
        'インサートカーソルFLUSH
        pFeatureInsertCursor.Flush()

        '取得した各カーソルの開放
        '********************************************************************************
        If System.Runtime.InteropServices.Marshal.IsComObject(pFeatureInsertCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pFeatureInsertCursor)
        pFeatureInsertCursor = Nothing
        '********************************************************************************
        '取得した各カーソルの開放ここまで
        '********************************************************************************

        ' ポリゴンの補正
        If Not m_OutType = OutTypeEnum.OUT_SDE And m_Simplify = True And strType = "D00" Then
            Call UtilGeoPro.RepairGeometry(m_strOutWS, strEachFileName, m_OutType)
        End If

        ' Rebuilt after all inserts and the repair so that the index covers the final shapes.
        Call m_pGDB.RebuildSpatialIndex(pFCInsert, 0, 0, 0)

        'ファイルクローズ
        '********************************************************************************
        pFCInsert = Nothing
        '********************************************************************************
        'ファイルクローズ　処理　ここまで
    End Sub

    '-------------------------------------------------------------------------------
    '   機能：点 feature 　A01
    '-------------------------------------------------------------------------------
    Private Sub PointFeature_A01(ByVal strFileName As String, ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor, ByVal strSIMFile As String)

        ' Inserts one point for each A01 line whose X and Y fields (3 and 4) are non-blank, and
        ' records the same point and attributes in m_dcFeatA01 under its point number. A01 lines
        ' must have at least seven fields, because fields 3 to 6 are read.
        Dim strAttrFields() As String
        Dim strValueBuffer As String

        Dim lngWcount As Long
        Dim lngAddCount As Long
        Dim i_icount As Long
        Dim lngWHandleDFP As Long
        Dim l_count As Long
        Dim pA01Buffer As IFeatureBuffer

        Dim pDFPointBuffer As IFeatureBuffer
        ' This buffer is refilled for every inserted point; the dictionary needs a separate buffer
        ' per point, made at each A01.
        pDFPointBuffer = pFeatureClass.CreateFeatureBuffer

        '----------------------------------------------------------------------
        'StreameReaderを使用してレコードを読み込み， 1レコード毎挿入処理
        '----------------------------------------------------------------------
        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        Do Until strDF_Pnt.EndOfStream
            '---------------------------------------
            '各レコードをカンマで分割する
            '---------------------------------------
            Dim pPntGeometryDF As IPoint
            strValueBuffer = strDF_Pnt.ReadLine
            strAttrFields = Split(strValueBuffer, ",")

            ' The code is compared after trimming here, unlike the count in ReadSIMAFile.
            If Trim(strAttrFields(0)) = "A01" Then
                '---------------------------------------------
                '座標が空の場合は処理しない
                '---------------------------------------------
                If Trim(strAttrFields(3)) = "" Or Trim(strAttrFields(4)) = "" Then
                    '処理なし
                Else
                    '座標処理
                    pPntGeometryDF = Me.SetXYZ_A01(strAttrFields)
                    '幾何情報書き込み
                    pDFPointBuffer.Shape = CType(pPntGeometryDF, IGeometry)
                    '属性書き込み
                    Call InsertEachValueA01(strAttrFields, pDFPointBuffer)
                    'POINTインサート
                    lngWHandleDFP = CLng(pFeatureCur.InsertFeature(pDFPointBuffer))
                    'PNTNOをキーにして、フィーチャをDICに詰める
                    '点コントロール画面を起動時、形状取得にPNTNOが必要となることで追加
                    pA01Buffer = pFeatureClass.CreateFeatureBuffer
                    ' A fresh buffer is needed because pDFPointBuffer is overwritten by the next
                    ' line; storing that buffer would leave every entry holding the last point.
                    pA01Buffer.Shape = CType(pPntGeometryDF, IGeometry)
                    Call InsertEachValueA01(strAttrFields, pA01Buffer)
                    ' The key is read from the inserted buffer at the index found on the fresh
                    ' one. Both buffers come from the same class, so the index matches.
                    m_dcFeatA01.Add(CLng(pDFPointBuffer.Value(pA01Buffer.Fields.FindField("PNTNO"))), CType(pA01Buffer, IFeature))

                    l_count = lngWHandleDFP + 1
                    lngAddCount = lngAddCount + 1
                    lngWcount = lngWcount + 1
                    i_icount = i_icount + 1

                    ' Example: 250 points flush at 100 and at 200, and CreateFeature flushes the
                    ' last 50.
                    Select Case i_icount
                        Case Is = 100
                            'インサートカーソルFLUSH
                            pFeatureCur.Flush()
                            i_icount = 0
                        Case Else
                            'そのまま
                    End Select

                End If
            End If
        Loop

        'ファイルクローズ
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

    End Sub

    ''' <summary>
    ''' Parses fields 3, 4 and 5 as doubles, with blanks as 0, and swaps the horizontal pair: SIMA
    ''' field 3 becomes map Y and field 4 becomes map X. Example: A01,7,P7,100.5,200.25,3 gives X
    ''' 200.25, Y 100.5, Z 3. CDbl follows the current culture's number format.
    ''' </summary>
    Private Function SetXYZ_A01(ByVal strEach() As String) As IPoint

        Dim dblX As Double
        Dim dblY As Double
        Dim dblZ As Double
        Dim pPoint As IPoint

        'Standard
        If Trim(strEach(3)) = "" Then
            dblX = 0
        Else
            dblX = CDbl(Trim(strEach(3)))
        End If

        If Trim(strEach(4)) = "" Then
            dblY = 0
        Else
            dblY = CDbl(Trim(strEach(4)))
        End If

        If Trim(strEach(5)) = "" Then
            dblZ = 0
        Else
            dblZ = CDbl(Trim(strEach(5)))
        End If

        'SIMAのX・Yを地図座標のY・Xとして設定
        pPoint = SetXYZ_Pnt(dblY, dblX, dblZ)

        SetXYZ_A01 = pPoint

    End Function

    '-------------------------------------------------------------------------------
    '   機能：点　A01 属性値を入れるメソッド
    '   引数：分割したレコード, 属性を設定するフィーチャバッファ
    '   戻値: なし
    '-------------------------------------------------------------------------------
    Private Sub InsertEachValueA01(ByVal strEach() As String, ByVal pFeatureBuffer As IFeatureBuffer)

        '点番号
        If Not strEach(1) = "" Then
            ' The point number is stored as a Long; PointFeature_A01 reads its dictionary key back
            ' from this field.
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("PNTNO")) = CLng(Trim(strEach(1)))
        Else
            SetZeroOrNull("PNTNO", pFeatureBuffer)
        End If

        '点名
        If Not strEach(2) = "" Then
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("PNTNAME")) = RTrim(strEach(2))
        Else
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("PNTNAME")) = ""
        End If

        'X座標
        If Not Trim(strEach(3)) = "" Then
            ' The X attribute takes field 4 and Y takes field 3, the same swap SetXYZ_A01 applies
            ' to the shape, so attributes and geometry agree.
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("X")) = CDbl(Trim(strEach(4)))
        Else
            Call SetZeroOrNull("X", pFeatureBuffer)
        End If

        'Y座標
        If Not Trim(strEach(4)) = "" Then
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("Y")) = CDbl(Trim(strEach(3)))
        Else
            Call SetZeroOrNull("Y", pFeatureBuffer)
        End If

        'Z座標
        If Not Trim(strEach(5)) = "" Then
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("Z")) = CDbl(Trim(strEach(5)))
        Else
            Call SetZeroOrNull("Z", pFeatureBuffer)
        End If

        'ジオイド高取得
        If Not Trim(strEach(6)) = "" Then
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField("GEOIDHGT")) = CDbl(Trim(strEach(6)))
        Else
            Call SetZeroOrNull("GEOIDHGT", pFeatureBuffer)
        End If

    End Sub '属性値挿入　ここまで

    '-------------------------------------------------------------------------------
    '   機能：多点 PointFeature_B01
    '-------------------------------------------------------------------------------
    Private Sub PointFeature_B01(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor, _
                                  ByVal strSIMFile As String)

        ' Writes the B01 points of each D00 or F00 block as separate point features. Inside a
        ' block, each B01 whose number is in m_dcFeatA01 adds an entry with that point's
        ' coordinates and name; a following B03 sets the entry's distance and a B04 its width. At
        ' D99 or F99 the entries are inserted with DFNO set to the block number, and the block
        ' state is cleared. B01 numbers not found are skipped.
        Dim bFlag As Boolean
        Dim i_count As Integer
        Dim i_icount As Long
        Dim lngNotFoundCount As Long
        Dim lngWHandleB01P As Long
        Dim pFeature As IFeature
        Dim pB01PointBuffer As IFeatureBuffer
        Dim pPntGeometry() As IPoint
        Dim pPointB01 As IPoint
        Dim strEachFields() As String
        Dim strValueBuffer As String
        Dim strFldName As String

        Dim dblXs() As Double = New Double() {0.0}
        Dim dblYs() As Double = New Double() {0.0}
        Dim dblZs() As Double = New Double() {0.0}

        Dim strDFNo As String = ""
        Dim strPntNo() As String = {""}
        Dim strPntName() As String = {""}
        Dim strDistance() As String = {""}
        Dim strWidth() As String = {""}

        Dim tms As Double = Timer
        pPointB01 = New Point

        '----------------------------------------------------------------------
        'StreameReaderを使用してレコードを読み込み， 1レコード毎挿入処理
        '----------------------------------------------------------------------
        pB01PointBuffer = pFeatureClass.CreateFeatureBuffer

        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        Do Until strDF_Pnt.EndOfStream
            strValueBuffer = strDF_Pnt.ReadLine
            strEachFields = Split(strValueBuffer, ",")

            ' Codes are matched untrimmed here.
            Select Case strEachFields(0)
                Case "D00"
                    bFlag = True
                    strDFNo = Trim(strEachFields(1))
                Case "F00"
                    bFlag = True
                    strDFNo = Trim(strEachFields(1))
                Case "D99", "F99"
                    ' i_count is the entry count. UBound(strPntNo) is the last entry index,
                    ' because each found B01 grows the arrays to exactly i_count + 1 before
                    ' incrementing.
                    ReDim pPntGeometry(UBound(strPntNo))
                    ' m_blnB01 is True only after a found B01 in this block, so a block without
                    ' found points writes nothing.
                    If m_blnB01 Then
                        i_count = 0
                        For i_count = 0 To UBound(strPntNo)
                            '点番号
                            If Not strPntNo(i_count) = "" Then
                                pB01PointBuffer.Value(pB01PointBuffer.Fields.FindField("PNTNO")) = CLng(Trim(strPntNo(i_count)))
                            Else
                                strFldName = "PNTNO"
                                SetZeroOrNull(strFldName, pB01PointBuffer)
                            End If

                            '点名
                            If Not strPntName(i_count) = "" Then
                                pB01PointBuffer.Value(pB01PointBuffer.Fields.FindField("PNTNAME")) = RTrim(strPntName(i_count))
                            Else
                                pB01PointBuffer.Value(pB01PointBuffer.Fields.FindField("PNTNAME")) = ""
                            End If

                            '距離
                            If Not strDistance(i_count) = "" Then
                                pB01PointBuffer.Value(pB01PointBuffer.Fields.FindField("DISTANCE")) = CDbl(Trim(strDistance(i_count)))
                            Else
                                strFldName = "DISTANCE"
                                SetZeroOrNull(strFldName, pB01PointBuffer)
                            End If

                            '幅員
                            If Not strWidth(i_count) = "" Then
                                pB01PointBuffer.Value(pB01PointBuffer.Fields.FindField("WIDTH")) = CDbl(Trim(strWidth(i_count)))
                            Else
                                strFldName = "WIDTH"
                                SetZeroOrNull(strFldName, pB01PointBuffer)
                            End If

                            '画地・路線番号
                            If Not strDFNo = "" Then
                                ' DFNO is the number on the most recent D00 or F00 line, so every
                                ' point of the block shares it.
                                pB01PointBuffer.Value(pB01PointBuffer.Fields.FindField("DFNO")) = CLng(Trim(strDFNo))
                            Else
                                strFldName = "DFNO"
                                SetZeroOrNull(strFldName, pB01PointBuffer)
                            End If

                            ReDim Preserve pPntGeometry(i_count)
                            ' Coordinates come from the stored A01 shape, which is already in map
                            ' order, so no swap is applied here.
                            pPntGeometry(i_count) = SetXYZ_Pnt(dblXs(i_count), dblYs(i_count), dblZs(i_count))
                            pB01PointBuffer.Shape = CType(pPntGeometry(i_count), IGeometry)
                            lngWHandleB01P = CLng(pFeatureCur.InsertFeature(pB01PointBuffer))

                            i_icount = i_icount + 1
                            If i_icount = 100 Then
                                'インサートカーソルFLUSH
                                pFeatureCur.Flush()
                                i_icount = 0
                            End If
                        Next
                        ' Block state is reset so the next block starts a new entry list at index
                        ' 0; the arrays shrink when the next found B01 redims them.
                        bFlag = False
                        lngNotFoundCount = 0
                        i_count = 0
                        lngWHandleB01P = 0
                        m_blnB01 = False
                    End If

                Case "B01", "B03", "B04"
                    If bFlag = True Then
                        Select Case strEachFields(0)
                            Case "B01"
                                'A01で格納したフィーチャを点番号で取得
                                m_dcFeatA01.TryGetValue(CLng(strEachFields(1)), pFeature)
                                If pFeature Is Nothing Then
                                    lngNotFoundCount = lngNotFoundCount + 1
                                Else
                                    m_blnB01 = True
                                    ReDim Preserve strPntNo(i_count)
                                    strPntNo(i_count) = Trim(strEachFields(1))
                                    pPointB01 = CType(pFeature.Shape, IPoint)
                                    ReDim Preserve strPntName(i_count), dblXs(i_count), dblYs(i_count), dblZs(i_count), strDistance(i_count), strWidth(i_count)
                                    strPntName(i_count) = RTrim(CStr(pFeature.Value(pFeature.Fields.FindField("PNTNAME"))))
                                    '点x
                                    dblXs(i_count) = pPointB01.X
                                    '点y
                                    dblYs(i_count) = pPointB01.Y
                                    '点Z
                                    If IsNothing(pPointB01.Z) Or m_WithZ = False Then
                                        dblZs(i_count) = 0.0
                                    Else
                                        dblZs(i_count) = pPointB01.Z
                                    End If
                                    strDistance(i_count) = ""
                                    strWidth(i_count) = ""
                                    i_count = i_count + 1
                                End If
                            ' B03 and B04 step back to the latest entry, fill it and step forward
                            ' again, so they must follow a found B01 in the same block.
                            Case "B03"  '距離
                                i_count = i_count - 1
                                If Not strEachFields(1) = "" Then
                                    strDistance(i_count) = Trim(strEachFields(1))
                                Else
                                    strDistance(i_count) = ""
                                End If
                                i_count = i_count + 1
                            Case "B04"  '幅員
                                i_count = i_count - 1
                                ' The width comes from field 4 of the B04 line.
                                If Not strEachFields(4) = "" Then
                                    strWidth(i_count) = Trim(strEachFields(4))
                                Else
                                    strWidth(i_count) = ""
                                End If
                                i_count = i_count + 1
                        End Select
                    End If
            End Select
        Loop
        'ファイルクローズ
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

        ' Only this counter is zeroed here; ReadSIMAFile zeroes the rest.
        mlngRecCount_B01 = 0

    End Sub

    ''' <summary>
    ''' Builds a point whose Z awareness follows m_WithZ. Z is set only when that is on, so a point
    ''' without Z awareness carries no Z value.
    ''' </summary>
    Private Function SetXYZ_Pnt(ByVal dblX As Double, ByVal dblY As Double, ByVal dblZ As Double) As IPoint

        Dim pPoint As IPoint = New Point
        With pPoint
            CType(pPoint, ESRI.ArcGIS.Geometry.IZAware).ZAware = m_WithZ
            .PutCoords(dblX, dblY)
            If m_WithZ = True Then
                .Z = dblZ
            End If
        End With
        SetXYZ_Pnt = pPoint

    End Function
    ''' <summary>
    ''' Shapefile attribute tables cannot hold null, so blanks become 0 there; geodatabase output
    ''' stores DBNull.
    ''' </summary>
    Private Sub SetZeroOrNull(strFldName As String, _
                              pFeatureBuffer As IFeatureBuffer)
        If m_OutType = OutTypeEnum.OUT_SHP Then
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField(strFldName)) = 0
        Else
            pFeatureBuffer.Value(pFeatureBuffer.Fields.FindField(strFldName)) = DBNull.Value
        End If
    End Sub
    ''' <summary>
    ''' The same rule for table rows written through an IRowBuffer.
    ''' </summary>
    Private Sub SetZeroOrNull2(strFldName As String, pRowBuffer As IRowBuffer)
        If m_OutType = OutTypeEnum.OUT_SHP Then
            pRowBuffer.Value(pRowBuffer.Fields.FindField(strFldName)) = 0
        Else
            pRowBuffer.Value(pRowBuffer.Fields.FindField(strFldName)) = DBNull.Value
        End If
    End Sub
    '-------------------------------------------------------------------------------
    '  機能：テーブル・レコード書き込み処理 VALUE
    '   引数：テーブル名, SIMAファイル, 出力先パス, データ種別
    '   機能説明：データ種別ごとのレコードをテーブルへ書き込む
    '-------------------------------------------------------------------------------
    Private Sub CreateTableValue(ByVal strEachFileName As String, ByVal strSIMFile As String, ByVal strOutPath As String, ByVal strType As String)

        ' Opens the table made by CreateShapefile, fills it through one buffered insert cursor,
        ' then flushes and releases the cursor.
        Dim pFeatureWorkspace As IFeatureWorkspace = Nothing

        pFeatureWorkspace = CType(m_pWS, IFeatureWorkspace)

        'テーブルを開いてインサートカーソルを取得
        Dim pTable As ITable = pFeatureWorkspace.OpenTable(strEachFileName)
        Dim pCursor As ICursor = pTable.Insert(True)

        Select Case strType
            Case "B04"
                Call Table_B04(pTable, pCursor, strSIMFile, strOutPath)
            Case "C01"
                Call Table_C01(pTable, pCursor, strSIMFile, strOutPath)
            Case "C03"
                Call Table_C03(pTable, pCursor, strSIMFile, strOutPath)
            Case "C04"
                Call Table_C04(pTable, pCursor, strSIMFile, strOutPath)
            Case "D00_T"
                ' D00_T rows are written only into an empty table.
                If pTable.RowCount(Nothing) = 0 Then
                    Call Table_D00(pTable, pCursor, strSIMFile, strOutPath)
                End If
        End Select
        'インサートカーソルFLUSH
        pCursor.Flush()
        If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
        pTable = Nothing
        pFeatureWorkspace = Nothing

    End Sub

    '-------------------------------------------------------------------------------
    '   機能：polygon D00
    '   機能説明：画地データ（D00～D99）からポリゴン・ポリラインを作成
    '-------------------------------------------------------------------------------
    Private Sub PolygonFeature_D00(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor, _
                                   ByVal strSIMFile As String, ByVal strOutPath As String, ByVal strType As String)

        ' Builds one polygon (D00) or closed polyline (D00_Line) for each D00...D99 block from the
        ' coordinates of its B01 points, taken from m_dcFeatA01. A C01 between two B01 lines marks
        ' an arc from the point before it to the point after it; a C01 just before D99 marks an
        ' arc from the last point back to the first. Attributes come from the D00 line. A D00
        ' followed directly by D99 is stored in mstrKakuchiData instead of becoming a feature.
        Dim bC01Flag As Boolean
        Dim bArcClosed As Boolean
        Dim idx_curve As Integer
        Dim idx_seg As Integer
        Dim intPntCount As Integer
        Dim intInsFID2 As Integer
        Dim lngShpCount As Long
        Dim idx_max As Integer
        Dim lngShpCurCount As Integer
        Dim pSegments() As ISegment = Nothing
        Dim strDF_Pnt As System.IO.StreamReader
        Dim idx_l As Integer
        Dim intFldIdx As Integer
        Dim idx_n As Integer
        Dim intType As Integer
        Dim idx_point As Integer
        Dim lngInsFID As Integer
        Dim intNextFID As Integer
        Dim pCirArc As ICircularArc
        Dim pCirConst As IConstructCircularArc
        Dim pPointD00F As IFeature
        Dim pPointBuffer As IFeatureBuffer
        Dim pField As IField
        Dim pLine As ILine
        Dim pPtCollection As IPointCollection
        Dim pPointArray() As IPoint
        Dim pB01Point As IPoint
        Dim pShpcolslgmnt As ISegmentCollection = Nothing
        Dim pTopo As ITopologicalOperator4
        Dim strValueFields() As String
        Dim strEachSub() As String
        Dim strKaku As String
        Dim strBuffer As String
        Dim strKZero As String
        Dim strType1 As String

        '曲線情報
        Dim dblRadius() As Double = New Double() {0.0}
        Dim intCurveType() As Integer = New Integer() {0}
        Dim blnCCW() As Boolean = New Boolean() {False}
        Dim blnMinor() As Boolean = New Boolean() {False}
        '構成点座標
        Dim dblX() As Double = New Double() {0.0}
        Dim dblY() As Double = New Double() {0.0}
        Dim dblZ() As Double = New Double() {0.0}

        ' Holds the previous line. At D99 it tells whether the block was empty (D00) or ended with
        ' a curve (C01).
        Dim strEch As String = ""
        ' Set at the first D00 and never cleared; B01 lines before it are ignored.
        Dim bFlgHD00 As Boolean = False
        Dim p1stPointArray(0) As IPoint
        Dim pEPointArray(1) As IPoint
        ' Cleared at the start so that only point-less blocks found in this call can set it.
        m_blnB01 = False

        If strType = "D00" Then
            strType1 = "画地データ(D00)ポリゴン：　"
        Else
            strType1 = "画地データ(D00)ポリライン：　"
        End If

        pEPointArray(0) = New Point
        pEPointArray(1) = New Point
        p1stPointArray(0) = New Point
        pB01Point = New Point

        ' One buffer is reused for every parcel, so each D00 sets every field, an empty one
        ' included.
        pPointBuffer = pFeatureClass.CreateFeatureBuffer

        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        ' The loop bound matters little: each D00 line resets idx_l to 0, and the inner loop reads
        ' to the end of the file, so the reading happens in the first pass. The Exit For
        ' statements below leave this loop and stop reading.
        For idx_l = 0 To mlngRecCount_D00 - 1

            Do Until strDF_Pnt.EndOfStream
                strBuffer = strDF_Pnt.ReadLine
                strValueFields = Split(strBuffer, ",")
                Select Case strValueFields(0)
                    ' Starts a block: resets the curve index, point count and closing-arc flag,
                    ' and writes the D00 attributes into the shared buffer.
                    Case "D00"
                        idx_l = 0
                        idx_curve = 0
                        intPntCount = 0
                        bArcClosed = False

                        '画地番号
                        If Not strValueFields(1) = "" Then
                            pPointBuffer.Value(pPointBuffer.Fields.FindField("KAKUCHINO")) = CLng(Trim(strValueFields(1)))
                        Else
                            strKaku = "KAKUCHINO"
                            SetZeroOrNull(strKaku, pPointBuffer)
                        End If

                        '地番
                        If Not strValueFields(2) = "" Then
                            ' CHIBAN is passed with the field's length to UtlString.LeftB before
                            ' it is stored.
                            intFldIdx = pPointBuffer.Fields.FindField("CHIBAN")
                            pField = pPointBuffer.Fields.Field(intFldIdx)
                            pPointBuffer.Value(intFldIdx) = UtlString.LeftB(Trim(strValueFields(2)), pField.Length)
                        Else
                            pPointBuffer.Value(pPointBuffer.Fields.FindField("CHIBAN")) = ""
                        End If

                        '種別
                        If Not strValueFields(3) = "" Then
                            pPointBuffer.Value(pPointBuffer.Fields.FindField("TYPE")) = CLng(Trim(strValueFields(3)))
                            intType = CInt(Trim(strValueFields(3)))
                        Else
                            strKaku = "TYPE"
                            SetZeroOrNull(strKaku, pPointBuffer)
                        End If

                        bFlgHD00 = True

                    Case "D99"
                        ' The curve index restarts so that arc parameters are read from index 0 in
                        ' block order.
                        idx_curve = 0
                        If Not strEch = "" Then
                            strEachSub = Split(strEch, ",")

                            ' A D00 directly before D99 means a block with no points. Its line is
                            ' kept for Table_D00, and no feature is written.
                            If Trim(strEachSub(0)) = "D00" Then
                                '直前がD00（構成点なし）ならば、画地データとして格納
                                m_blnB01 = True
                                ReDim Preserve mstrKakuchiData(idx_max)
                                mstrKakuchiData(idx_max) = strEch
                                strEch = ""
                                idx_max = idx_max + 1
                            Else
                                idx_point = 0
                                ' Once any C01 has been read, this branch builds every later block
                                ' segment by segment, including blocks with only straight edges,
                                ' because bC01Flag is not cleared.
                                If bC01Flag Then
                                    '曲線を含む場合はセグメントで作成
                                    If strType = "D00" Then
                                        pShpcolslgmnt = CType(New Polygon, ISegmentCollection)
                                    Else
                                        pShpcolslgmnt = CType(New Polyline, ISegmentCollection)
                                    End If
                                    CType(pShpcolslgmnt, IZAware).ZAware = m_WithZ

                                    idx_n = 0
                                    ' Example: B01 p0, B01 p1, C01, B01 p3, D99 gives dblX [x0,
                                    ' x1, 0, x3] and intPntCount 4. Index 0 sets the start, and
                                    ' index 1 adds line p0-p1. Index 2 has X 0, so an arc joins p1
                                    ' and p3 and the loop skips index 3. After the loop, a line
                                    ' closes p3 back to p0.
                                    For idx_n = 0 To intPntCount - 1
                                        If idx_n = 0 Then
                                            '始点
                                            CType(pEPointArray(0), IZAware).ZAware = m_WithZ
                                            pEPointArray(0).PutCoords(dblX(idx_n), dblY(idx_n))
                                            If dblZ(idx_n) = 0 Or m_WithZ = False Then
                                                pEPointArray(0).Z = 0
                                            Else
                                                pEPointArray(0).Z = dblZ(idx_n)
                                            End If
                                            CType(p1stPointArray(0), IZAware).ZAware = m_WithZ
                                            p1stPointArray(0) = pEPointArray(0)
                                            idx_point = idx_point + 1
                                        Else
                                            ' This is the last slot and the previous line was C01,
                                            ' so the arc runs from the last real point back to the
                                            ' first, and no closing line is added. Example: B01
                                            ' p0, B01 p1, C01, D99 gives line p0-p1, then arc
                                            ' p1-p0.
                                            If idx_n = intPntCount - 1 Then
                                                If Not strEch = "" Then
                                                    strEachSub = Split(strEch, ",")
                                                    If Trim(strEachSub(0)) = "C01" Then
                                                        '最後が曲線の場合、始点と円弧で結ぶ
                                                        pCirConst = CType(New CircularArc, IConstructCircularArc)
                                                        pCirArc = CType(pCirConst, ICircularArc)
                                                        pEPointArray(0).PutCoords(dblX(idx_point - 1), dblY(idx_point - 1))
                                                        CType(pEPointArray(0), IZAware).ZAware = m_WithZ
                                                        If m_WithZ = True Then
                                                            pEPointArray(0).Z = dblZ(idx_point - 1)
                                                            pEPointArray(1).Z = dblZ(0)
                                                        End If
                                                        pEPointArray(1).PutCoords(dblX(0), dblY(0))
                                                        pCirConst.ConstructEndPointsRadius(pEPointArray(0), pEPointArray(1), blnCCW(idx_curve), dblRadius(idx_curve), blnMinor(idx_curve))
                                                        pShpcolslgmnt.AddSegment(CType(pCirArc, ISegment), Type.Missing, Type.Missing)
                                                        idx_curve = idx_curve + 1
                                                        bArcClosed = True
                                                        Exit For
                                                    End If
                                                End If
                                            End If

                                            ' An X of exactly 0 is how a C01 slot is recognized:
                                            ' C01 advances intPntCount without writing
                                            ' coordinates, and the next B01's ReDim Preserve
                                            ' leaves that slot at 0. A real point with X 0 is
                                            ' therefore also taken as an arc slot.
                                            If dblX(idx_n) = 0 Then
                                                '曲線（前後の点を円弧で結ぶ）
                                                pCirConst = CType(New CircularArc, IConstructCircularArc)
                                                pCirArc = CType(pCirConst, ICircularArc)
                                                pEPointArray(0).PutCoords(dblX(idx_point - 1), dblY(idx_point - 1))
                                                CType(pEPointArray(0), IZAware).ZAware = m_WithZ
                                                If m_WithZ = True Then
                                                    pEPointArray(0).Z = dblZ(idx_point - 1)
                                                    pEPointArray(1).Z = dblZ(idx_point + 1)
                                                End If
                                                pEPointArray(1).PutCoords(dblX(idx_point + 1), dblY(idx_point + 1))
                                                pCirConst.ConstructEndPointsRadius(pEPointArray(0), pEPointArray(1), blnCCW(idx_curve), dblRadius(idx_curve), blnMinor(idx_curve))
                                                pShpcolslgmnt.AddSegment(CType(pCirArc, ISegment), Type.Missing, Type.Missing)
                                                ' The arc's end becomes the start of the next
                                                ' segment, and a new Point object receives the next
                                                ' end.
                                                pEPointArray(0) = pEPointArray(1)
                                                pEPointArray(1) = New Point
                                                idx_point = idx_point + 2
                                                idx_n = idx_n + 1
                                                idx_seg = idx_seg + 1
                                                idx_curve = idx_curve + 1
                                            Else
                                                '直線
                                                pLine = New Line
                                                CType(pEPointArray(1), IZAware).ZAware = m_WithZ
                                                pEPointArray(1).PutCoords(dblX(idx_point), dblY(idx_point))
                                                If m_WithZ = True Then
                                                    pEPointArray(1).Z = dblZ(idx_point)
                                                End If
                                                CType(pLine.FromPoint, IZAware).ZAware = m_WithZ
                                                CType(pLine.ToPoint, IZAware).ZAware = m_WithZ
                                                pLine.PutCoords(pEPointArray(0), pEPointArray(1))
                                                ReDim Preserve pSegments(idx_seg)
                                                pSegments(idx_seg) = CType(pLine, ISegment)
                                                CType(pSegments(idx_seg).FromPoint, IZAware).ZAware = m_WithZ
                                                CType(pSegments(idx_seg).ToPoint, IZAware).ZAware = m_WithZ
                                                pShpcolslgmnt.AddSegment(pSegments(idx_seg), Type.Missing, Type.Missing)
                                                pEPointArray(0) = pEPointArray(1)
                                                pEPointArray(1) = New Point
                                                idx_seg = idx_seg + 1
                                                idx_point = idx_point + 1
                                            End If
                                        End If
                                    Next

                                    ' After an arc that already returned to the first point, no
                                    ' closing line is added.
                                    If bArcClosed Then
                                    Else
                                        '終点と始点を直線で結ぶ
                                        pLine = New Line
                                        pLine.PutCoords(pEPointArray(0), p1stPointArray(0))
                                        ReDim Preserve pSegments(idx_seg)
                                        pSegments(idx_seg) = CType(pLine, ISegment)
                                        CType(pSegments(idx_seg).FromPoint, IZAware).ZAware = m_WithZ
                                        CType(pSegments(idx_seg).ToPoint, IZAware).ZAware = m_WithZ
                                        pShpcolslgmnt.AddSegment(pSegments(idx_seg), Type.Missing, Type.Missing)
                                    End If

                                    pPointBuffer.Shape = CType(pShpcolslgmnt, IGeometry)
                                    ' Shapeファイル座標系定義 ShapeファイルもGDBも
                                    If Not m_pSR Is Nothing Then
                                        pPointBuffer.Shape.SpatialReference = m_pSR
                                    End If
                                    ' For SDE, each D00 polygon is simplified before insert, since
                                    ' CreateFeature's repair step skips SDE. Polylines are left as
                                    ' built.
                                    If m_OutType = OutTypeEnum.OUT_SDE And strType = "D00" Then
                                        pTopo = CType(pPointBuffer.Shape, ITopologicalOperator4)
                                        pTopo.IsKnownSimple = False
                                        pTopo.Simplify()
                                    End If

                                    ' The insert returns the new feature's object ID.
                                    lngInsFID = CInt(pFeatureCur.InsertFeature(pPointBuffer))

                                    lngShpCount = lngShpCount + 1
                                    If lngShpCount = 100 Then
                                        'インサートカーソルFLUSH
                                        pFeatureCur.Flush()
                                        lngShpCount = 0
                                    End If

                                    lngShpCurCount = lngInsFID + 1
                                    ' Reading stops once an insert returns an ID equal to the D00
                                    ' count. Exit For leaves the idx_l loop, not the segment loop,
                                    ' which has already ended.
                                    If lngInsFID = mlngRecCount_D00 Then
                                        Exit For
                                    End If
                                Else
                                    '直線のみの場合は構成点で作成
                                    idx_n = 0
                                    ' For straight-only blocks, builds a closed point list of
                                    ' intPntCount + 1 vertices, the last repeating the first.
                                    ' Example: points p0, p1, p2 give p0, p1, p2, p0.
                                    idx_seg = 0
                                    ReDim pPointArray(intPntCount)
                                    For idx_n = 0 To intPntCount - 1
                                        For idx_seg = 0 To intPntCount - 1
                                            pPointArray(idx_seg) = New Point
                                            pPointArray(idx_seg).PutCoords(dblX(idx_seg), dblY(idx_seg))
                                            If m_WithZ = True Then
                                                pPointArray(idx_seg).Z = dblZ(idx_seg)
                                            End If
                                        Next
                                    Next
                                    '始点で閉じる
                                    pPointArray(intPntCount) = New Point
                                    pPointArray(intPntCount).PutCoords(dblX(0), dblY(0))
                                    If m_WithZ = True Then
                                        pPointArray(intPntCount).Z = dblZ(0)
                                    End If

                                    ' The same points go into a Polygon for D00 or a Polyline for
                                    ' D00_Line, so D00_Line also closes back to its start.
                                    If strType = "D00" Then
                                        pPtCollection = CType(New Polygon, IPointCollection)
                                    Else
                                        pPtCollection = CType(New Polyline, IPointCollection)
                                    End If
                                    CType(pPtCollection, IZAware).ZAware = m_WithZ

                                    For idx_seg = 0 To UBound(pPointArray)
                                        pPtCollection.AddPoint(pPointArray(idx_seg), Type.Missing, Type.Missing)
                                    Next

                                    pPointBuffer.Shape = CType(pPtCollection, IGeometry)
                                    ' Shapeファイル座標系定義 ShapeファイルもGDBも
                                    If Not m_pSR Is Nothing Then
                                        pPointBuffer.Shape.SpatialReference = m_pSR
                                    End If
                                    If m_OutType = OutTypeEnum.OUT_SDE And strType = "D00" Then
                                        pTopo = CType(pPointBuffer.Shape, ITopologicalOperator4)
                                        pTopo.IsKnownSimple = False
                                        pTopo.Simplify()
                                    End If

                                    intInsFID2 = CInt(pFeatureCur.InsertFeature(pPointBuffer))
                                    If m_pWS Is Nothing Then
                                        intNextFID = intInsFID2 + lngShpCurCount + 1
                                    Else
                                        intNextFID = intInsFID2 + lngShpCurCount + 1
                                    End If

                                    lngShpCount = lngShpCount + 1
                                    If lngShpCount = 100 Then
                                        'インサートカーソルFLUSH
                                        pFeatureCur.Flush()
                                        lngShpCount = 0
                                    End If
                                End If

                                ' intInsFID2 is set only on the straight-only branch.
                                If intInsFID2 = mlngRecCount_D00 Then
                                    Exit For
                                End If
                            End If
                        End If
                        ' Reset so the next block's points start at index 0; the coordinate arrays
                        ' keep their size until the next B01 redims them.
                        intPntCount = 0

                    ' A missing point number gets no slot, so it leaves no gap and is not read as
                    ' an arc.
                    Case "B01"
                        If bFlgHD00 Then
                            'A01で格納したフィーチャを点番号で取得
                            m_dcFeatA01.TryGetValue(CLng(strValueFields(1)), pPointD00F)
                            If Not pPointD00F Is Nothing Then
                                pB01Point = CType(pPointD00F.Shape, IPoint)
                                ReDim Preserve dblX(intPntCount), dblY(intPntCount), dblZ(intPntCount)
                                dblX(intPntCount) = pB01Point.X
                                dblY(intPntCount) = pB01Point.Y
                                If IsNothing(pB01Point.Z) Or m_WithZ = False Then
                                    dblZ(intPntCount) = 0.0
                                Else
                                    dblZ(intPntCount) = pB01Point.Z
                                End If
                                intPntCount = intPntCount + 1
                            End If
                        End If

                    Case "C01"
                        ' Each C01 adds one entry of radius, minor flag and direction at
                        ' idx_curve; the build loop consumes them in the same order.
                        ReDim Preserve dblRadius(idx_curve), intCurveType(idx_curve), blnMinor(idx_curve), blnCCW(idx_curve)
                        bC01Flag = True
                        '半径（符号を除く）
                        If Left(Trim(strValueFields(2)), 1) = "-" Then
                            ' The radius is stored without its sign; the sign only decides the
                            ' direction below. Example: C01,0,-25 gives radius 25, minor arc,
                            ' clockwise.
                            dblRadius(idx_curve) = CDbl(Right(Trim(strValueFields(2)), Len(Trim(strValueFields(2))) - 1))
                        Else
                            dblRadius(idx_curve) = CDbl(strValueFields(2))
                        End If
                        intCurveType(idx_curve) = CInt(strValueFields(1))
                        ' A first field of 0 selects the minor arc; any other value selects the
                        ' major arc.
                        If intCurveType(idx_curve) = 0 Then
                            blnMinor(idx_curve) = True
                        Else
                            blnMinor(idx_curve) = False
                        End If
                        '半径の符号で回転方向を判定
                        strKZero = Trim(strValueFields(2))
                        ' A negative radius means clockwise (isCCW False), otherwise
                        ' counterclockwise, as passed to ConstructEndPointsRadius.
                        If Left(strKZero, 1) = "-" Then
                            blnCCW(idx_curve) = False
                        Else
                            blnCCW(idx_curve) = True
                        End If
                        ' The point count advances without coordinates, leaving the slot with X 0
                        ' that the build loop reads as an arc.
                        intPntCount = intPntCount + 1
                        idx_curve = idx_curve + 1
                End Select
                ' Saved after every line, so at D99 it holds the line just before D99.
                strEch = strBuffer
            Loop
        Next idx_l

        'ファイルクローズ
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

    End Sub

    '-------------------------------------------------------------------------------
    '   機能：polygon E01
    '   機能説明：三斜データ（E01～E99）からポリゴンを作成
    '-------------------------------------------------------------------------------
    Private Sub PolygonFeature_E01(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor, ByVal strSIMFile As String, ByVal strOutPath As String)

        ' Builds one triangle polygon for each E01 line, inserted when the block's E99 is read.
        ' Each E01 names points A, B and C, whose coordinates come from m_dcFeatA01; an unknown
        ' number leaves that vertex at 0,0. A following E03 attaches the three side lengths, base
        ' and height to the latest E01. Attribute values equal to 0 are written through
        ' SetZeroOrNull.
        Dim point_count As Integer
        Dim idx_max As Integer
        Dim bFlag2 As Boolean = False
        m_blnB01 = False
        Dim dblX1() As Double = New Double() {0.0}
        Dim dblY1() As Double = New Double() {0.0}
        Dim dblX2() As Double = New Double() {0.0}
        Dim dblY2() As Double = New Double() {0.0}
        Dim dblX3() As Double = New Double() {0.0}
        Dim dblY3() As Double = New Double() {0.0}
        Dim dblZ1() As Double = New Double() {0.0}
        Dim dblZ2() As Double = New Double() {0.0}
        Dim dblZ3() As Double = New Double() {0.0}

        Dim dblABLen() As Double
        Dim dblBCLen() As Double
        Dim dblCALen() As Double
        Dim dblBase() As Double
        Dim dblHeight() As Double

        Dim lngPosiIDA01() As Long
        Dim lngPosiIDB01() As Long
        Dim lngPosiIDC01() As Long

        Dim strB01PntName() As String
        Dim strB02PntName() As String
        Dim strC01PntName() As String

        Dim strValueFields() As String
        Dim strBuffer As String
        Dim strKaku As String
        Dim i As Integer
        Dim j_ccount As Integer
        Dim lngInsFID As Integer
        Dim lngFId As Integer
        Dim lngPolyRecNo As Long
        Dim idx_l As Integer
        Dim pFeatureBuf As IFeature
        Dim pPointBuffer As IFeatureBuffer
        Dim pPolygonE01 As IPointCollection
        Dim pE01Point() As IPoint
        Dim pTopo As ITopologicalOperator2

        Dim pPointCurvD00 As IPoint = New Point

        pPointBuffer = pFeatureClass.CreateFeatureBuffer

        '配列の最大数の設定
        Dim mxcnt As Integer
        ' The arrays are sized to the file's total E01 count. point_count restarts at 0 after each
        ' E99, so indexes stay below that total.
        mxcnt = mlngRecCount_E01 - 1

        ReDim lngPosiIDA01(mxcnt)
        ReDim lngPosiIDB01(mxcnt)
        ReDim lngPosiIDC01(mxcnt)
        ReDim strB01PntName(mxcnt)
        ReDim strB02PntName(mxcnt)
        ReDim strC01PntName(mxcnt)
        ReDim dblABLen(mxcnt)
        ReDim dblBCLen(mxcnt)
        ReDim dblCALen(mxcnt)
        ReDim dblBase(mxcnt)
        ReDim dblHeight(mxcnt)

        '----------------------------------------------------------------------
        'StreameReaderを使用してレコードを読み込み， 1レコード毎挿入処理
        '----------------------------------------------------------------------
        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        ' Each pass of this loop handles one block: Exit Do at E99 returns here, and the next pass
        ' continues reading after it. Example: an E00 count of 2 gives three passes, and the last
        ' one finds the end of the file.
        For idx_l = 0 To mlngRecCount_E00
            Do Until strDF_Pnt.EndOfStream
                strBuffer = strDF_Pnt.ReadLine
                strValueFields = Split(strBuffer, ",")

                Select Case strValueFields(0)
                    Case "D00"
                        lngPolyRecNo = CLng(Trim(strValueFields(1)))
                    Case "E01"
                        If Not Trim(strValueFields(1)) = "" Then
                            ' A blank point number becomes 0, which is later written as zero or
                            ' null.
                            lngPosiIDA01(point_count) = CLng(Trim(strValueFields(1)))
                        Else
                            lngPosiIDA01(point_count) = CLng(0)
                        End If

                        If Not strValueFields(2) = "" Then
                            strB01PntName(point_count) = Trim(strValueFields(2))
                        Else
                            strB01PntName(point_count) = ""
                        End If

                        If Not strValueFields(3) = "" Then
                            lngPosiIDB01(point_count) = CLng(Trim(strValueFields(3)))
                        Else
                            lngPosiIDB01(point_count) = CLng(0)
                        End If

                        If Not strValueFields(4) = "" Then
                            strB02PntName(point_count) = Trim(strValueFields(4))
                        Else
                            strB02PntName(point_count) = ""
                        End If

                        If Not strValueFields(5) = "" Then
                            lngPosiIDC01(point_count) = CLng(Trim(strValueFields(5)))
                        Else
                            lngPosiIDC01(point_count) = CLng(0)
                        End If

                        If Not strValueFields(6) = "" Then
                            strC01PntName(point_count) = Trim(strValueFields(6))
                        Else
                            strC01PntName(point_count) = ""
                        End If

                        ReDim Preserve dblX1(point_count), dblY1(point_count), dblX2(point_count), dblY2(point_count), dblX3(point_count), dblY3(point_count), dblZ1(point_count), dblZ2(point_count), dblZ3(point_count)

                        '点Ａ
                        m_dcFeatA01.TryGetValue(lngPosiIDA01(point_count), pFeatureBuf)

                        ' TryGetValue sets pFeatureBuf to Nothing on a miss, so a missing point
                        ' leaves the new array slot at 0 rather than reusing the previous point.
                        If Not pFeatureBuf Is Nothing Then
                            pPointCurvD00 = CType(pFeatureBuf.Shape, IPoint)
                            dblX1(point_count) = pPointCurvD00.X
                            dblY1(point_count) = pPointCurvD00.Y
                            If IsNothing(pPointCurvD00.Z) Or m_WithZ = False Then
                                dblZ1(point_count) = 0.0
                            Else
                                dblZ1(point_count) = pPointCurvD00.Z
                            End If

                        End If

                        '点Ｂ
                        m_dcFeatA01.TryGetValue(lngPosiIDB01(point_count), pFeatureBuf)

                        If Not pFeatureBuf Is Nothing Then
                            pPointCurvD00 = CType(pFeatureBuf.Shape, IPoint)
                            dblX2(point_count) = pPointCurvD00.X
                            dblY2(point_count) = pPointCurvD00.Y
                            If IsNothing(pPointCurvD00.Z) Or m_WithZ = False Then
                                dblZ2(point_count) = 0.0
                            Else
                                dblZ2(point_count) = pPointCurvD00.Z
                            End If

                        End If

                        '点Ｃ
                        m_dcFeatA01.TryGetValue(lngPosiIDC01(point_count), pFeatureBuf)

                        If Not pFeatureBuf Is Nothing Then
                            pPointCurvD00 = CType(pFeatureBuf.Shape, IPoint)
                            dblX3(point_count) = pPointCurvD00.X
                            dblY3(point_count) = pPointCurvD00.Y
                            If IsNothing(pPointCurvD00.Z) Or m_WithZ = False Then
                                dblZ3(point_count) = 0.0
                            Else
                                dblZ3(point_count) = pPointCurvD00.Z
                            End If

                        End If

                        'カウントアップ
                        point_count = point_count + 1
                        idx_max = point_count
                    ' E03 writes into the E01 just read by stepping point_count back and then
                    ' forward again, so it must follow an E01.
                    Case "E03"
                        'カウントダウン
                        point_count = point_count - 1

                        dblABLen(point_count) = CDbl(Trim(strValueFields(1)))   'A点からB点の距離
                        dblBCLen(point_count) = CDbl(Trim(strValueFields(2)))   'B点からC点の距離
                        dblCALen(point_count) = CDbl(Trim(strValueFields(3)))   'C点からA点の距離
                        dblBase(point_count) = CDbl(Trim(strValueFields(4)))   '底辺
                        dblHeight(point_count) = CDbl(Trim(strValueFields(5)))   '高さ

                        'カウントアップ
                        point_count = point_count + 1
                    ' Writes every triangle gathered since the last E99; idx_max still holds the
                    ' count from the block's last E01.
                    Case "E99"
                        i = 0
                        point_count = 0
                        For j_ccount = 0 To idx_max - 1
                            pPolygonE01 = CType(New Polygon, IPointCollection)
                            CType(pPolygonE01, IZAware).ZAware = m_WithZ
                            '点Ａ
                            If Not (lngPosiIDA01(j_ccount) = 0) Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("APNTNO")) = CLng(lngPosiIDA01(j_ccount))
                            Else
                                strKaku = "APNTNO"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If
                            pPointBuffer.Value(pPointBuffer.Fields.FindField("APNTNAME")) = CStr(strB01PntName(j_ccount))

                            '点Ｂ
                            If Not (lngPosiIDB01(j_ccount) = 0) Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("BPNTNO")) = CLng(lngPosiIDB01(j_ccount))
                            Else
                                strKaku = "BPNTNO"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If
                            pPointBuffer.Value(pPointBuffer.Fields.FindField("BPNTNAME")) = CStr(strB02PntName(j_ccount))

                            '点Ｃ
                            If Not (lngPosiIDC01(j_ccount) = 0) Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("CPNTNO")) = CLng(lngPosiIDC01(j_ccount))
                            Else
                                strKaku = "CPNTNO"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If
                            pPointBuffer.Value(pPointBuffer.Fields.FindField("CPNTNAME")) = CStr(strC01PntName(j_ccount))

                            'A点からB点の距離
                            If Not dblABLen(j_ccount) = 0 Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("ABLENGTH")) = CDbl(dblABLen(j_ccount))
                            Else
                                strKaku = "ABLENGTH"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If

                            'B点からC点の距離
                            If Not dblBCLen(j_ccount) = 0 Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("BCLENGTH")) = CDbl(dblBCLen(j_ccount))
                            Else
                                strKaku = "BCLENGTH"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If

                            'C点からA点の距離
                            If Not dblCALen(j_ccount) = 0 Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("CALENGTH")) = CDbl(dblCALen(j_ccount))
                            Else
                                strKaku = "CALENGTH"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If

                            '底辺
                            If Not dblBase(j_ccount) = 0 Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("BASE")) = CDbl(dblBase(j_ccount))
                            Else
                                strKaku = "BASE"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If

                            '高さ
                            If Not dblHeight(j_ccount) = 0 Then
                                pPointBuffer.Value(pPointBuffer.Fields.FindField("HEIGHT")) = CDbl(dblHeight(j_ccount))
                            Else
                                strKaku = "HEIGHT"
                                SetZeroOrNull(strKaku, pPointBuffer)
                            End If


                            '三角形の頂点（始点で閉じる）
                            ReDim pE01Point(3)
                            ' Four vertices: A, B, C, then A again to close the ring.
                            For i = 0 To 3
                                pE01Point(i) = New Point
                                CType(pE01Point(i), IZAware).ZAware = m_WithZ
                            Next

                            pE01Point(0).X = dblX1(j_ccount)
                            pE01Point(0).Y = dblY1(j_ccount)
                            pE01Point(1).X = dblX2(j_ccount)
                            pE01Point(1).Y = dblY2(j_ccount)
                            pE01Point(2).X = dblX3(j_ccount)
                            pE01Point(2).Y = dblY3(j_ccount)
                            If IsNothing(dblZ1(j_ccount)) Or m_WithZ = False Then
                                pE01Point(0).Z = 0.0
                            Else
                                pE01Point(0).Z = dblZ1(j_ccount)
                            End If
                            If IsNothing(dblZ2(j_ccount)) Or m_WithZ = False Then
                                pE01Point(1).Z = 0.0
                            Else
                                pE01Point(1).Z = dblZ2(j_ccount)
                            End If

                            If IsNothing(dblZ3(j_ccount)) Or m_WithZ = False Then
                                pE01Point(2).Z = 0.0
                            Else
                                pE01Point(2).Z = dblZ3(j_ccount)
                            End If

                            pE01Point(3).PutCoords(pE01Point(0).X, pE01Point(0).Y)
                            If IsNothing(pE01Point(0).Z) Or m_WithZ = False Then
                                pE01Point(3).Z = 0.0
                            Else
                                pE01Point(3).Z = pE01Point(0).Z
                            End If

                            'ポリゴン
                            For i = 0 To UBound(pE01Point)
                                pPolygonE01.AddPoint(pE01Point(i), Type.Missing, Type.Missing)
                            Next

                            pPointBuffer.Shape = CType(pPolygonE01, IGeometry)

                            ' Shapeファイル座標系定義 ShapeファイルもGDBも
                            If Not m_pSR Is Nothing Then
                                pPointBuffer.Shape.SpatialReference = m_pSR
                            End If
                            ' SDE triangles are simplified before insert; other outputs store the
                            ' ring as built.
                            If m_OutType = OutTypeEnum.OUT_SDE Then
                                pTopo = CType(pPointBuffer.Shape, ITopologicalOperator2)
                                pTopo.IsKnownSimple = False
                                pTopo.Simplify()
                            End If
                            lngInsFID = CInt(pFeatureCur.InsertFeature(pPointBuffer))
                            lngFId = lngInsFID + 1
                        Next j_ccount
                        ' Leaves the reading loop after one block so that the outer loop starts
                        ' the next.
                        Exit Do
                End Select
            Loop
        Next idx_l

        'ファイルクローズ
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing
        ' Zeroes only the E00 counter; ReadSIMAFile zeroes the rest.
        mlngRecCount_E00 = 0

    End Sub

    '-------------------------------------------------------------------------------
    '   機能：polyline F00
    '   機能説明：路線データ（F00～F99）からポリラインを作成
    '-------------------------------------------------------------------------------
    Private Sub PolylineFeature_F00(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor, ByVal strSIMFile As String, ByVal strOutPath As String)

        '変数定義
        Dim bEFlg As Boolean
        ' Builds one polyline for each F00...F99 block from the block's B01 points in file order,
        ' looked up in m_dcFeatA01; unknown numbers are skipped. Consecutive points are joined by
        ' straight lines, except that a C01 before a B01 makes an arc from the previous point. F00
        ' supplies the route attributes and F03 the distance and pitches. At F99 the shape is
        ' simplified and inserted.
        Dim bSFlg As Boolean
        Dim bC01Flg As Boolean
        Dim bCCW As Boolean
        Dim bFlg As Boolean
        Dim bMinor As Boolean
        Dim dblRadius As Double
        Dim j_count As Long
        Dim lngShpCurCount As Long
        Dim lngI As Long                     'カウント用変数
        Dim intKind As Integer
        Dim lngInsFID As Long
        Dim j_point As Long
        Dim pCount As Long
        Dim bc01Shp As ICircularArc
        Dim ShpCon As IConstructCircularArc
        Dim pFeatureD00F As IFeature
        Dim pF00Buffer As IFeatureBuffer
        Dim pF00PollinSegment As ILine
        Dim pF00Bpt As IPoint
        Dim pF00ShpLine As ISegmentCollection = Nothing
        Dim ShpPLine As ISegment
        Dim pTopoPol As ITopologicalOperator2
        Dim strValueFields() As String
        Dim strBuffer As String
        Dim strKM As String
        Dim strKZero As String

        ' Two reusable end points: index 0 holds the last vertex added, and index 1 receives the
        ' next one.
        Dim pF00PointPolyLine() As IPoint = New IPoint(1) {}
        pF00PointPolyLine(0) = New Point
        pF00PointPolyLine(1) = New Point
        Dim pLinFrom As IPoint = New Point
        pF00PollinSegment = New Line
        pF00Bpt = New Point

        pF00Buffer = pFeatureClass.CreateFeatureBuffer

        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        Do Until strDF_Pnt.EndOfStream
            strBuffer = strDF_Pnt.ReadLine
            strValueFields = Split(strBuffer, ",")

            Select Case Trim(strValueFields(0))
                ' Starts a new polyline and writes the F00 attributes. ROSENNO, GROUPNO and TYPE
                ' are assigned as trimmed strings. DISTANCE starts at 0 and the pitches at zero or
                ' null until an F03 replaces them.
                Case "F00"
                    pF00ShpLine = CType(New Polyline, ISegmentCollection)
                    CType(pF00ShpLine, IZAware).ZAware = m_WithZ

                    If Not Trim(strValueFields(1)) = "" Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("ROSENNO")) = Trim(strValueFields(1))
                    Else
                        strKM = "ROSENNO"
                        SetZeroOrNull(strKM, pF00Buffer)
                    End If

                    If Not Trim(strValueFields(2)) = "" Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("GROUPNO")) = Trim(strValueFields(2))
                    Else
                        strKM = "GROUPNO"
                        SetZeroOrNull(strKM, pF00Buffer)
                    End If

                    pF00Buffer.Value(pF00Buffer.Fields.FindField("ROSENNAME")) = RTrim(strValueFields(3))
                    If Not Trim(strValueFields(4)) = "" Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("TYPE")) = Trim(strValueFields(4))
                    Else
                        strKM = "TYPE"
                        SetZeroOrNull(strKM, pF00Buffer)
                    End If

                    pF00Buffer.Value(pF00Buffer.Fields.FindField("DISTANCE")) = 0
                    SetZeroOrNull("STAPITCH", pF00Buffer)
                    SetZeroOrNull("MIDPITCH", pF00Buffer)


                    bFlg = True

                ' A blank F03 distance is written as 0, not null, unlike the pitches.
                Case "F03"
                    If Not Trim(strValueFields(1)) = "" Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("DISTANCE")) = CDbl(Trim(strValueFields(1)))
                    Else
                        strKM = "DISTANCE"
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("DISTANCE")) = 0
                    End If

                    If Not Trim(strValueFields(2)) = "" Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("STAPITCH")) = CDbl(Trim(strValueFields(2)))
                    Else
                        strKM = "STAPITCH"
                        SetZeroOrNull(strKM, pF00Buffer)
                    End If

                    If Not Trim(strValueFields(3)) = "" Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("MIDPITCH")) = CDbl(Trim(strValueFields(3)))
                    Else
                        strKM = "MIDPITCH"
                        SetZeroOrNull(strKM, pF00Buffer)
                    End If

                ' B01 is ignored outside an F00 block, since bFlg is set only by F00 and cleared
                ' at F99.
                Case "B01"
                    If bFlg = True Then

                        m_dcFeatA01.TryGetValue(CLng(strValueFields(1)), pFeatureD00F)

                        If Not pFeatureD00F Is Nothing Then

                            pF00Bpt = CType(pFeatureD00F.Shape, IPoint)

                            ' bSFlg, set by a C01, makes this B01 the end of an arc from the
                            ' previous vertex. Without a preceding C00, the flag is cleared here,
                            ' so only this one B01 gets an arc. Example: B01 a, C01, B01 b, B01 c
                            ' gives arc a-b, then line b-c.
                            If bSFlg = True Then
                                If Not bEFlg Then
                                    bSFlg = False
                                End If
                                If bC01Flg = True Then
                                    bC01Flg = False
                                    bEFlg = False
                                    bSFlg = False
                                End If

                                '円弧で結ぶ
                                ShpCon = CType(New CircularArc, IConstructCircularArc)
                                bc01Shp = CType(ShpCon, ICircularArc)
                                CType(pF00PointPolyLine(0), IZAware).ZAware = m_WithZ
                                pF00PointPolyLine(1).PutCoords(pF00Bpt.X, pF00Bpt.Y)
                                If IsNothing(pF00Bpt.Z) Or m_WithZ = False Then
                                    pF00PointPolyLine(1).Z = 0.0
                                Else
                                    pF00PointPolyLine(1).Z = pF00Bpt.Z
                                End If
                                ' Unlike PolygonFeature_D00, the radius here is the value as read,
                                ' sign included.
                                ShpCon.ConstructEndPointsRadius(pF00PointPolyLine(0), pF00PointPolyLine(1), bCCW, dblRadius, bMinor)

                                pF00ShpLine.AddSegment(CType(bc01Shp, ISegment), Type.Missing, Type.Missing)
                                bc01Shp = Nothing
                                ShpCon = Nothing

                                pF00PointPolyLine(0) = pF00PointPolyLine(1)
                                pF00PointPolyLine(1) = New Point

                                j_count = j_count + 1

                                ' After a C00, bSFlg is set again, so each following B01 is also
                                ' joined by an arc until a C99. The first B01 after the C99 still
                                ' gets an arc, and then all three flags are cleared.
                                If Not bEFlg Then
                                Else
                                    bSFlg = True
                                    If bC01Flg = True Then
                                        bSFlg = False
                                        bEFlg = False
                                        bC01Flg = False
                                    End If
                                End If
                            Else
                                ' The first found B01 of a block only sets the start vertex.
                                If j_count = 0 Then
                                    '始点
                                    pF00PointPolyLine(0).PutCoords(pF00Bpt.X, pF00Bpt.Y)
                                    If IsNothing(pF00Bpt.Z) Or m_WithZ = False Then
                                        pF00PointPolyLine(0).Z = 0.0
                                    Else
                                        pF00PointPolyLine(0).Z = pF00Bpt.Z
                                    End If
                                    j_count = j_count + 1
                                Else
                                    '直線で結ぶ
                                    pF00PointPolyLine(1).PutCoords(pF00Bpt.X, pF00Bpt.Y)
                                    If IsNothing(pF00Bpt.Z) Or m_WithZ = False Then
                                        pF00PointPolyLine(1).Z = 0.0
                                    Else
                                        pF00PointPolyLine(1).Z = pF00Bpt.Z
                                    End If

                                    ' A straight segment from the last vertex to this one; the Z
                                    ' of each end is copied, or set to 0 without Z.
                                    pF00PollinSegment.PutCoords(pF00PointPolyLine(0), pF00PointPolyLine(1))

                                    CType(pF00PollinSegment.FromPoint, IZAware).ZAware = m_WithZ
                                    If IsNothing(pF00PointPolyLine(0).Z) Or m_WithZ = False Then
                                        pF00PollinSegment.FromPoint.Z = 0.0
                                    Else
                                        pF00PollinSegment.FromPoint.Z = pF00PointPolyLine(0).Z
                                    End If

                                    CType(pF00PollinSegment.ToPoint, IZAware).ZAware = m_WithZ
                                    If IsNothing(pF00PointPolyLine(1).Z) Or m_WithZ = False Then
                                        pF00PollinSegment.ToPoint.Z = 0.0
                                    Else
                                        pF00PollinSegment.ToPoint.Z = pF00PointPolyLine(1).Z
                                    End If
                                    ShpPLine = CType(pF00PollinSegment, ISegment)

                                    CType(ShpPLine.FromPoint, IZAware).ZAware = m_WithZ
                                    CType(ShpPLine.ToPoint, IZAware).ZAware = m_WithZ

                                    ' A new Line is made before the next segment so that the one
                                    ' just added is not reused.
                                    pF00PollinSegment = New Line
                                    pF00ShpLine.AddSegment(ShpPLine, Type.Missing, Type.Missing)
                                    ShpPLine = Nothing
                                    pF00PointPolyLine(0) = pF00PointPolyLine(1)
                                    pF00PointPolyLine(1) = New Point
                                    j_count = j_count + 1
                                End If
                            End If
                        End If
                    End If

                Case "C01", "C00", "C99"
                    Select Case Trim(strValueFields(0))
                        Case "C01"
                            If bFlg = True Then
                                bSFlg = True
                                ' dblRadius, bMinor and bCCW hold the parameters of one arc; a
                                ' second C01 before the next B01 replaces them.
                                dblRadius = CDbl(strValueFields(2))
                                intKind = CInt(strValueFields(1))
                                If intKind = 0 Then
                                    bMinor = True
                                Else
                                    bMinor = False
                                End If

                                '半径の符号で回転方向を判定
                                strKZero = Trim(strValueFields(2))

                                If Left(strKZero, 1) = "-" Then
                                    bCCW = False
                                Else
                                    bCCW = True
                                End If
                            End If
                        ' A C00 after a C01 marks that arcs continue over the following B01
                        ' points.
                        Case "C00"
                            If bSFlg Then
                                bEFlg = True
                                bC01Flg = False
                            End If
                        ' A C99 marks the end of that run of arcs.
                        Case "C99"
                            bC01Flg = True
                    End Select

                Case "F99"
                    If IsNothing(pF00Buffer.Value(pF00Buffer.Fields.FindField("DISTANCE"))) Then
                        pF00Buffer.Value(pF00Buffer.Fields.FindField("DISTANCE")) = 0
                    End If

                    lngI = 0
                    j_count = 0
                    pF00Buffer.Shape = CType(pF00ShpLine, IGeometry)
                    pF00ShpLine = Nothing
                    pTopoPol = CType(pF00Buffer.Shape, ITopologicalOperator2)
                    ' Every route is simplified before insert, whatever the output kind.
                    pTopoPol.Simplify()

                    lngInsFID = CLng(pFeatureCur.InsertFeature(pF00Buffer))
                    bFlg = False
                    bSFlg = False
                    bEFlg = False
                    lngShpCurCount = lngShpCurCount + 1

                    ' lngShpCurCount is not reset, so this flush happens once, at the hundredth
                    ' route; CreateFeature flushes the rest.
                    Select Case lngShpCurCount
                        Case Is = 100
                            'インサートカーソルFLUSH
                            pFeatureCur.Flush()
                    End Select

                    pCount = lngInsFID + 1
                    j_point = 0
                    bFlg = False

            End Select
        Loop

        'ファイルクローズ
        '********************************************************************************
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing
        '********************************************************************************
        'ファイルクローズ　処理　ここまで

        mlngRecCount_F00 = 0

    End Sub

#End Region

#Region "データ種別ごとのテーブル作成処理メソッド"

    '-------------------------------------------------------------------------------
    '   機能：Table  B04
    '   機能説明：路線データ内の B01, B04 
    '-------------------------------------------------------------------------------
    Private Sub Table_B04(ByVal pTable As ITable, ByVal pCursor As ICursor, _
                           ByVal strSIMFile As String, ByVal strOutPath As String)
        ' Writes one table row for each B04 line inside an F00...F99 block, tagged with the number
        ' and name of the B01 read before it in that block. Rows are buffered per block and
        ' inserted at F99, and blank numbers, distances and widths become 0. Example: F00 /
        ' B01,5,P5 / B04,6,Q,10,4.5 / F99 gives PNTNO 6, PNTNAME Q, DISTANCE 10, WIDTH 4.5,
        ' PNTNOB01 5, PNTNAMEB01 P5.
        Dim bFlag As Boolean
        Dim j_count As Integer
        Dim intB01PntNo As Integer
        Dim i_r As Integer
        Dim lngWcount As Integer
        Dim intFldIdx As Integer
        Dim pRowBuffer As IRowBuffer
        Dim strB01PntName As String = ""
        Dim strEachFields() As String
        Dim strBuffer As String

        Dim dblDistance() As Double = New Double() {0.0}
        Dim intB01PntNos() As Integer = New Integer() {0}
        Dim strB01PntNames() As String = New String() {""}
        Dim dblWidth() As Double = New Double() {0.0}
        Dim intPntNo() As Integer = New Integer() {0}
        Dim strPntName() As String = New String() {""}

        '----------------------------------------------------------------------
        'StreameReaderを使用してレコードを読み込み， 1レコード毎挿入処理
        '----------------------------------------------------------------------
        pRowBuffer = pTable.CreateRowBuffer()

        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))
        Do Until strDF_Pnt.EndOfStream
            strBuffer = strDF_Pnt.ReadLine
            strEachFields = Split(strBuffer, ",")

            Select Case strEachFields(0)
                Case "B01"
                    If bFlag = True Then
                        ' B01 numbers here are not checked against m_dcFeatA01; they only label
                        ' the B04 rows that follow.
                        intB01PntNo = CInt(strEachFields(1))
                        strB01PntName = RTrim(strEachFields(2))
                    End If

                Case "B04"
                    If bFlag = True Then
                        ' The arrays grow by one for each B04. j_count restarts at 0 after each
                        ' F99, so the next block overwrites earlier slots.
                        ReDim Preserve intPntNo(j_count), strPntName(j_count), dblDistance(j_count), dblWidth(j_count), intB01PntNos(j_count), strB01PntNames(j_count)
                        '点番号
                        If Not strEachFields(1) = "" Then
                            intPntNo(j_count) = CInt(strEachFields(1))
                        Else
                            intPntNo(j_count) = 0
                        End If
                        '点名
                        If Not strEachFields(2) = "" Then
                            strPntName(j_count) = RTrim(strEachFields(2))
                        End If
                        '距離
                        If Not strEachFields(3) = "" Then
                            dblDistance(j_count) = CDbl(strEachFields(3))
                        Else
                            dblDistance(j_count) = 0
                        End If
                        '幅員
                        If Not strEachFields(4) = "" Then
                            dblWidth(j_count) = CDbl(strEachFields(4))
                        Else
                            dblWidth(j_count) = 0
                        End If
                        intB01PntNos(j_count) = intB01PntNo
                        strB01PntNames(j_count) = RTrim(strB01PntName)
                        j_count = j_count + 1
                    End If

                Case "F00"
                    bFlag = True

                ' B04 lines outside F00 blocks are never buffered, since bFlag is set only by F00.
                Case "F99"
                    If bFlag = True Then
                        For i_r = 0 To j_count - 1
                            intFldIdx = pTable.FindField("PNTNO")
                            pRowBuffer.Value(intFldIdx) = intPntNo(i_r)
                            intFldIdx = pTable.FindField("PNTNAME")
                            pRowBuffer.Value(intFldIdx) = strPntName(i_r)
                            intFldIdx = pTable.FindField("DISTANCE")
                            pRowBuffer.Value(intFldIdx) = dblDistance(i_r)
                            intFldIdx = pTable.FindField("WIDTH")
                            pRowBuffer.Value(intFldIdx) = dblWidth(i_r)
                            intFldIdx = pTable.FindField("PNTNOB01")
                            pRowBuffer.Value(intFldIdx) = intB01PntNos(i_r)
                            intFldIdx = pTable.FindField("PNTNAMEB01")
                            pRowBuffer.Value(intFldIdx) = strB01PntNames(i_r)

                            'Table へのインサート
                            lngWcount = CInt(pCursor.InsertRow(pRowBuffer))
                        Next i_r

                        bFlag = False
                        j_count = 0
                    End If
            End Select

        Loop
        'ファイルクローズ
        '********************************************************************************
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing
        '********************************************************************************
        'ファイルクローズ　処理　ここまで
        mlngRecCount_B04 = 0

    End Sub

    '-------------------------------------------------------------------------------
    '   機能：Table  C01
    '-------------------------------------------------------------------------------
    Private Sub Table_C01(ByVal pTable As ITable, ByVal pCursor As ICursor, _
                          ByVal strSIMFile As String, ByVal strOutPath As String)

        '属性用変数定義
        Dim strEachFields() As String
        ' Writes one row per curve. The B01 before a C01 is the from point, and the first B01
        ' after it is the to point. Example: B01,10 / C01,0,30 / B01,11 gives KUBUN 0, RADIUS 30,
        ' FRMPNTNO 10, TOPNTNO 11. A C01 after the block's last B01 closes the block, and its to
        ' point is the block's first B01. The radius keeps its sign.
        Dim bFlag As Boolean
        ' The to point of the pending curve; at the end of a block it is the block's first B01.
        Dim lngB01PntNo As Long

        Dim pC01RowCur As IRowBuffer
        Dim intKubun As Integer
        Dim dblBR As Double

        ' lngC01s is the from point, the latest B01 seen; lngFirst is the first B01 after the
        ' latest D00 or F00, used when a curve closes a block.
        Dim lngC01s As Long, lngC01e As Long
        Dim lngFirst As Long, bFirst As Boolean

        '-------------------------------------------------------
        'レコード(1レコード)毎の RowBuffer インスタンス
        '-------------------------------------------------------
        pC01RowCur = pTable.CreateRowBuffer()


        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        Do Until strDF_Pnt.EndOfStream
            Dim strBuffer As String = strDF_Pnt.ReadLine
            strEachFields = Split(strBuffer, ",")


            Select Case strEachFields(0)
                ' A new block only arms bFirst; the next B01 records the block's first point.
                Case "D00", "F00"
                    bFirst = True
                Case "B01", "D99", "F99"
                    If bFlag = True Then
                        '直前の点から現在の点（ブロックの終わりでは、ブロックの始点）までの曲線を書き込む
                        lngB01PntNo = If(strEachFields(0) = "B01", CLng(Trim(strEachFields(1))), lngFirst)
                        pC01RowCur.Value(pTable.FindField("KUBUN")) = CInt(intKubun)
                        pC01RowCur.Value(pTable.FindField("RADIUS")) = CDbl(dblBR)
                        pC01RowCur.Value(pTable.FindField("FRMPNTNO")) = CLng(lngC01s)
                        pC01RowCur.Value(pTable.FindField("TOPNTNO")) = CLng(lngB01PntNo)

                        'Table へのインサート
                        lngC01e = CLng(pCursor.InsertRow(pC01RowCur))

                        bFlag = False
                        ' The to point becomes the from point of the next curve, so a chain of
                        ' curves shares its end points.
                        lngC01s = lngB01PntNo
                    ElseIf strEachFields(0) = "B01" Then
                        lngC01s = CLng(Trim(strEachFields(1)))
                        ' The first B01 after a block start also becomes the to point of a curve
                        ' that closes the block.
                        If bFirst Then lngFirst = lngC01s : bFirst = False
                    End If
                Case "C01"
                    bFlag = True
                    ' Int before CInt drops any fraction, so a KUBUN of 1.7 is stored as 1.
                    intKubun = CInt(Int(Trim(strEachFields(1))))
                    dblBR = CDbl(Trim(strEachFields(2)))
            End Select

        Loop

        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

    End Sub

    '-------------------------------------------------------------------------------
    '   機能：Table  C03
    '-------------------------------------------------------------------------------
    Private Sub Table_C03(ByVal pTable As ITable, ByVal pCursor As ICursor, ByVal strSIMFile As String, ByVal strOutPath As String)

        ' Inserts one row for each C03 line anywhere in the file, with LENGTH from field 1 and
        ' ANGLE from field 2; blanks become zero or null. Rows are not tied to a block.
        Dim strEachFields() As String
        Dim pRowBufCrsse As IRowBuffer
        Dim lngCursorInesrtHandleC As Long

        pRowBufCrsse = pTable.CreateRowBuffer()

        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        Do Until strDF_Pnt.EndOfStream
            Dim strBuffer As String = strDF_Pnt.ReadLine
            strEachFields = Split(strBuffer, ",")

            Select Case strEachFields(0)
                Case "C03"

                    If Not Trim(strEachFields(1)) = "" Then
                        pRowBufCrsse.Value(pTable.FindField("LENGTH")) = CDbl(Trim(strEachFields(1)))
                    Else
                        SetZeroOrNull2("LENGTH", pRowBufCrsse)
                    End If

                    If Not Trim(strEachFields(2)) = "" Then
                        pRowBufCrsse.Value(pTable.FindField("ANGLE")) = CDbl(Trim(strEachFields(2)))
                    Else
                        SetZeroOrNull2("ANGLE", pRowBufCrsse)
                    End If

                    lngCursorInesrtHandleC = CLng(pCursor.InsertRow(pRowBufCrsse))

            End Select
        Loop

        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

    End Sub

    '-------------------------------------------------------------------------------
    '   機能：Table  C04
    '-------------------------------------------------------------------------------
    Private Sub Table_C04(ByVal pTable As ITable, ByVal pCursor As ICursor, _
                              ByVal strSIMFile As String, ByVal strOutPath As String)
        ' Inserts one row for each C04 line, with PNTNO from field 1 and PNTNAME from field 2;
        ' like Table_C03, it ignores block structure.
        Dim strBuffer As String
        Dim strEachFields() As String

        Dim lngD00Cursor As Long


        Dim pC04RowCur As IRowBuffer
        pC04RowCur = pTable.CreateRowBuffer()

        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strSIMFile, System.Text.Encoding.GetEncoding("shift_jis"))

        Do Until strDF_Pnt.EndOfStream
            strBuffer = strDF_Pnt.ReadLine
            strEachFields = Split(strBuffer, ",")

            Select Case strEachFields(0)
                Case "C04"
                    If Not Trim(strEachFields(1)) = "" Then
                        pC04RowCur.Value(pTable.FindField("PNTNO")) = CLng(Trim(strEachFields(1)))
                    Else
                        SetZeroOrNull2("PNTNO", pC04RowCur)
                    End If

                    ' The name is trimmed on both sides here, while A01 names are only
                    ' right-trimmed.
                    pC04RowCur.Value(pTable.FindField("PNTNAME")) = Trim(strEachFields(2))

                    lngD00Cursor = CLng(pCursor.InsertRow(pC04RowCur))

            End Select
        Loop

        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

    End Sub
    'D00Tの書き込み
    Private Sub Table_D00(ByVal pTable As ITable, ByVal pCursor As ICursor, _
                          ByVal strSIMFile As String, ByVal strOutPath As String)
        ' Writes one row for each D00 line kept in mstrKakuchiData and does not read the file. It
        ' is reached only when m_blnB01 is True, which happens only after an entry was stored, so
        ' the array is not empty.
        Dim j_ccount As Integer
        Dim lngD00Cursor As Integer
        '-------------------------------------------------------------------------------
        'レコード(1レコード)毎の RowBuffer インスタンス
        '-------------------------------------------------------------------------------
        Dim pD00RowCur As IRowBuffer
        pD00RowCur = pTable.CreateRowBuffer()

        Dim strEachFileds() As String

        For j_ccount = 0 To UBound(mstrKakuchiData)
            strEachFileds = Split(mstrKakuchiData(j_ccount), ",")


            '画地番号
            If Not Trim(strEachFileds(1)) = "" Then
                pD00RowCur.Value(pTable.FindField("KAKUCHINO")) = CLng(Trim(strEachFileds(1)))
            Else
                SetZeroOrNull2("KAKUCHINO", pD00RowCur)
            End If

            '地番
            pD00RowCur.Value(pTable.FindField("CHIBAN")) = Trim(strEachFileds(2))

            '種別
            If Not Trim(strEachFileds(3)) = "" Then
                ' TYPE is written with the same fields as D00 features, while CHIBAN above is
                ' stored without the length cut applied in PolygonFeature_D00.
                pD00RowCur.Value(pTable.FindField("TYPE")) = CInt(Trim(strEachFileds(3)))
            Else
                SetZeroOrNull2("TYPE", pD00RowCur)
            End If

            'Table へのインサート
            lngD00Cursor = CInt(pCursor.InsertRow(pD00RowCur))
        Next
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' Scans A01 lines for the minimum and maximum of fields 3, 4 and 5 and stores them with the
    ''' horizontal pair swapped to map axes. Example: field 3 values 100 and 300 with field 4 values
    ''' 50 and 80 give m_dblMinX 50, m_dblMaxX 80, m_dblMinY 100 and m_dblMaxY 300.
    ''' </summary>
    Public Sub CalculateXY(ByVal strFilePath As String)
        Dim strEachFields() As String
        Dim strValueBuffer As String
        Dim lngReccount As Long = 0         'レコード数
        Dim dblMaxX As Double           'X座標最大値
        Dim dblMinX As Double           'X座標最小値
        Dim dblMaxY As Double           'Y座標最大値
        Dim dblMinY As Double           'Y座標最小値
        Dim dblMaxZ As Double           'Z座標最大値
        Dim dblMinZ As Double           'Z座標最小値


        Dim strDF_Pnt As System.IO.StreamReader
        strDF_Pnt = New System.IO.StreamReader(strFilePath, System.Text.Encoding.GetEncoding("shift_jis"))

        'レコードが存在する限り処理を継続
        Do Until strDF_Pnt.EndOfStream
            strValueBuffer = strDF_Pnt.ReadLine

            strEachFields = Split(strValueBuffer, ",")

            ' Only A01 lines are scanned, compared untrimmed like the counts in ReadSIMAFile.
            If strEachFields(0) = "A01" Then

                '座標値が入っていない場合スキップする。
                If Not Trim(strEachFields(3)) = "" Then
                    ' The first A01 line seeds all three ranges, because lngReccount counts A01
                    ' lines rather than values. If one of its values is blank, that range starts
                    ' from 0 instead.
                    If lngReccount = 0 Then
                        dblMinX = CDbl(strEachFields(3))
                        dblMaxX = CDbl(strEachFields(3))
                    Else
                        If CDbl(strEachFields(3)) < dblMinX Then
                            dblMinX = CDbl(strEachFields(3))
                        End If
                        If CDbl(strEachFields(3)) > dblMaxX Then
                            dblMaxX = CDbl(strEachFields(3))
                        End If
                    End If

                End If

                If Not Trim(strEachFields(4)) = "" Then
                    If lngReccount = 0 Then
                        dblMinY = CDbl(strEachFields(4))
                        dblMaxY = CDbl(strEachFields(4))
                    Else
                        If CDbl(strEachFields(4)) < dblMinY Then
                            dblMinY = CDbl(strEachFields(4))
                        End If
                        If CDbl(strEachFields(4)) > dblMaxY Then
                            dblMaxY = CDbl(strEachFields(4))
                        End If
                    End If


                End If

                If Not Trim(strEachFields(5)) = "" Then
                    If lngReccount = 0 Then
                        dblMinZ = CDbl(strEachFields(5))
                        dblMaxZ = CDbl(strEachFields(5))
                    Else
                        If CDbl(strEachFields(5)) < dblMinZ Then
                            dblMinZ = CDbl(strEachFields(5))
                        End If
                        If CDbl(strEachFields(5)) > dblMaxZ Then
                            dblMaxZ = CDbl(strEachFields(5))
                        End If
                    End If
                End If

                ' Counted for every A01 line, with or without coordinates.
                lngReccount = lngReccount + 1
            End If
        Loop
        'SIMAのX・Yを地図座標のY・Xとして保持
        m_dblMinX = dblMinY
        ' The Z range keeps its own axis; only X and Y trade places.
        m_dblMaxX = dblMaxY
        m_dblMinY = dblMinX
        m_dblMaxY = dblMaxX
        m_dblMinZ = dblMinZ
        m_dblMaxZ = dblMaxZ

        'ファイルクローズ
        strDF_Pnt.Close()
        strDF_Pnt.Dispose()
        strDF_Pnt = Nothing

    End Sub

End Class
