' Writes a SIMA-format survey text file from feature classes in an ArcGIS workspace. The file
' holds, in order: control points (Z00, A00, A01 rows, A99); parcels (D00 with B01 vertex and C01
' arc rows, nested E00/E01/E03/E99 triangle rows, then D99); routes (F00 with F03, B01, B03 and
' B04 rows, then F99); and finally bare D00/D99 pairs from a companion "_T" table. Execute opens
' the workspace and calls ExportToSim, which runs these groups in that fixed order. Each group
' opens the shared StreamWriter in Shift_JIS and closes it before the next group starts; the A01
' group truncates the file and later groups append. The A01 feature class is kept in a field, and
' every later vertex is matched against it by a small spatial search, so A01 must succeed first.
' Vertices with no match get generated numbers counting up from 90000 within one run.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Text

''' <summary>
''' Callers set InType, InWS or InWSP, InFCs and OutFile, then call Execute. Each run that gets past
''' the A01 check rewrites OutFile from its first line, because the A01 group opens it without
''' append.
''' </summary>
Public Class SIMAExporter
    Implements IStrategyExporter

    ''' <summary>
    ''' Helper that opens the workspace in Execute and closes it in Reset.
    ''' </summary>
    Private m_pGDB As clsGDB = New clsGDB
    ''' <summary>
    ''' Open workspace for the current Execute, and Nothing outside it. It is passed to the group
    ''' readers, and WriteB03Data, WriteB04Data and WriteD00_T also read it directly, so those
    ''' methods only work while Execute is running.
    ''' </summary>
    Private m_pWS As IWorkspace2 = Nothing
    Private m_InType As InTypeEnum = InTypeEnum.IN_GDB
    Private m_strInWS As String = ""
    Private m_pInWSP As IPropertySet = Nothing
    Private m_InFCs As Hashtable = Nothing
    Private m_OutFile As String = ""
    Private m_OverWrite As Boolean = True
    Private m_Abort As Boolean = False
    Private m_TrackCancel As ITrackCancel = Nothing
    ''' <summary>
    ''' Decimal places used by Math.Round for every coordinate, distance and radius written;
    ''' ExportToSim copies it into m_intScale. Math.Round accepts 0 to 15 digits and throws
    ''' ArgumentOutOfRangeException outside that range. With 3, a value of 12.34567 is written as
    ''' 12.346.
    ''' </summary>
    Private m_SigDecimal As Integer = 3
    ''' <summary>
    ''' Each group opens and closes this itself, and Execute closes it when a group stops. The
    ''' nested E01, E03, F03, B01, B03 and B04 writers use whichever writer the enclosing group
    ''' has open.
    ''' </summary>
    Private m_fileWriter As StreamWriter = Nothing

#Region "プロパティ"

    ''' <summary>
    ''' Chooses which opener of m_pGDB Execute calls: personal geodatabase, file geodatabase or SDE.
    ''' </summary>
    Public Property InType() As InTypeEnum Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.InType
        Get
            Return m_InType
        End Get
        Set(ByVal Value As InTypeEnum)
            m_InType = Value
        End Set
    End Property

    ''' <summary>
    ''' For IN_GDB and IN_FGDB this is a full path that Execute splits with Path into folder and
    ''' name. For IN_SDE it is a connection string, used only when non-empty.
    ''' </summary>
    Public Property InWS() As String Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.InWS
        Get
            Return m_strInWS
        End Get
        Set(ByVal Value As String)
            m_strInWS = Value
        End Set
    End Property

    ''' <summary>
    ''' SDE connection properties, used by Execute only when InType is IN_SDE and InWS is empty.
    ''' </summary>
    Public Property InWSP() As IPropertySet Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.InWSP
        Get
            Return m_pInWSP
        End Get
        Set(ByVal Value As IPropertySet)
            m_pInWSP = Value
        End Set
    End Property

    ''' <summary>
    ''' Maps record codes to feature class or table names in the workspace. The keys read are "A01",
    ''' "D00", "E01", "F00", "B01" and "B04"; only "A01" is required, and a missing "A01" makes
    ''' ExportToSim return False before anything is written.
    ''' </summary>
    Public Property InFCs() As Hashtable Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.InFCs
        Get
            Return m_InFCs
        End Get
        Set(ByVal Value As Hashtable)
            m_InFCs = Value
        End Set
    End Property

    Public Property OutFile() As String Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.OutFile
        Get
            Return m_OutFile
        End Get
        Set(ByVal Value As String)
            m_OutFile = Value
        End Set
    End Property

    Public WriteOnly Property OverWrite() As Boolean Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.OverWrite
        Set(ByVal Value As Boolean)
            m_OverWrite = Value
        End Set
    End Property

    Public WriteOnly Property Abort() As Boolean Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.Abort
        Set(ByVal Value As Boolean)
            m_Abort = Value
        End Set
    End Property

    ''' <summary>
    ''' Optional. When set, its Progressor (if any) shows the step count, and its Continue is polled
    ''' before each of the A01, D00 and F00 groups.
    ''' </summary>
    Public WriteOnly Property TrackCancel() As ITrackCancel Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.TrackCancel
        Set(ByVal Value As ITrackCancel)
            m_TrackCancel = Value
        End Set
    End Property

    ''' <summary>
    ''' Number of decimals for rounding; also fed to ExportToSim as its intScale argument.
    ''' </summary>
    Public Property SigDecimal() As Integer Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.SigDecimal
        Get
            Return m_SigDecimal
        End Get
        Set(ByVal Value As Integer)
            m_SigDecimal = Value
        End Set
    End Property

#End Region

#Region "メソッド"

    ''' <summary>
    ''' Opens the workspace for InType, writes the whole file, then releases the workspace
    ''' through Reset. Returns False when the workspace cannot be opened or ExportToSim returns
    ''' False.
    ''' </summary>
    Public Function Execute() As Boolean Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.Execute
        ' The Catch only rethrows, so the block is there for its Finally. The Finally runs on
        ' success, on an early False return and on an exception alike.
        Try

            Select Case InType
                Case InTypeEnum.IN_GDB
                    ' Example: InWS "data\survey.mdb" opens name "survey.mdb" in folder "data".
                    m_pWS = m_pGDB.OpenGDB(System.IO.Path.GetDirectoryName(InWS), System.IO.Path.GetFileName(InWS))
                Case InTypeEnum.IN_FGDB
                    m_pWS = m_pGDB.OpenFGDB(System.IO.Path.GetDirectoryName(InWS), System.IO.Path.GetFileName(InWS))
                Case InTypeEnum.IN_SDE
                    ' For SDE, a non-empty connection string wins over the property set in InWSP.
                    If InWS.Length = 0 Then
                        m_pWS = m_pGDB.OpenSDE(InWSP)
                    Else
                        m_pWS = m_pGDB.OpenSDE(InWS)
                    End If
            End Select
            ' An InType outside the three cases also leaves m_pWS Nothing here, because Reset
            ' clears it at the end of every run.
            If m_pWS Is Nothing Then Return False

            If Not m_TrackCancel Is Nothing Then

                Dim pStepPro As IStepProgressor
                pStepPro = m_TrackCancel.Progressor
                ' Range 0 to 5 with step 1. ExportToSim then sets Position to 1, 2 and 3 itself,
                ' before the A01, D00 and F00 groups.
                If Not pStepPro Is Nothing Then
                    pStepPro.MinRange = 0
                    pStepPro.MaxRange = 5
                    pStepPro.StepValue = 1
                    pStepPro.Message = "SIMA データ出力 処理中:"
                    pStepPro.Show()
                End If

            End If

            ' ExportToSim returns False for a missing A01 key or a group that reports failure. It
            ' throws on cancellation and on bad or missing field data.
            Execute = ExportToSim(InFCs, m_OutFile, m_SigDecimal)

        Catch ex As Exception
            Throw
        Finally
            ' A group that stops leaves its writer open, so it is closed here before the
            ' workspace is released.
            If Not m_fileWriter Is Nothing Then
                m_fileWriter.Close()
                m_fileWriter.Dispose()
                m_fileWriter = Nothing
            End If
            ' Runs after the writer is closed. It releases the COM workspace so that the next
            ' Execute opens a fresh one.
            Reset()
        End Try
        ' Reached only when ExportToSim returned normally, so Execute holds its result here.
        Return Execute
    End Function

    ''' <summary>
    ''' Closes and releases the workspace if one is open, then returns True. A second call finds
    ''' m_pWS Nothing and does nothing.
    ''' </summary>
    Public Function Reset() As Boolean Implements OBVOZO.ArcGIS.SIMAConverter.IStrategyExporter.Reset

        If Not m_pWS Is Nothing Then
            m_pGDB.CloseWorkspace(m_pWS)
            ' ReleaseComObject drops the runtime wrapper's reference at once instead of waiting
            ' for garbage collection.
            If Marshal.IsComObject(m_pWS) Then Marshal.ReleaseComObject(m_pWS)
            m_pWS = Nothing
        End If

        Return True
    End Function

    'SIMAファイル作成
    Private m_strOutPath As String
    ''' <summary>
    ''' A01 feature class, set by GetA01Data and reused by every vertex lookup, by the E03 point
    ''' queries and by the B04 query. Because of this, the A01 group must run before any D00 or F00
    ''' output.
    ''' </summary>
    Private m_pFClassA01 As IFeatureClass
    ''' <summary>
    ''' Number of E01 rows written for the current parcel. The first one writes E00, and GetE01Data
    ''' resets the count to 0 after each parcel.
    ''' </summary>
    Private m_lngCount As Long
    ''' <summary>
    ''' True once any E01 row has been written for the current parcel, which tells GetE01Data to
    ''' close the block with E99.
    ''' </summary>
    Private m_blnE01 As Boolean
    ''' <summary>
    ''' Next generated point number. ExportToSim resets it to 90000 at the start of each run, and
    ''' every vertex without an A01 match takes one number and increments it.
    ''' </summary>
    Private m_lngID As Long
    ''' <summary>
    ''' Whether the A01 shape field has Z values. This decides if A01 rows carry a Z column value.
    ''' </summary>
    Private m_bln3D As Boolean
    ''' <summary>
    ''' Runs the groups in the order A01, D00 (with nested E01), F00 (with nested F03, B03 and B04),
    ''' then the "_T" D00 rows, returning False as soon as one group reports failure. dicFC is
    ''' passed ByRef but only read. The output path is kept in m_strOutPath because WriteD00_T reads
    ''' it from there.
    ''' </summary>
    Private Function ExportToSim(ByRef dicFC As Hashtable, ByVal strOutPath As String, ByVal intScale As Integer) As Boolean

        '出力ファイルパス設定
        m_strOutPath = strOutPath

        ' Generated numbers start at 90000. The vertex writers treat a point number below 90000 as
        ' a real A01 point eligible for B03 or B04 rows. Example: the first unmatched vertex gets
        ' number 90000 and name "D90000".
        m_lngID = 90000 '制御点ID
        m_intScale = intScale

        Dim strKey As String      'ハッシュキー
        Dim pStepPro As IStepProgressor = Nothing
        If Not m_TrackCancel Is Nothing Then
            pStepPro = m_TrackCancel.Progressor
            If Not pStepPro Is Nothing Then
                pStepPro.Position = 1
                pStepPro.Message = pStepPro.Position.ToString & _
                                "/" & pStepPro.MaxRange.ToString & " 処理中:A01"
            End If
            ' When the tracker says stop, control jumps to EnbortLabel, which throws instead of
            ' returning.
            If Not m_TrackCancel.Continue Then GoTo EnbortLabel
        End If

        'ポイントデータ処理
        strKey = "A01"
        ' Without an A01 entry, the function returns before the writer is opened, so the output
        ' file is left as it was.
        If dicFC.ContainsKey(strKey) = False Then
            Return False
        Else
            If GetA01Data(CStr(dicFC(strKey)), m_strOutPath, m_pWS) = False Then
                Return False
            End If
        End If

        If Not m_TrackCancel Is Nothing Then
            If Not pStepPro Is Nothing Then
                pStepPro.Position = pStepPro.Position + 1
                pStepPro.Message = pStepPro.Position.ToString & _
                                "/" & pStepPro.MaxRange.ToString & " 処理中:D00"
            End If
            If Not m_TrackCancel.Continue Then GoTo EnbortLabel
        End If

        '画地データ処理
        strKey = "D00"
        ' D00 is optional. E01 is only read inside the D00 loop, so an E01 entry without a D00
        ' entry produces nothing.
        If dicFC.ContainsKey(strKey) = True Then
            If dicFC.ContainsKey("E01") = True Then
                If GetD00Data(CStr(dicFC(strKey)), CStr(dicFC("E01")), m_strOutPath, m_pWS) = False Then
                    Return False
                End If
            Else
                If GetD00Data(CStr(dicFC(strKey)), Nothing, m_strOutPath, m_pWS) = False Then
                    Return False
                End If
            End If
        End If

        If Not m_TrackCancel Is Nothing Then
            If Not pStepPro Is Nothing Then
                pStepPro.Position = pStepPro.Position + 1
                pStepPro.Message = pStepPro.Position.ToString & _
                                "/" & pStepPro.MaxRange.ToString & " 処理中:F00"
            End If
            If Not m_TrackCancel.Continue Then GoTo EnbortLabel
        End If

        '路線データ処理
        strKey = "F00"
        If dicFC.ContainsKey(strKey) = True Then
            ' The B01 and B04 names live in fields because WriteB03Data and WriteB04Data read them
            ' deep inside the vertex writers. IIf evaluates both arms, but Hashtable returns
            ' Nothing for a missing key instead of throwing, so a missing key is not an error
            ' here.
            m_strB01 = CStr(IIf(dicFC.ContainsKey("B01"), dicFC("B01"), Nothing))
            m_strB04 = CStr(IIf(dicFC.ContainsKey("B04"), dicFC("B04"), Nothing))
            If GetF00Data(CStr(dicFC(strKey)), m_strOutPath, m_pWS) = False Then
                Return False
            End If
        End If

        'T コマンドの処理
        If WriteD00_T(dicFC("D00")) = False Then
            ' Reached when WriteD00_T fails. It runs even without a D00 group, in which case it
            ' receives Nothing for the name.
            Return False
        End If

        '戻り値設定
        Return True

' Notifies the tracker and then throws, so a cancelled export never returns False. Execute's
' Finally closes any writer left open by the interrupted group.
EnbortLabel:
        If Not m_TrackCancel Is Nothing Then
            m_TrackCancel.Cancel()
        End If
        Throw New System.Exception("処理をキャンセルしました")

    End Function

    'A01データ取得
    Private Function GetA01Data(ByVal strFile As String, ByVal strOutPath As String, ByVal pWorkspace As IWorkspace) As Boolean

        ' Reads every A01 point into parallel arrays, then writes Z00, A00, one A01 row per point
        ' and A99 to a freshly truncated file. i counts the points read. The arrays start with one
        ' element and grow one slot per feature through ReDim Preserve, so slot 0 is simply reused
        ' for the first point.
        Dim i As Integer = 0
        Dim pPntArr() As IPoint
        Dim y() As Double = {0}
        Dim x() As Double = {0}
        Dim z() As Double = {0}
        Dim geoidHgt() As Double = {0}
        Dim pntNoArr() As String = {""}
        Dim pntNameArr() As String = {""}

        Dim pFWS As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
        Dim pPntFC As IFeatureClass
        ' GetFileName rewrites strFile in place (ByRef). In a non-file-system workspace
        ' "OWNER.POINTS" becomes "POINTS", while shapefile names stay unchanged.
        GetFileName(pWorkspace.Type, strFile)
        pPntFC = pFWS.OpenFeatureClass(strFile)
        m_pFClassA01 = pPntFC

        ' A recycling cursor reuses one row object, so each feature's values are copied into the
        ' arrays before NextFeature advances.
        Dim pPntFCur As IFeatureCursor = pPntFC.Search(Nothing, True)
        Dim pPntF As IFeature = pPntFCur.NextFeature
        Dim pGeom As IGeometry = pPntF.Shape
        Dim pSRef As ISpatialReference = pGeom.SpatialReference
        ' CheckValidFC either returns True or throws, so the False branch is not taken. It checks
        ' the geometry type of the first feature only.
        If CheckValidFC(pPntFC, pPntF, "A01") = False Then
            Return False
        Else
            Dim pShapeName As String = pPntFC.ShapeFieldName
            Dim pFields As IFields = pPntFC.Fields
            Dim intShapeFldIndex As Integer = pFields.FindField(pShapeName)
            Dim pField As IField = pFields.Field(intShapeFldIndex)
            Dim pGeomDef As IGeometryDef = pField.GeometryDef
            ' Taken from the shape field definition rather than from each point, so one flag
            ' governs every A01 row.
            m_bln3D = pGeomDef.HasZ

            'レコード数分処理ループ
            Do Until pPntF Is Nothing
                ReDim Preserve pPntArr(i)
                ReDim Preserve y(i)
                ReDim Preserve x(i)
                ReDim Preserve z(i)
                ReDim Preserve pntNoArr(i)
                ReDim Preserve pntNameArr(i)
                ReDim Preserve geoidHgt(i)

                'データセット
                pPntArr(i) = pPntF.Shape
                y(i) = pPntArr(i).Y
                x(i) = pPntArr(i).X
                If m_bln3D Then
                    z(i) = pPntArr(i).Z
                Else
                    z(i) = 0
                End If

                '標高とジオイド高があるか判断する。なければ0を返す。

                '標高がない --> z(i) = 0

                'ジオイド高があるか
                If pPntFC.FindField("PNTNO") < 0 Then
                    ' PNTNO is required on every row. Its value is written as text, so numbers and
                    ' codes pass through unchanged.
                    Throw New System.Exception("A01に指定するフィーチャクラスには、「PNTNO」というフィールド名が必要です")
                Else
                    pntNoArr(i) = CStr(pPntF.Value(pPntFC.FindField("PNTNO")))
                End If

                ' PNTNAME is optional; a missing column or a null value gives an empty name.
                If pPntFC.FindField("PNTNAME") < 0 OrElse IsDBNull(pPntF.Value(pPntFC.FindField("PNTNAME"))) Then
                    pntNameArr(i) = ""
                Else
                    pntNameArr(i) = pPntF.Value(pPntFC.FindField("PNTNAME"))
                End If

                ' GEOIDHGT is optional; a missing column or a null value gives 0, which the writer
                ' below turns into an empty field.
                If pPntFC.FindField("GEOIDHGT") < 0 Then
                    geoidHgt(i) = 0
                Else
                    geoidHgt(i) = SetNothingForNull("GEOIDHGT", pPntF, pPntFC)
                End If

                pPntF = pPntFCur.NextFeature
                i = i + 1

            Loop

            '出力ファイルオープン ＊上書きでよい
            m_fileWriter = New StreamWriter(strOutPath, False, Encoding.GetEncoding("shift_jis"))

            '座標系ファイル出力
            If Not pSRef.Name = "Unknown" Then
                ' The writer just opened with append False truncates the file, making this the
                ' first line. The Z00 line names the spatial reference of the first point and is
                ' left out when that name is "Unknown".
                m_fileWriter.WriteLine("Z00," & pSRef.Name & ",")
            End If
            m_fileWriter.WriteLine("A00,")

            'データ書込ループ
            Dim k As Integer = 0
            Dim strA01 As String
            Dim strGeoidHgt As String
            ' Rows are written in cursor order as A01,number,name,Y,X,Z,geoid, with Y before X.
            ' Example with 3 decimals in 3D: X=1000.12345, Y=2000.5, Z=10 and no geoid give
            ' "A01,1,P1,2000.5,1000.123,10,,".
            For k = 0 To i - 1

                ' A zero geoid height is written as an empty field, so a real height of exactly 0
                ' and a missing one look the same in the file.
                If geoidHgt(k) = 0 Then
                    strGeoidHgt = ""
                Else
                    ' Math.Round on a Double rounds exact midpoints to even. For example, 0.125
                    ' rounded to 2 digits gives 0.12.
                    strGeoidHgt = CStr(Math.Round(geoidHgt(k), m_intScale))
                End If

                If m_bln3D Then
                    strA01 = "A01," & _
                              pntNoArr(k) & "," & _
                              pntNameArr(k) & "," & _
                              Math.Round(y(k), m_intScale) & "," & _
                              Math.Round(x(k), m_intScale) & "," & _
                              Math.Round(z(k), m_intScale) & "," & _
                              strGeoidHgt & ","
                Else
                    ' Without Z the Z column stays empty, keeping the same number of commas as 3D
                    ' rows.
                    strA01 = "A01," & _
                              pntNoArr(k) & "," & _
                              pntNameArr(k) & "," & _
                              Math.Round(y(k), m_intScale) & "," & _
                              Math.Round(x(k), m_intScale) & "," & _
                              "," & _
                              strGeoidHgt & ","
                End If
                m_fileWriter.WriteLine(strA01)
            Next

            'A99書込み
            m_fileWriter.WriteLine("A99,")

            ' The result is set before cleanup; the cursor release below does not change it.
            GetA01Data = True

            '出力ファイルクローズ
            m_fileWriter.Close()
            m_fileWriter.Dispose()
            m_fileWriter = Nothing

            'シェープファイルをクローズ
            If Not IsNothing(pPntFCur) Then
                If Marshal.IsComObject(pPntFCur) Then Marshal.ReleaseComObject(pPntFCur)
                pPntFCur = Nothing
            End If
        End If

        Return GetA01Data

    End Function

    'D00データの出力
    Private Function GetD00Data(ByVal strD00 As String, ByVal strE01 As String, ByVal strOutPath As String, ByVal pWorkspace As IWorkspace) As Boolean
        ' Writes one D00 block per parcel feature: D00,KAKUCHINO,CHIBAN,shape code; then B01 rows
        ' for the vertices (plus C01 for arcs outside file-system workspaces); then the parcel's
        ' E01 triangles when an E01 class is given; then D99. The file is opened for append after
        ' the A01 group. The third D00 field is "1" or "2" from SetpPntCollSegColl, not the TYPE
        ' field that CheckValidFC requires.
        Dim pD00Polygon As IPolygon = Nothing
        Dim pD00Polyline As IPolyline = Nothing
        Dim i As Integer
        Dim geomType() As String
        Dim kakuchiNo() As String
        Dim chibanNo() As String

        Dim pFWS As IFeatureWorkspace
        Dim pD00FC As IFeatureClass
        Dim pD00Cursor As IFeatureCursor
        Dim pD00Feature As IFeature

        pFWS = CType(pWorkspace, IFeatureWorkspace)
        GetFileName(pWorkspace.Type, strD00)
        pD00FC = pFWS.OpenFeatureClass(strD00)
        ' A non-recycling cursor gives each row its own feature object, so pD00Feature stays valid
        ' while GetE01Data runs further searches with it.
        pD00Cursor = pD00FC.Search(Nothing, False)
        pD00Feature = pD00Cursor.NextFeature()

        If CheckValidFC(pD00FC, pD00Feature, "D00") = False Then
            Return False
        Else
            ' The arrays are sized from FeatureCount(Nothing), the row count of the class. i
            ' starts at 0 by default and fills one slot per feature.
            ReDim chibanNo(pD00FC.FeatureCount(Nothing) - 1)
            ReDim kakuchiNo(pD00FC.FeatureCount(Nothing) - 1)
            ReDim geomType(pD00FC.FeatureCount(Nothing) - 1)

            '出力ファイルオープン
            m_fileWriter = New StreamWriter(strOutPath, True, Encoding.GetEncoding("shift_jis"))

            Do While Not pD00Feature Is Nothing

                ' KAKUCHINO is required, and its text becomes the first D00 field. It is also
                ' compared as an integer in GetContainedPoly.
                If pD00FC.FindField("KAKUCHINO") < 0 Then
                    Throw New System.Exception("画地データとして指定するデータには「KAKUCHINO」というフィールド名が必要です。")
                Else
                    kakuchiNo(i) = CStr(pD00Feature.Value(pD00FC.FindField("KAKUCHINO")))
                End If

                If pD00FC.FindField("CHIBAN") < 0 OrElse IsDBNull(pD00Feature.Value(pD00FC.FindField("CHIBAN"))) Then
                    chibanNo(i) = ""
                Else
                    chibanNo(i) = CStr(pD00Feature.Value(pD00FC.FindField("CHIBAN")))
                End If

                'ファイルシステム ワークスペースの場合
                If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then

                    geomType(i) = SetpPntCollSegColl(CInt(pD00Feature.Shape.GeometryType), pD00Feature, pD00Polygon, pD00Polyline)

                    Dim pPntCollct As IPointCollection
                    ' SetpPntCollSegColl sets exactly one of its two ByRef shapes, so whichever is
                    ' non-Nothing is the current feature's shape.
                    If pD00Polygon Is Nothing Then
                        pPntCollct = pD00Polyline
                    Else
                        pPntCollct = pD00Polygon
                    End If

                    m_fileWriter.WriteLine("D00," & _
                                  kakuchiNo(i) & "," & _
                                  chibanNo(i) & "," & _
                                  geomType(i) & ",")

                    ' Writes one B01 per vertex in collection order. Passing False and 0 means no
                    ' B03 or B04 rows are written for parcels.
                    GetPntNoNamePntCollection(pD00FC, pPntCollct, False, 0)

                Else 'その他のワークスペースの場合

                    geomType(i) = SetpPntCollSegColl(CInt(pD00Feature.Shape.GeometryType), pD00Feature, pD00Polygon, pD00Polyline)

                    Dim pSegCollct As ISegmentCollection
                    If pD00Polygon Is Nothing Then
                        pSegCollct = pD00Polyline
                    Else
                        pSegCollct = pD00Polygon
                    End If

                    m_fileWriter.WriteLine("D00," & _
                                                kakuchiNo(i) & "," & _
                                                chibanNo(i) & "," & _
                                                geomType(i) & ",")

                    Dim k As Integer
                    Dim pSeg As ISegment
                    For k = 0 To pSegCollct.SegmentCount - 1 Step 1
                        pSeg = pSegCollct.Segment(k)

                        ' For arcs, the first segment writes its start point, C01 and end point.
                        ' Middle arcs write C01 and their end. The last arc passes -1 and writes
                        ' only its C01, because its end is the parcel's first vertex.
                        If pSeg.GeometryType = esriGeometryType.esriGeometryCircularArc Then

                            If k = 0 Then
                                GetPntNoNameArc(pD00FC, pSeg, k, False, 0)
                            ElseIf k = pSegCollct.SegmentCount - 1 Then
                                GetPntNoNameArc(pD00FC, pSeg, -1, False, 0)
                            Else
                                GetPntNoNameArc(pD00FC, pSeg, k, False, 0)
                            End If

                        Else
                            ' For line segments, the first writes both ends and middle ones only
                            ' their end, since their start is the previous end. The last writes
                            ' nothing. Example: a square with segments s0 to s3 gives B01 rows for
                            ' v0 and v1 (s0), v2 (s1) and v3 (s2), and none for s3. A one-segment
                            ' shape takes the k = 0 branch.
                            If k = 0 Then
                                GetPntNoName(pD00FC, pSeg.FromPoint, False, 0)
                                GetPntNoName(pD00FC, pSeg.ToPoint, False, 0)
                            ElseIf k = pSegCollct.SegmentCount - 1 Then
                                ' The jump leaves the For loop, but since this is its last index,
                                ' no other segment is skipped.
                                GoTo ExitLoop
                            Else
                                GetPntNoName(pD00FC, pSeg.ToPoint, False, 0)
                            End If
                        End If
                    Next
                End If

ExitLoop:
                ' Triangle rows for this parcel are placed after its B01 and C01 rows and before
                ' its D99.
                If Not String.IsNullOrEmpty(strE01) Then
                    If GetE01Data(strE01, strOutPath, pD00FC, pD00Feature, pWorkspace) = False Then
                        Return False
                    End If
                End If

                ' The cursor advances before D99 is written, but D99 still closes the current
                ' parcel because nothing else is written in between.
                pD00Feature = pD00Cursor.NextFeature()
                i = i + 1
                m_fileWriter.WriteLine("D99,")
            Loop

            '出力ファイルクローズ
            m_fileWriter.Close()
            m_fileWriter.Dispose()
            m_fileWriter = Nothing

            'シェープファイルをクローズ
            If Not IsNothing(pD00Cursor) Then
                If Marshal.IsComObject(pD00Cursor) Then Marshal.ReleaseComObject(pD00Cursor)
                pD00Cursor = Nothing
            End If

            Return True
        End If

    End Function

    'E01データの出力
    Private Function GetE01Data(ByVal strFile As String, _
                                ByVal strOutPath As String, _
                                ByVal pFCD00 As IFeatureClass, _
                                ByVal pFeatureD00 As IFeature, _
                                ByVal pWorkspace As IWorkspace) As Boolean
        ' For the current parcel, scans every E01 feature and lets GetContainedPoly write those
        ' lying inside it. The E01 class is reopened and fully scanned once per parcel, so the
        ' work grows with parcels times triangles.
        Dim pFWS As IFeatureWorkspace
        Dim pFC As IFeatureClass
        Dim pFCur As IFeatureCursor
        Dim pF As IFeature

        pFWS = CType(pWorkspace, IFeatureWorkspace)
        GetFileName(pWorkspace.Type, strFile)
        pFC = pFWS.OpenFeatureClass(strFile)
        pFCur = pFC.Search(Nothing, False)
        pF = pFCur.NextFeature()

        ' The result is not checked. CheckValidFC throws on a wrong geometry type or on a missing
        ' APNTNO, BPNTNO or CPNTNO column.
        CheckValidFC(pFC, pF, "E01")

        '「E01,」の文字数が書き込まれ続けた時の対応
        '画地内にある.shpにフィーチャがあれば「E00,」を書き込む
        Do Until pF Is Nothing
            ' Each False path in GetContainedPoly follows a MsgBoxForField call that throws, so a
            ' bad triangle surfaces as an exception. Triangles of other parcels return True and
            ' are skipped.
            If GetContainedPoly(pF, pFC, pFCD00, pFeatureD00) = True Then
                pF = pFCur.NextFeature()
            Else
                Return False
            End If
        Loop

        ' E99 closes the block opened by E00 on the first triangle; a parcel with no triangles
        ' gets neither line. This marker is written without a trailing comma.
        If m_blnE01 Then
            m_fileWriter.WriteLine("E99")
            m_blnE01 = False
        End If

        ' Reset so that the next parcel's first triangle writes a new E00.
        m_lngCount = 0
        If Not IsNothing(pFCur) Then
            If Marshal.IsComObject(pFCur) Then Marshal.ReleaseComObject(pFCur)
            pFCur = Nothing
        End If

        Return True

    End Function
    'F00データの出力
    Private Function GetF00Data(ByVal strFile As String, ByVal strOutPath As String, ByVal pWorkspace As IWorkspace) As Boolean

        ' Writes one F00 block per route feature: F00,ROSENNO,GROUPNO,ROSENNAME,TYPE; then an
        ' optional F03 line; then B01 rows for the vertices, with B03 or B04 rows under A01
        ' points; then F99. The function's own name serves as the blnF00 flag for the vertex
        ' writers: it is set True before them and reset to False after each feature.
        Dim pFWS As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
        Dim pF00FC As IFeatureClass
        GetFileName(pWorkspace.Type, strFile)
        pF00FC = pFWS.OpenFeatureClass(strFile)

        Dim pF00Cursor As IFeatureCursor
        pF00Cursor = pF00FC.Search(Nothing, False)
        Dim pF00Feature As IFeature
        pF00Feature = pF00Cursor.NextFeature()

        ' As elsewhere, CheckValidFC throws rather than returning False. It requires polyline
        ' geometry and the ROSENNO, GROUPNO and TYPE columns.
        If CheckValidFC(pF00FC, pF00Feature, "F00") = False Then
            Return False
        Else
            Dim i As Integer
            '属性の配列作成
            Dim rosenNo() As String
            ReDim rosenNo(pF00FC.FeatureCount(Nothing) - 1)

            Dim groupNo() As String
            ReDim groupNo(pF00FC.FeatureCount(Nothing) - 1)

            Dim rosenname() As String
            ReDim rosenname(pF00FC.FeatureCount(Nothing) - 1)

            Dim typeArr() As String
            ReDim typeArr(pF00FC.FeatureCount(Nothing) - 1)

            '出力ファイルオープン
            m_fileWriter = New StreamWriter(strOutPath, True, Encoding.GetEncoding("shift_jis"))

            Do While Not pF00Feature Is Nothing

                ' ROSENNO must exist, be non-null and not be "0". MsgBoxForField throws in each
                ' failing case, so the Return False after it is not reached.
                If pF00FC.FindField("ROSENNO") = -1 Then
                    Call MsgBoxForField(0, "ROSENNO", "路線データ（F00）")
                    Return False
                Else
                    If IsDBNull(pF00Feature.Value(pF00FC.FindField("ROSENNO"))) Then
                        Call MsgBoxForField(1, "ROSENNO", "路線データ（F00）")
                        Return False
                    Else
                        If CStr(pF00Feature.Value(pF00FC.FindField("ROSENNO"))) = "0" Then
                            Call MsgBoxForField(1, "ROSENNO", "路線データ（F00）")
                            Return False
                        Else
                            rosenNo(i) = CStr(pF00Feature.Value(pF00FC.FindField("ROSENNO")))
                        End If
                    End If
                End If

                ' GROUPNO must exist and be non-null; unlike ROSENNO and TYPE, "0" is accepted.
                If pF00FC.FindField("GROUPNO") = -1 Then
                    Call MsgBoxForField(0, "GROUPNO", "路線データ（F00）")
                    Return False
                Else
                    If IsDBNull(pF00Feature.Value(pF00FC.FindField("GROUPNO"))) Then
                        Call MsgBoxForField(1, "GROUPNO", "路線データ（F00）")
                        Return False
                    Else
                        groupNo(i) = CStr(pF00Feature.Value(pF00FC.FindField("GROUPNO")))
                    End If
                End If

                ' ROSENNAME is optional; a missing column or a null value gives an empty name.
                If pF00FC.FindField("ROSENNAME") < 0 OrElse IsDBNull(pF00Feature.Value(pF00FC.FindField("ROSENNAME"))) Then
                    rosenname(i) = ""
                Else
                    rosenname(i) = CStr(pF00Feature.Value(pF00FC.FindField("ROSENNAME")))
                End If

                ' TYPE must exist, be non-null and not be "0". It is later passed as the Integer
                ' intF00Type; under Option Strict Off the string converts implicitly, so a
                ' non-numeric TYPE throws at that call. Types 4 and 5 select B04 rows, other types
                ' B03.
                If pF00FC.FindField("TYPE") = -1 Then
                    Call MsgBoxForField(0, "TYPE", "路線データ（F00）")
                    Return False
                Else
                    If IsDBNull(pF00Feature.Value(pF00FC.FindField("TYPE"))) Then
                        Call MsgBoxForField(1, "TYPE", "路線データ（F00）")
                        Return False
                    Else
                        If CStr(pF00Feature.Value(pF00FC.FindField("TYPE"))) = "0" Then
                            Call MsgBoxForField(1, "TYPE", "路線データ（F00）")
                            Return False
                        Else
                            typeArr(i) = CStr(pF00Feature.Value(pF00FC.FindField("TYPE")))
                        End If
                    End If
                End If

                ' Set True here because the value is passed as blnF00 to the vertex writers below,
                ' enabling B03 rows.
                GetF00Data = True

                m_fileWriter.WriteLine("F00," & _
                                       rosenNo(i) & "," & _
                                       groupNo(i) & "," & _
                                       rosenname(i) & "," & _
                                       typeArr(i) & ",")

                ' The F03 attributes are read from the same class as F00 (strFile, already
                ' shortened by GetFileName), selecting rows by this route's ROSENNO. A False
                ' result, when no row matches, ends the whole export with False.
                If GetF03Data(strOutPath, pWorkspace, rosenNo(i), strFile) = False Then
                    Return False
                End If

                If pWorkspace.Type = esriWorkspaceType.esriFileSystemWorkspace Then

                    Dim pPntCollct As IPointCollection
                    pPntCollct = pF00Feature.Shape
                    ' The file-system branch stops on a False result from the vertex writer; the
                    ' segment branch below ignores the writers' results.
                    If Not GetPntNoNamePntCollection(pF00FC, pPntCollct, GetF00Data, typeArr(i)) Then
                        Return False
                    End If
                Else

                    Dim pSegCollct As ISegmentCollection
                    Dim j As Integer
                    pSegCollct = pF00Feature.Shape
                    ' Arc segments write their start only when j is 0, then C01 and their end.
                    ' Line segments write both ends for j = 0 and only the end afterwards. Unlike
                    ' parcels, the last segment's end point is written too.
                    For j = 0 To pSegCollct.SegmentCount - 1 Step 1
                        If pSegCollct.Segment(j).GeometryType = esriGeometryType.esriGeometryCircularArc Then
                            GetPntNoNameArc(pF00FC, pSegCollct.Segment(j), j, GetF00Data, typeArr(i))
                        Else
                            If j = 0 Then
                                GetPntNoName(pF00FC, pSegCollct.Segment(j).FromPoint, GetF00Data, typeArr(i))
                                GetPntNoName(pF00FC, pSegCollct.Segment(j).ToPoint, GetF00Data, typeArr(i))
                            Else
                                GetPntNoName(pF00FC, pSegCollct.Segment(j).ToPoint, GetF00Data, typeArr(i))
                            End If
                        End If
                    Next
                End If

                '次のフィーチャへ
                pF00Feature = pF00Cursor.NextFeature()
                i = i + 1
                ' F99 closes the route block after its vertex rows.
                m_fileWriter.WriteLine("F99,")

                ' Cleared so that a route without vertices cannot carry the flag into the next
                ' iteration's checks.
                GetF00Data = False
            Loop

            '出力ファイルクローズ
            m_fileWriter.Close()
            m_fileWriter.Dispose()
            m_fileWriter = Nothing

            'シェープファイルをクローズ
            If Not IsNothing(pF00Cursor) Then
                If Marshal.IsComObject(pF00Cursor) Then Marshal.ReleaseComObject(pF00Cursor)
                pF00Cursor = Nothing

            End If

            Return True
        End If

    End Function

    'F03データの出力
    Private Function GetF03Data( _
        ByVal strOutPath As String, _
        ByVal pWorkspace As IWorkspace, _
        ByVal strRosenNo As String, _
        ByVal strF03 As String) As Boolean

        ' Writes at most one F03 line for a route, from the first row of strF03 whose ROSENNO
        ' equals strRosenNo: F03,DISTANCE,STAPITCH,MIDPITCH, with each value rounded and zero
        ' pitches written empty. The number is inserted unquoted, for example "ROSENNO = 12".
        Dim addPitch As Double
        Dim stadPitch As Double
        Dim midPitch As Double
        Dim pQF As IQueryFilter = New QueryFilterClass
        pQF.WhereClause = "ROSENNO = " & strRosenNo

        Dim pFWS As IFeatureWorkspace = CType(pWorkspace, IFeatureWorkspace)
        Dim pF03FC As IFeatureClass
        ' strF03 has usually been shortened already; a second pass leaves a dotless name
        ' unchanged.
        GetFileName(pWorkspace.Type, strF03)
        pF03FC = pFWS.OpenFeatureClass(strF03)

        If pF03FC.FindField("ROSENNO") = -1 Then
            Call MsgBoxForField(0, "ROSENNO", "路線属性データ（F03）")
            GetF03Data = False
            Exit Function
        Else
            Dim pF03Cursor As IFeatureCursor
            pF03Cursor = pF03FC.Search(pQF, False)
            ' Exit Function here returns the default value False.
            If pF03Cursor Is Nothing Then
                Exit Function
            End If
            Dim pF03Feature As IFeature
            pF03Feature = pF03Cursor.NextFeature()
            ' No matching row makes the caller's whole route group fail.
            If pF03Feature Is Nothing Then
                GetF03Data = False
                Exit Function
            Else
                If pF03FC.FindField("DISTANCE") = -1 Then
                    Call MsgBoxForField(0, "DISTANCE", "路線属性データ（F03）")
                    GetF03Data = False
                    Exit Function
                Else
                    If IsDBNull(pF03Feature.Value(pF03FC.FindField("DISTANCE"))) Then
                        Call MsgBoxForField(1, "DISTANCE", "路線属性データ（F03）")
                        GetF03Data = False
                        Exit Function
                    Else
                        ' DISTANCE is required, while STAPITCH and MIDPITCH are optional and
                        ' become 0 when missing or null.
                        addPitch = CDbl(pF03Feature.Value(pF03FC.FindField("DISTANCE")))
                        '通常ピッチ
                        If pF03FC.FindField("STAPITCH") < 0 Then
                            stadPitch = 0
                        Else
                            stadPitch = SetNothingForNull("STAPITCH", pF03Feature, pF03FC)
                        End If

                        '中間ピッチ
                        If pF03FC.FindField("MIDPITCH") < 0 Then
                            midPitch = 0
                        Else
                            midPitch = SetNothingForNull("MIDPITCH", pF03Feature, pF03FC)
                        End If

                        '通常ピッチ
                        Dim strSTMidPitch As String
                        If stadPitch = 0 Then
                            strSTMidPitch = ""
                        Else
                            strSTMidPitch = CStr(Math.Round(stadPitch, m_intScale))
                        End If

                        '中間ピッチ
                        Dim strMIDPitch As String
                        If midPitch = 0 Then
                            strMIDPitch = ""
                        Else
                            strMIDPitch = CStr(Math.Round(midPitch, m_intScale))
                        End If

                        ' The line is left out only when all three values are zero or empty.
                        ' Example at 3 decimals: DISTANCE 20, STAPITCH 0 and MIDPITCH 5.12345 give
                        ' "F03,20,,5.123,".
                        If addPitch = 0 And strSTMidPitch = "" And strMIDPitch = "" Then
                            GetF03Data = True
                        Else
                            m_fileWriter.WriteLine("F03," & _
                                                Math.Round(addPitch, m_intScale) & "," & _
                                                strSTMidPitch & "," & _
                                                strMIDPitch & ",")
                            GetF03Data = True
                        End If

                        'カーソル解放
                        If Not IsNothing(pF03Cursor) Then
                            If Marshal.IsComObject(pF03Cursor) Then Marshal.ReleaseComObject(pF03Cursor)
                            pF03Cursor = Nothing
                        End If
                    End If
                End If
            End If
        End If

    End Function

    'ポイントIDとポイント名称が指定されていない場合
    Private Function GetPntNoName( _
                                  ByVal pFClass As IFeatureClass, _
                                  ByVal pPoint As IPoint, _
                                  ByVal blnF00 As Boolean, _
                                  ByVal intF00Type As Integer) As Boolean
        '領域ポイントを拡張

        Dim pSpatFilter As ISpatialFilter = New SpatialFilterClass
        ' Writes one B01 line for a vertex. The name comes from the first A01 point inside a small
        ' box around the vertex, or from a generated number when none is found. For A01 points
        ' numbered below 90000 it then adds a B04 line (route types 4 and 5) or a B03 line (other
        ' route types, only when blnF00 is True).
        Dim pEnv As IEnvelope = pPoint.Envelope
        ' Expand with asRatio False grows the envelope by absolute amounts of 0.001 in x and y in
        ' the data's units, so a vertex within about that distance of an A01 point matches it.
        pEnv.Expand(0.001, 0.001, False)
        With pSpatFilter
            .Geometry = pEnv
            ' The search runs on m_pFClassA01 but uses pFClass's shape field name, so the two
            ' classes must share that field name.
            .GeometryField = pFClass.ShapeFieldName
            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            .SearchOrder = esriSearchOrder.esriSearchOrderSpatial
        End With

        Dim pFCursor As IFeatureCursor
        pFCursor = m_pFClassA01.Search(pSpatFilter, False)
        Dim pF As IFeature
        pF = pFCursor.NextFeature()

        Dim PntNo As String
        Dim PntName As String
        ' Example: the first unmatched vertex of a run writes "B01,90000,D90000," and the next one
        ' 90001. The counter is shared by D00 and F00 output.
        If pF Is Nothing Then
            PntNo = m_lngID
            PntName = "D" & CStr(m_lngID)
            m_lngID = m_lngID + 1
        Else
            PntNo = pF.Value(m_pFClassA01.FindField("PNTNO"))
            If m_pFClassA01.FindField("PNTNAME") = -1 OrElse IsDBNull(pF.Value(m_pFClassA01.FindField("PNTNAME"))) Then
                PntName = ""
            Else
                PntName = pF.Value(m_pFClassA01.FindField("PNTNAME"))
            End If
        End If
        m_fileWriter.WriteLine("B01," & PntNo & "," & PntName & ",")

        ' CLng throws on a non-numeric PNTNO. Generated numbers are 90000 or more and skip this
        ' block, and so do A01 points numbered 90000 or above.
        If CLng(PntNo) < 90000 Then
            Select Case intF00Type
                Case 4, 5
                    If Not pF Is Nothing Then
                        If Not IsNothing(pF.Value(m_pFClassA01.FindField("PNTNO"))) Then
                            If WriteB04Data(pF) = False Then Return False
                        End If
                    End If
                Case Else
                    If blnF00 Then
                        ' The same search box is reused to look up a feature in the B01 class.
                        If WriteB03Data(pSpatFilter) = False Then Return False
                    End If
            End Select
        End If

        'シェープファイルをクローズ
        If Not IsNothing(pFCursor) Then
            If Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If

        Return True

    End Function

    'ポイントIDとポイント名称が指定されていない場合
    Private Function GetPntNoNameArc( _
                                     ByVal pFClass As IFeatureClass, _
                                     ByVal pSegment As ISegment, _
                                     ByVal k As Long, _
                                     ByVal blnF00 As Boolean, _
                                     ByVal intF00Type As Integer) As Boolean

        ' Writes the records for one circular arc segment: start B01, then C01, then end B01.
        ' The start point is written only when k is 0. Later segments begin where the previous
        ' one ended, and that point has already been written. k = -1 is a parcel's closing arc:
        ' its end point is the first vertex, so only the C01 is written.
        Dim direction As String
        Dim radius As String

        Dim arc As ICircularArc
        Dim geometry As IGeometry

        Dim pPntArr(1) As IPoint
        pPntArr(0) = New Point
        pPntArr(1) = New Point

        pPntArr(0) = pSegment.FromPoint
        pPntArr(1) = pSegment.ToPoint
        Dim pEnv As IEnvelope = pPntArr(0).Envelope
        pEnv.Expand(0.001, 0.001, False)
        Dim pSpatFilter As ISpatialFilter = New SpatialFilterClass

        ' The start point lookup matches GetPntNoName, including generated numbers and B03 or B04
        ' rows, and runs only for the first segment.
        If k = 0 Then
            With pSpatFilter
                .Geometry = pEnv
                .GeometryField = pFClass.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .SearchOrder = esriSearchOrder.esriSearchOrderSpatial
            End With

            Dim pFCursor As IFeatureCursor
            pFCursor = m_pFClassA01.Search(pSpatFilter, False)
            Dim pF As IFeature
            pF = pFCursor.NextFeature()

            Dim PntNo As String
            Dim PntName As String
            If pF Is Nothing Then
                PntNo = m_lngID
                PntName = "D" & CStr(m_lngID)
                m_lngID = m_lngID + 1
            Else
                PntNo = pF.Value(m_pFClassA01.FindField("PNTNO"))
                If m_pFClassA01.FindField("PNTNAME") = -1 OrElse IsDBNull(pF.Value(m_pFClassA01.FindField("PNTNAME"))) Then
                    PntName = ""
                Else
                    PntName = pF.Value(m_pFClassA01.FindField("PNTNAME"))
                End If
            End If
            m_fileWriter.WriteLine("B01," & PntNo & "," & PntName & ",")

            If CLng(PntNo) < 90000 Then
                Select Case intF00Type
                    Case 4, 5
                        If Not pF Is Nothing Then
                            If Not IsNothing(pF.Value(m_pFClassA01.FindField("PNTNO"))) Then
                                If WriteB04Data(pF) = False Then Return False
                            End If
                        End If
                    Case Else
                        If blnF00 Then
                            If WriteB03Data(pSpatFilter) = False Then Return False
                        End If
                End Select
            End If
        End If

        geometry = pSegment

        ' A segment that is not an arc ends here with the default False, after any start point was
        ' written; the callers pass only arcs.
        If geometry.GeometryType = esriGeometryType.esriGeometryCircularArc Then
            arc = geometry
        Else
            Exit Function
        End If

        ' "1" marks an arc spanning more than half a circle, for example a central angle of 4
        ' radians, which is more than π. "0" covers half a circle or less.
        If Math.Abs(arc.CentralAngle) > Math.PI Then
            direction = "1"
        Else
            direction = "0"
        End If

        ' The sign of the radius encodes the turn: positive for counterclockwise, negative for
        ' clockwise. Example: radius 12.34567 clockwise at 3 decimals writes "-12.346".
        If arc.IsCounterClockwise Then
            radius = CStr(Math.Round(arc.Radius, m_intScale))
        Else
            radius = "-" + CStr(Math.Round(arc.Radius, m_intScale))
        End If
        m_fileWriter.WriteLine("C01," & _
                                direction & "," & _
                                radius & ",")
        If k < 0 Then Return True

        ' The end point lookup reuses the same filter object with a new box, setting all fields
        ' again because the start block runs only for k = 0.
        pEnv = pPntArr(1).Envelope
        pEnv.Expand(0.001, 0.001, False)
        With pSpatFilter
            .Geometry = pEnv
            .GeometryField = pFClass.ShapeFieldName
            .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
            .SearchOrder = esriSearchOrder.esriSearchOrderSpatial
        End With

        Dim pFCursor2 As IFeatureCursor
        pFCursor2 = m_pFClassA01.Search(pSpatFilter, False)
        Dim pF2 As IFeature
        pF2 = pFCursor2.NextFeature()

        Dim PntNo2 As String
        Dim PntName2 As String
        If pF2 Is Nothing Then
            PntNo2 = m_lngID
            PntName2 = "D" & CStr(m_lngID)
            m_lngID = m_lngID + 1
        Else
            PntNo2 = pF2.Value(m_pFClassA01.FindField("PNTNO"))
            If m_pFClassA01.FindField("PNTNAME") = -1 OrElse IsDBNull(pF2.Value(m_pFClassA01.FindField("PNTNAME"))) Then
                PntName2 = ""
            Else
                PntName2 = pF2.Value(m_pFClassA01.FindField("PNTNAME"))
            End If
        End If
        m_fileWriter.WriteLine("B01," & PntNo2 & "," & PntName2 & ",")

        If CLng(PntNo2) < 90000 Then
            Select Case intF00Type
                Case 4, 5
                    If Not pF2 Is Nothing Then
                        If Not IsNothing(pF2.Value(m_pFClassA01.FindField("PNTNO"))) Then
                            If WriteB04Data(pF2) = False Then Return False
                        End If
                    End If
                Case Else
                    If blnF00 Then
                        If WriteB03Data(pSpatFilter) = False Then Return False
                    End If
            End Select
        End If

        'シェープファイルをクローズ
        If Not IsNothing(pFCursor2) Then
            If Marshal.IsComObject(pFCursor2) Then Marshal.ReleaseComObject(pFCursor2)
            pFCursor2 = Nothing
        End If

        Return True
    End Function

    'ポイント配列で渡されたポイントデータのポイントIDとポイント名称が指定されていない場合
    Private Function GetPntNoNamePntCollection( _
                                                ByVal pFClass As IFeatureClass, _
                                                ByVal pPntCollection As IPointCollection, _
                                                ByVal blnF00 As Boolean, _
                                                ByVal intF00Type As Integer) As Boolean
        ' Writes a B01 line, plus any B03 or B04 line, for every point of the collection in order,
        ' using the same lookup and numbering as GetPntNoName. One spatial filter is reused, with
        ' its geometry replaced for each point. Returns False only when a B03 or B04 writer does.
        Dim j As Integer

        Dim pSpatFilter As ISpatialFilter = New SpatialFilterClass

        Dim pPnt As IPoint
        ' PointCount counts every vertex the collection holds, and each one gets its own B01 row.
        Dim k As Integer = pPntCollection.PointCount
        For j = 0 To k - 1
            pPnt = pPntCollection.Point(j)
            Dim pEnv As IEnvelope
            pEnv = pPnt.Envelope
            pEnv.Expand(0.001, 0.001, False)

            With pSpatFilter
                .Geometry = pEnv
                .GeometryField = pFClass.ShapeFieldName
                .SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                .SearchOrder = esriSearchOrder.esriSearchOrderSpatial
            End With

            Dim pFCursor As IFeatureCursor
            pFCursor = m_pFClassA01.Search(pSpatFilter, False)
            Dim pF As IFeature
            pF = pFCursor.NextFeature()
            Dim PntNo As String
            Dim PntName As String
            If pF Is Nothing Then
                PntNo = m_lngID
                PntName = "D" & CStr(m_lngID)
                m_lngID = m_lngID + 1
            Else
                PntNo = pF.Value(m_pFClassA01.FindField("PNTNO"))
                If m_pFClassA01.FindField("PNTNAME") = -1 OrElse IsDBNull(pF.Value(m_pFClassA01.FindField("PNTNAME"))) Then
                    PntName = ""
                Else
                    PntName = pF.Value(m_pFClassA01.FindField("PNTNAME"))
                End If
            End If
            m_fileWriter.WriteLine("B01," & PntNo & "," & PntName & ",")

            If CLng(PntNo) < 90000 Then
                Select Case intF00Type
                    Case 4, 5
                        If Not pF Is Nothing Then
                            If Not IsNothing(pF.Value(m_pFClassA01.FindField("PNTNO"))) Then
                                If WriteB04Data(pF) = False Then Return False
                            End If
                        End If
                    Case Else
                        If blnF00 Then
                            If WriteB03Data(pSpatFilter) = False Then Return False
                        End If
                End Select
            End If

            'シェープファイルをクローズ
            If Not IsNothing(pFCursor) Then
                If Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Handles one E01 triangle for the current parcel. It finds the first D00 feature matching the
    ''' triangle's shape. When that feature's KAKUCHINO equals the parcel being written, it writes
    ''' E00 (first triangle only), the E01 line with the A, B and C point numbers and names, and the
    ''' E03 line. It returns True whether or not a line was written.
    ''' </summary>
    Private Function GetContainedPoly(ByVal pFeature As IFeature, _
                                    ByVal pFClass As IFeatureClass, _
                                    ByVal pFCD00 As IFeatureClass, _
                                    ByVal pFD00 As IFeature) As Boolean
        Dim pFCursor As IFeatureCursor
        Dim pF As IFeature

        '空間フィルタ条件設定
        Dim pSpatFilter As ISpatialFilter = New SpatialFilterClass
        '空間検索条件設定
        With pSpatFilter
            .Geometry = pFeature.Shape
            .GeometryField = pFClass.ShapeFieldName
            ' With polygon parcels the triangle must lie within a parcel. With polyline parcels,
            ' any parcel it intersects counts.
            .SpatialRel = If(pFCD00.ShapeType = esriGeometryType.esriGeometryPolygon, esriSpatialRelEnum.esriSpatialRelWithin, esriSpatialRelEnum.esriSpatialRelIntersects)
        End With

        Dim strNo As String
        Dim strPntName As String
        pFCursor = pFCD00.Search(pSpatFilter, False)
        pF = pFCursor.NextFeature()

        If Not pF Is Nothing Then
            ' The D00 feature the triangle lies within (for D00 lines, the first one it
            ' intersects) is checked. The triangle is written
            ' under the current parcel only when that feature's KAKUCHINO equals the current
            ' one. The comparison is done as integers, so KAKUCHINO must be numeric.
            ' Triangles belonging to other parcels are skipped without error.
            If CInt(pF.Value(pF.Fields.FindField("KAKUCHINO"))) = CInt(pFD00.Value(pFD00.Fields.FindField("KAKUCHINO"))) Then

                ' APNTNO, BPNTNO and CPNTNO must each exist, be non-null and not be "0"; the
                ' matching name fields are optional and default to empty.
                If pFClass.FindField("APNTNO") = -1 Then
                    Call MsgBoxForField(0, "APNTNO", "三角形データ（E01）")
                    GetContainedPoly = False
                    Exit Function
                Else
                    If IsDBNull(pFeature.Value(pFClass.FindField("APNTNO"))) Then
                        Call MsgBoxForField(1, "APNTNO", "三角形データ（E01）")
                        GetContainedPoly = False
                        Exit Function
                    Else
                        If CStr(pFeature.Value(pFClass.FindField("APNTNO"))) = "0" Then
                            Call MsgBoxForField(1, "APNTNO", "三角形データ（E01）")
                            GetContainedPoly = False
                            Exit Function
                        Else
                            strNo = CStr(pFeature.Value(pFClass.FindField("APNTNO")))
                            If pFClass.FindField("APNTNAME") = -1 OrElse IsDBNull(pFeature.Value(pFClass.FindField("APNTNAME"))) Then
                                strPntName = ""
                            Else
                                strPntName = CStr(pFeature.Value(pFClass.FindField("APNTNAME")))
                            End If
                        End If
                    End If
                End If

                Dim strDNo As String
                Dim strDPntName As String
                If pFClass.FindField("BPNTNO") = -1 Then
                    Call MsgBoxForField(0, "BPNTNO", "三角形データ（E01）")
                    GetContainedPoly = False
                    Exit Function
                Else
                    If IsDBNull(pFeature.Value(pFClass.FindField("BPNTNO"))) Then
                        Call MsgBoxForField(1, "BPNTNO", "三角形データ（E01）")
                        GetContainedPoly = False
                        Exit Function
                    Else
                        If CStr(pFeature.Value(pFClass.FindField("BPNTNO"))) = "0" Then
                            Call MsgBoxForField(1, "BPNTNO", "三角形データ（E01）")
                            GetContainedPoly = False
                            Exit Function
                        Else
                            strDNo = CStr(pFeature.Value(pFClass.FindField("BPNTNO")))
                            If pFClass.FindField("BPNTNAME") < 0 OrElse IsDBNull(pFeature.Value(pFClass.FindField("BPNTNAME"))) Then
                                strDPntName = ""
                            Else
                                strDPntName = CStr(pFeature.Value(pFClass.FindField("BPNTNAME")))
                            End If
                        End If
                    End If
                End If

                Dim strCNo As String
                Dim strCPntName As String
                If pFClass.FindField("CPNTNO") = -1 Then
                    Call MsgBoxForField(0, "CPNTNO", "三角形データ（E01）")
                    GetContainedPoly = False
                    Exit Function
                Else
                    If IsDBNull(pFeature.Value(pFClass.FindField("CPNTNO"))) Then
                        Call MsgBoxForField(1, "CPNTNO", "三角形データ（E01）")
                        GetContainedPoly = False
                        Exit Function
                    Else
                        If CStr(pFeature.Value(pFClass.FindField("CPNTNO"))) = "0" Then
                            Call MsgBoxForField(1, "CPNTNO", "三角形データ（E01）")
                            GetContainedPoly = False
                            Exit Function
                        Else
                            strCNo = CStr(pFeature.Value(pFClass.FindField("CPNTNO")))
                            If pFClass.FindField("CPNTNAME") < 0 OrElse IsDBNull(pFeature.Value(pFClass.FindField("CPNTNAME"))) Then
                                strCPntName = ""
                            Else
                                strCPntName = CStr(pFeature.Value(pFClass.FindField("CPNTNAME")))
                            End If
                        End If
                    End If
                End If

                m_lngCount = m_lngCount + 1
                ' A count of 1 means this is the parcel's first triangle, which opens the block
                ' with E00.
                If CBool(m_lngCount = 1) Then
                    m_fileWriter.WriteLine("E00,")
                End If

                m_fileWriter.WriteLine("E01," & strNo & "," & _
                            strPntName & "," & _
                            strDNo & "," & _
                            strDPntName & "," & _
                            strCNo & "," & _
                            strCPntName & ",")
                m_blnE01 = True

                ' The result is ignored, so a triangle whose points are missing from A01 keeps its
                ' E01 line but gets no E03 line.
                Call GetE03Data(strNo, strDNo, strCNo)
            End If
        End If

        If Not IsNothing(pFCursor) Then
            If Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
            pFCursor = Nothing
        End If

        Return True

    End Function

    '確認 *********************************************************************************************************************
    Private Function CheckValidFC(ByVal pFC As IFeatureClass, _
                                  ByVal pFeature As IFeature, _
                                  ByVal strData As String) As Boolean

        ' Throws on the first problem found and otherwise returns True. It inspects only the
        ' feature passed in, normally the first from the cursor, so later features of another
        ' geometry type are not caught here. An unknown strData returns True without checks.
        Select Case strData
            Case "A01"
                If Not pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPoint Then
                    Throw New System.Exception("A01はポイント データである必要があります。")
                End If

                If pFC.FindField("PNTNO") < 0 Then
                    Throw New System.Exception("ポイント番号が格納されている「PNTNO」という名前のフィールドが必要です。")
                End If
            Case "D00"
                If Not pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                    If Not pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                        Throw New System.Exception("D00はポリゴンまたはポリライン データである必要があります")
                    End If
                End If

                If pFC.FindField("KAKUCHINO") < 0 Then
                    Throw New System.Exception("画地番号が格納されている「KAKUCHINO」という名前のフィールドが必要です。")
                End If

                If pFC.FindField("TYPE") < 0 Then
                    Throw New System.Exception("画地種別が格納されている「TYPE」という名前のフィールドが必要です。")
                End If

            Case "E01"
                If Not pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolygon Then
                    If Not pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                        Throw New System.Exception("E01はポリゴンまたはポリライン データである必要があります。")
                    End If
                End If

                If pFC.FindField("APNTNO") < 0 Then
                    Throw New System.Exception("A点番号が格納されている「APNTNO」という名前のフィールドが必要です。")
                End If

                If pFC.FindField("BPNTNO") < 0 Then
                    Throw New System.Exception("B点番号が格納されている「BPNTNO」という名前のフィールドが必要です。")
                End If

                If pFC.FindField("CPNTNO") < 0 Then
                    Throw New System.Exception("C点番号が格納されている「CPNTNO」という名前のフィールドが必要です。")
                End If

            Case "F00"
                If Not pFeature.Shape.GeometryType = esriGeometryType.esriGeometryPolyline Then
                    Throw New System.Exception("F00はポリライン データである必要があります。")
                End If

                If pFC.FindField("ROSENNO") < 0 Then
                    Throw New System.Exception("路線番号が格納されている「ROSENNO」という名前のフィールドが必要です。")
                End If

                If pFC.FindField("GROUPNO") < 0 Then
                    Throw New System.Exception("グループ番号が格納されている「GROUPNO」という名前のフィールドが必要です。")
                End If

                If pFC.FindField("TYPE") < 0 Then
                    Throw New System.Exception("路線種別が格納されている「TYPE」という名前のフィールドが必要です。")
                End If
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Stores the feature's shape in pPolygon for polygons, or in pPolyline for anything else, and
    ''' sets the other to Nothing. It returns "1" for a closed shape and "2" for an open one, which
    ''' GetD00Data writes as the third D00 field. Example: an open polyline parcel gives "2".
    ''' </summary>
    Private Function SetpPntCollSegColl(ByVal intGeomType As Integer, _
                                        ByVal pFeature As IFeature, _
                                        ByRef pPolygon As IPolygon, _
                                        ByRef pPolyline As IPolyline) As String

        If intGeomType = esriGeometryType.esriGeometryPolygon Then
            pPolygon = pFeature.Shape
            If pPolygon.IsClosed Then
                SetpPntCollSegColl = "1"
            Else
                SetpPntCollSegColl = "2"
            End If

            pPolyline = Nothing

        Else
            pPolyline = pFeature.Shape
            If pPolyline.IsClosed Then
                SetpPntCollSegColl = "1"
            Else
                SetpPntCollSegColl = "2"
            End If

            pPolygon = Nothing
        End If

    End Function

    '拡張子を除いたファイル名のみを取得
    Private Sub GetFileName(ByVal intType As Integer, _
                            ByRef strFile As String)
        ' Leaves names unchanged in a file-system workspace. Elsewhere it keeps only the text
        ' after the last dot, so "OWNER.PARCELS" becomes "PARCELS", and a dotless name stays as it
        ' is. The result is written back through strFile.
        Dim ArFName() As String
        Dim strFName As String
        'フォルダの場合はファイル名はそのままで返る
        If intType = esriWorkspaceType.esriFileSystemWorkspace Then
            Exit Sub
        Else
            ' Shapefile_nameは"."で区切られているので、それを分割
            ArFName = Split(strFile, ".")
            If UBound(ArFName) > 0 Then
                strFName = ArFName(UBound(ArFName))
                strFile = strFName
            Else
                Exit Sub
            End If
        End If
    End Sub

    'E03データ作成
    '（図根点出力用）AB, AC, BCの距離逆計算処理、それぞれを半径としたｘY座標取得を含む
    Private m_intScale As Integer
    ''' <summary>
    ''' Looks up the A, B and C points by PNTNO in the A01 class. It writes E03 with the three side
    ''' lengths AB, BC and CA, then AB again as the base and the height of C above line AB. It
    ''' returns False without writing when any of the points is missing.
    ''' </summary>
    Private Function GetE03Data(ByVal strAPNTNO As String, _
                                ByVal strBPNTNO As String, _
                                ByVal strCPNTNO As String) As Boolean

        Dim pTransA As Double
        Dim pTransB As Double
        Dim pTransC As Double
        Dim yArr As Double
        Dim xArr As Double

        Dim pAPoint As IPoint
        Dim pBPoint As IPoint
        Dim pCPoint As IPoint
        Dim pGeom1 As IGeometry
        Dim pGeom2 As IGeometry
        Dim pProximity As IProximityOperator

        Dim pQF As IQueryFilter = New QueryFilterClass

        'A点からの座標取得（A点は格納ポイントFCから）
        pQF.WhereClause = "PNTNO = " & strAPNTNO
        ' The A01 class is the only source of triangle coordinates; the E01 shape itself is not
        ' used for measurement.
        If m_pFClassA01.FindField("PNTNO") = -1 Then
            Call MsgBoxForField(0, "PNTNO", "三角形属性データ（E03）")
            Return False
        Else
            Dim pACursor As IFeatureCursor
            pACursor = m_pFClassA01.Search(pQF, True)
            Dim pAFeature As IFeature = pACursor.NextFeature
            If pAFeature Is Nothing Then Return False
            pAPoint = pAFeature.Shape

            'Ｂ点からの座標取得（始点、終点）
            pQF.WhereClause = "PNTNO = " & Trim(strBPNTNO)
            ' The B and C numbers are trimmed before use, while the A number is inserted as given.
            pACursor = m_pFClassA01.Search(pQF, True)
            pAFeature = pACursor.NextFeature
            If pAFeature Is Nothing Then Return False
            pBPoint = pAFeature.Shape

            'Ｃ点からの座標取得
            pQF.WhereClause = "PNTNO = " & Trim(strCPNTNO)
            pACursor = m_pFClassA01.Search(pQF, True)
            pAFeature = pACursor.NextFeature
            If pAFeature Is Nothing Then Return False
            pCPoint = pAFeature.Shape

            '図根点データでは記録しない

            pGeom1 = pAPoint
            pGeom2 = pBPoint
            pProximity = pGeom1
            ' pTransA is |AB|, pTransB is |BC| and pTransC is |CA|, each measured by
            ' ReturnDistance between the point geometries.
            pTransA = pProximity.ReturnDistance(pGeom2)

            pGeom1 = pBPoint
            pGeom2 = pCPoint
            pProximity = pGeom1
            pTransB = pProximity.ReturnDistance(pGeom2)

            pGeom1 = pCPoint
            pGeom2 = pAPoint
            pProximity = pGeom1
            pTransC = pProximity.ReturnDistance(pGeom2)

            ' This is the law of cosines. xArr is the distance from A along AB to the foot of the
            ' perpendicular from C, and yArr is that perpendicular's length. Example: A(0,0),
            ' B(4,0), C(0,3) give AB 4, BC 5 and CA 3; then x = (9+16−25)/8 = 0 and y = 3, written
            ' as "E03,4,5,3,4,3,". Base times height over 2 gives 6, the triangle's area.
            xArr = (pTransC ^ 2 + pTransA ^ 2 - pTransB ^ 2) / (2 * pTransA)
            yArr = Math.Sqrt(pTransC ^ 2 - xArr ^ 2)

            ' xArr is only an intermediate value and is not written.
            m_fileWriter.WriteLine("E03," & Math.Round(pTransA, m_intScale) & "," & _
                                    Math.Round(pTransB, m_intScale) & "," & _
                                    Math.Round(pTransC, m_intScale) & "," & _
                                    Math.Round(pTransA, m_intScale) & "," & _
                                    Math.Round(yArr, m_intScale) & ",")

            'シェープファイルをクローズ
            If Not IsNothing(pACursor) Then
                If Marshal.IsComObject(pACursor) Then Marshal.ReleaseComObject(pACursor)
                pACursor = Nothing
            End If

            Return True
        End If
    End Function

    'ジオイド高データがNothingの場合を処理
    Private Function SetNothingForNull(ByVal strFldName As String, _
                                       ByVal pFeature As IFeature, _
                                       ByVal pFC As IFeatureClass) As Double

        ' Returns the field's value as a Double, or 0 for DBNull. Callers check that the field
        ' exists first, since FindField gives -1 otherwise. A null and a stored 0 therefore look
        ' the same to callers, which write both as empty.
        SetNothingForNull = 0
        If IsDBNull(pFeature.Value(pFC.FindField(strFldName))) Then
            SetNothingForNull = 0
        Else
            SetNothingForNull = CDbl(pFeature.Value(pFC.FindField(strFldName)))
        End If
    End Function

    'FC 名を"."で分割して、ファイル名を返す
    Private Function GetFileNameForEach(ByVal strFileName As String) As String

        Dim ArFName() As String
        Dim strFName As String
        strFName = strFileName

        ' Shapefile_nameは"."で区切られているので、それを分割
        ArFName = Split(strFName, ".")
        If UBound(ArFName) > 0 Then
            Return ArFName(1)
        Else
            Return Trim(strFName)
        End If
    End Function

    'B04に書き込み
    Private m_strB04 As String
    ''' <summary>
    ''' Writes a B04 line from the first row of table m_strB04 whose PNTNOB01 equals this A01
    ''' point's PNTNO. An empty m_strB04 turns B04 output off and returns True. The PNTNO is
    ''' converted with CInt, so it must be integral. A missing PNTNO, PNTNAME, DISTANCE or WIDTH
    ''' column, or a null value in it, leaves that field empty.
    ''' </summary>
    Private Function WriteB04Data(ByVal pFeatureA01 As IFeature) As Boolean

        Dim strPoint As String = ""
        Dim strName As String = ""
        Dim strDistance As String = ""
        Dim strWidth As String = ""
        If String.IsNullOrEmpty(m_strB04) Then
            Return True
        Else
            Dim pQuery As IQueryFilter
            Dim pC As ICursor
            Dim pR As IRow
            pQuery = New QueryFilterClass
            Dim pFWS As IFeatureWorkspace
            Dim pTab As ITable
            pFWS = CType(m_pWS, IFeatureWorkspace)
            ' The table is opened by its raw InFCs name on every call, without GetFileName.
            pTab = pFWS.OpenTable(m_strB04)
            If pTab.FindField("PNTNOB01") = -1 Then
                Throw New System.Exception("幅杭属性データとして指定するデータには「PNTNOB01」というフィールド名が必要です。")
            End If
            If m_pFClassA01.FindField("PNTNO") = -1 Then
                Throw New System.Exception("「PNTNO」というフィールド名が必要です。")
            End If
            ' Example: an A01 point with PNTNO 101 queries "PNTNOB01 = 101", and only the first
            ' matching row is used. No matching row writes nothing.
            pQuery.WhereClause = "PNTNOB01 = " & CInt(pFeatureA01.Value(m_pFClassA01.FindField("PNTNO")))
            pC = pTab.Search(pQuery, False)
            pR = pC.NextRow
            If Not pR Is Nothing Then
                If pTab.FindField("PNTNO") <> -1 Then
                    If Not IsDBNull(pR.Value(pTab.FindField("PNTNO"))) Then
                        strPoint = CStr(pR.Value(pTab.FindField("PNTNO")))
                    End If
                End If

                If pTab.FindField("PNTNAME") <> -1 Then
                    If Not IsDBNull(pR.Value(pTab.FindField("PNTNAME"))) Then
                        strName = CStr(pR.Value(pTab.FindField("PNTNAME")))
                    End If
                Else
                    strName = ""
                End If

                If pTab.FindField("DISTANCE") <> -1 Then
                    If Not IsDBNull(pR.Value(pTab.FindField("DISTANCE"))) Then
                        strDistance = CStr(Math.Round(CDbl(pR.Value(pTab.FindField("DISTANCE"))), m_intScale))
                    End If
                Else
                    strDistance = ""
                End If

                If pTab.FindField("WIDTH") <> -1 Then
                    If Not IsDBNull(pR.Value(pTab.FindField("WIDTH"))) Then
                        strWidth = CStr(Math.Round(CDbl(pR.Value(pTab.FindField("WIDTH"))), m_intScale))
                    End If
                Else
                    strWidth = ""
                End If

                ' Example: a row with PNTNO 2001, no name, DISTANCE 1.5 and WIDTH 10 writes
                ' "B04,2001,,1.5,10,".
                m_fileWriter.WriteLine("B04," & _
                                        strPoint & "," & _
                                        strName & "," & _
                                        strDistance & "," & _
                                        strWidth & ",")
            End If
            If Not IsNothing(pC) Then
                If Marshal.IsComObject(pC) Then Marshal.ReleaseComObject(pC)
                pC = Nothing
            End If
            Return True
        End If

    End Function

    '追加構成Ｂコマンド作成
    Private m_strB01 As String
    ''' <summary>
    ''' Writes a B03 line with the DISTANCE of the first B01 feature inside the vertex's search box.
    ''' Nothing is written when m_strB01 is empty, no feature matches, or DISTANCE is null or 0. A
    ''' missing DISTANCE column throws.
    ''' </summary>
    Private Function WriteB03Data(ByVal pSpatFilter As ISpatialFilter) As Boolean

        If String.IsNullOrEmpty(m_strB01) Then
            Return True
        Else
            Dim pFWS As IFeatureWorkspace = CType(m_pWS, IFeatureWorkspace)

            Dim pB03FC As IFeatureClass
            Dim pF As IFeature
            Dim pFCursor As IFeatureCursor
            Dim strDis As String

            ' Opened by the raw name from InFCs, without GetFileName.
            pB03FC = pFWS.OpenFeatureClass(m_strB01)
            If pB03FC.FindField("DISTANCE") <> -1 Then
                pFCursor = pB03FC.Search(pSpatFilter, False)
                pF = pFCursor.NextFeature()
                If Not pF Is Nothing Then
                    If Not pB03FC.FindField("DISTANCE") = -1 Then
                        If Not IsDBNull(pF.Value(pB03FC.FindField("DISTANCE"))) Then
                            If Not CDbl(pF.Value(pB03FC.FindField("DISTANCE"))) = 0 Then
                                strDis = CStr(Math.Round(CDbl(pF.Value(pB03FC.FindField("DISTANCE"))), m_intScale))
                                ' Example: DISTANCE 2.25 at 3 decimals writes "B03,2.25,".
                                Call m_fileWriter.WriteLine("B03," & strDis & ",")
                            End If
                        End If
                    End If
                End If
            Else
                Throw New System.Exception("構成点追加距離データとして指定するデータには「DISTANCE」というフィールド名が必要です。")
            End If

            If Not IsNothing(pFCursor) Then
                If Marshal.IsComObject(pFCursor) Then Marshal.ReleaseComObject(pFCursor)
                pFCursor = Nothing
            End If

            Return True
        End If

    End Function

    'メッセージボックスを表示して処理を中止
    '対象のfieldがない場合とfield値がDBNullの場合
    Private Sub MsgBoxForField(ByVal intIndex As Integer, _
                               ByVal strFldName As String, _
                               ByVal strData As String)
        ' Shows no dialog. Index 0 throws for a missing field and index 1 for a null or forbidden
        ' value, so the Return False lines that follow its calls are reached only for other
        ' indexes, which no call here uses.
        Select Case intIndex
            Case 0
                'メッセージ表示して終了
                Throw New System.Exception(strData & "には、" & _
                                                        """「" & strFldName & _
                                                        "」フィールドが必要です。")
            Case 1
                Throw New System.Exception(strData & "の「" & strFldName & "」がNULLです。" & vbCrLf & _
                                                        strFldName & "を省略することはできません")
        End Select
    End Sub

    'タイルモードの場合、作成した *T.DBF から D00T に画地データ書込
    '準処理としてt コマンド実行時
    '指定画地のD00を書込んだ後で、..._T.dbf テーブルから、
    'D00にある画地のD00Tを書込む
    Private Function WriteD00_T(ByVal strSelFile As String) As Boolean

        ' Appends a bare D00 line and a D99 for each row of a companion table named after the D00
        ' class plus "_T". Each row carries KAKUCHINO, CHIBAN and TYPE and has no vertices. A
        ' missing table returns True with nothing written.
        Dim i As Integer
        Dim strArr() As String
        strArr = Split(strSelFile, "_")
        ' A name ending in "_Line" loses that part before "_T" is added: "PARCEL_Line" becomes
        ' "PARCEL_T" and "A_B_Line" becomes "A_B_T". Other names keep their full text, so "PARCEL"
        ' becomes "PARCEL_T".
        If strArr(UBound(strArr)) = "Line" Then
            strSelFile = ""
            strSelFile = strArr(0)
            For i = 1 To UBound(strArr) - 1 Step 1
                strSelFile = strSelFile & "_" & strArr(i)
            Next i
        End If

        'D00_T を開く
        Dim pWS As IWorkspace2
        Dim pT As ITable
        Dim pC As ICursor
        Dim pR As IRow

        pWS = m_pWS
        If pWS.NameExists(esriDatasetType.esriDTTable, strSelFile & "_T") = False Then
            WriteD00_T = True
            Exit Function
        Else
            Dim pFWS As IFeatureWorkspace = CType(m_pWS, IFeatureWorkspace)
            pT = pFWS.OpenTable(strSelFile & "_T")
            If pT Is Nothing Then
                WriteD00_T = True
                Exit Function
            Else
                ' Appended after all other groups, so these rows are the file's last lines.
                m_fileWriter = New StreamWriter(m_strOutPath, True, Encoding.GetEncoding("shift_jis"))

                pC = pT.Search(Nothing, False)
                Dim strKNo As String
                Dim strAzain As String
                Dim strType As String

                pR = pC.NextRow()
                Do Until pR Is Nothing

                    ' The KAKUCHINO and TYPE columns are required, but their null values become
                    ' empty fields; CHIBAN is optional. The column checks run inside the row loop,
                    ' so an empty table never fails them.
                    If pT.FindField("KAKUCHINO") <> -1 Then
                        If Not IsDBNull(pR.Value(pT.FindField("KAKUCHINO"))) Then
                            strKNo = RTrim(CStr(pR.Value(pT.FindField("KAKUCHINO"))))
                        Else
                            strKNo = ""
                        End If
                    Else
                        ' MsgBoxForField throws, so the Close calls after it are not reached, and
                        ' Execute's Finally closes the writer instead.
                        WriteD00_T = False
                        Call MsgBoxForField(0, "KAKUCHINO", "D00_T")
                        m_fileWriter.Close()
                        m_fileWriter.Dispose()
                        m_fileWriter = Nothing
                        Exit Function
                    End If

                    strAzain = ""
                    If pT.FindField("CHIBAN") <> -1 AndAlso Not IsDBNull(pR.Value(pT.FindField("CHIBAN"))) Then
                        strAzain = RTrim(CStr(pR.Value(pT.FindField("CHIBAN"))))
                    End If

                    If pT.FindField("TYPE") <> -1 Then
                        If Not IsDBNull(pR.Value(pT.FindField("TYPE"))) Then
                            strType = RTrim(CStr(pR.Value(pT.FindField("TYPE"))))
                        Else
                            strType = ""
                        End If
                    Else
                        WriteD00_T = False
                        Call MsgBoxForField(0, "TYPE", "D00_T")
                        m_fileWriter.Close()
                        m_fileWriter.Dispose()
                        m_fileWriter = Nothing
                        Exit Function
                    End If

                    m_fileWriter.WriteLine("D00," & _
                                           strKNo & "," & _
                                           strAzain & "," & _
                                           strType & ",")

                    ' D99 follows each D00 at once, since these parcels carry no vertex or
                    ' triangle rows.
                    m_fileWriter.WriteLine("D99,")

                    pR = pC.NextRow()
                Loop

                m_fileWriter.Close()
                m_fileWriter.Dispose()
                m_fileWriter = Nothing
            End If

            If Not IsNothing(pC) Then
                If Marshal.IsComObject(pC) Then Marshal.ReleaseComObject(pC)
                pC = Nothing
            End If

            Return True
        End If

    End Function

#End Region

End Class
