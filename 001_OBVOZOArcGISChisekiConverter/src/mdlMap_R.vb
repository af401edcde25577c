' Writes one comma-separated, Shift_JIS text line per map sheet of a geodatabase feature class,
' joined with the date rows of a companion table named as the class plus "_N". GetMAPAttributes
' walks three cursors. A row cursor and a feature cursor over the sheet class move in step, so
' each sheet row is paired with its shape. A row cursor over the companion table is rescanned from
' the start for every sheet. Each line holds the sheet's text columns, then four corner
' coordinates snapped to the nearest vertices of the sheet shape, then the dates of every
' companion row whose KEYFLD equals the sheet's MAPNO.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Carto
Imports System.Runtime.InteropServices

Public Module mdlMap_R

    '----- コメント -----
    '図郭メタデータ作成
    '====================================================
    Public Function GetMAPAttributes(ByVal strPath As String, _
                                ByVal strFC As String, _
                                ByRef GDBWorkspace As IWorkspace) As Boolean


        '----- 変数の宣言 -----

        '一般----------
        Dim sw As System.IO.StreamWriter

        Dim bl As Boolean

        'ｶｰｿﾙ----------
        Dim curLine As ICursor '図郭形状用
        Dim curPoly As ICursor '図郭属性用

        'ﾌｨｰﾁｬｰ--------
        Dim fntLine As IFeature
        Dim fcMap As IFeatureClass 'ﾌｨｰﾁｬｰｸﾗｽ
        Dim curFeature As IFeatureCursor
        Dim lyrMap As IFeatureLayer


        'ﾜｰｸｽﾍﾟｰｽ------
        Dim workspaceGDB As IFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace) 'GDBﾜｰｸｽﾍﾟｰｽ
        Dim Polygon As IPointCollection '面規定

        Dim rowLine As IRow
        Dim rowPoly As IRow

        'ﾃｰﾌﾞﾙ
        Dim tblLine As ITable
        Dim tblPoly As ITable

        Dim ws2 As IWorkspace2 = CType(GDBWorkspace, IWorkspace2)

        '----- 設定 -----

        Dim fldfacility As IFields

        Dim curveLine As ILine

        Dim dblLLX As Double
        Dim pLL_POINT As IPoint
        Dim pLL_POINTc As IPoint
        Dim dblULY As Double
        Dim pUL_POINT As IPoint
        Dim pUL_POINTc As IPoint
        Dim dblURX As Double
        Dim pUR_POINT As IPoint
        Dim pUR_POINTc As IPoint
        Dim dblLRY As Double
        Dim pLR_POINT As IPoint
        Dim pLR_POINTc As IPoint
        Dim i As Integer
        Dim p As IPoint

        Dim fldMAPNO_P As Integer
        Dim fldMAPNO_N As Integer
        Dim intCount As Integer
        Dim intCount2 As Integer
        Dim intMAPnum_P As Integer
        Dim intMAPnum_N As Integer

        Dim strLineData As String

        Dim intFLD As Integer

        '***** プログラム開始 *****
        bl = Not ws2.NameExists(esriDatasetType.esriDTFeatureClass, strFC) Or _
             Not ws2.NameExists(esriDatasetType.esriDTTable, (strFC & "_N"))


        ' Returns False without creating the output file when either dataset is absent, since the
        ' class supplies the sheets and the _N table supplies the dates.
        If bl = True Then
            GetMAPAttributes = False
            Exit Function
        End If

        tblPoly = workspaceGDB.OpenTable(strFC) '図郭用テーブルオープン
        tblLine = workspaceGDB.OpenTable(strFC & "_N") '図郭線用テーブルオープン

        ' The line-table count bounds the inner scan below, which stops once that many rows have
        ' been read.
        intMAPnum_P = tblPoly.RowCount(Nothing)
        intMAPnum_N = tblLine.RowCount(Nothing)

        '図郭用と図郭線用のフィーチャーカーソルの作成
        curPoly = tblPoly.Search(Nothing, False)
        ' Non-recycling cursors (False) give a separate row object per NextRow, so rowPoly stays
        ' valid while the line cursor moves through many rows.
        curLine = tblLine.Search(Nothing, False)

        '図郭用のフィーチャレイヤとフィーチャクラスを開く
        lyrMap = New FeatureLayer
        lyrMap.FeatureClass = workspaceGDB.OpenFeatureClass(strFC)
        '各ﾃﾞｰﾀｾｯﾄ処理----------
        fcMap = lyrMap.FeatureClass
        ' This cursor runs alongside curPoly over the same feature class, so fntLine is
        ' taken to be the feature for rowPoly only while both cursors return rows in the same
        ' order.
        curFeature = fcMap.Search(Nothing, False)
        fntLine = curFeature.NextFeature

        rowPoly = curPoly.NextRow '第一行目へ（図郭）
        rowLine = curLine.NextRow '第一行目へ(図郭線）

        ' An empty sheet table returns True and creates no output file.
        If rowPoly Is Nothing Then
            GetMAPAttributes = True
            If Marshal.IsComObject(curPoly) Then Marshal.ReleaseComObject(curPoly)
            If Marshal.IsComObject(curLine) Then Marshal.ReleaseComObject(curLine)
            Exit Function
        End If

        ' An empty _N table leaves rowLine as Nothing, which also makes the date section below
        ' skip every sheet.
        If rowLine Is Nothing Then
            fldMAPNO_N = -1
        Else
            fldMAPNO_N = rowLine.Fields.FindField("KEYFLD")
        End If

        fldMAPNO_P = rowPoly.Fields.FindField("MAPNO")

        ' Only when neither key field is found does it return True with no file. If just MAPNO is
        ' missing, the file is created, the loop below leaves at once and False is returned.
        If fldMAPNO_P = -1 And fldMAPNO_N = -1 Then
            GetMAPAttributes = True
            If Marshal.IsComObject(curPoly) Then Marshal.ReleaseComObject(curPoly)
            If Marshal.IsComObject(curLine) Then Marshal.ReleaseComObject(curLine)
            Exit Function
        End If

        ' Passing False overwrites any existing file at strPath.
        sw = New System.IO.StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))

        'ファイル書き込み
        Do While Not rowPoly Is Nothing


            strLineData = ""


            '図幅名
            intFLD = rowPoly.Fields.FindField("MAPNO")
            ' A missing column ends the whole export. The partly built line is dropped, the file
            ' keeps the lines already written, and intFLD = -1 makes the function return False.
            If intFLD = -1 Then
                Exit Do
            End If
            If Not IsDBNull(rowPoly.Value(intFLD)) Then
                strLineData = strLineData & Trim(rowPoly.Value(intFLD))
            End If
            strLineData = strLineData & ","

            '縮尺
            intFLD = rowPoly.Fields.FindField("SCALE")
            If intFLD = -1 Then
                Exit Do
            End If
            If Not IsDBNull(rowPoly.Value(intFLD)) Then
                strLineData = strLineData & Trim(rowPoly.Value(intFLD))
            End If
            strLineData = strLineData & ","

            ' The shape is read as a point collection so its vertices can be compared with the
            ' four corner attributes.
            Polygon = fntLine.Shape

            '変数の設定
            fldfacility = rowPoly.Fields
            ' Each corner starts as a copy of the first vertex, so the PutCoords calls below
            ' change only the copy and never the feature's own geometry.
            pLL_POINT = CType(Polygon.Point(0), IClone).Clone
            pUL_POINT = CType(Polygon.Point(0), IClone).Clone
            pUR_POINT = CType(Polygon.Point(0), IClone).Clone
            pLR_POINT = CType(Polygon.Point(0), IClone).Clone

            '角データ座標設定
            ' A Null corner field is taken as 0, as the import puts 0 in the shape for an empty
            ' corner.
            pLL_POINT.PutCoords(CornerValue(rowPoly.Value(fldfacility.FindField("LLX"))), CornerValue(rowPoly.Value(fldfacility.FindField("LLY"))))
            pUL_POINT.PutCoords(CornerValue(rowPoly.Value(fldfacility.FindField("ULX"))), CornerValue(rowPoly.Value(fldfacility.FindField("ULY"))))
            pUR_POINT.PutCoords(CornerValue(rowPoly.Value(fldfacility.FindField("URX"))), CornerValue(rowPoly.Value(fldfacility.FindField("URY"))))
            pLR_POINT.PutCoords(CornerValue(rowPoly.Value(fldfacility.FindField("LRX"))), CornerValue(rowPoly.Value(fldfacility.FindField("LRY"))))


            '頂点初期設定（とりあえず一番大きい数値を入れる）
            pLL_POINTc = Nothing
            pUL_POINTc = Nothing
            pUR_POINTc = Nothing
            pLR_POINTc = Nothing

            ' Starting at Double.MaxValue makes the first vertex always win. The strict < below
            ' then keeps the earliest vertex when two are equally near.
            dblLLX = Double.MaxValue
            dblULY = Double.MaxValue
            dblURX = Double.MaxValue
            dblLRY = Double.MaxValue

            '図郭取得
            curveLine = New Line

            ' Each corner attribute is snapped to the vertex nearest to it, so the written values
            ' are the shape's coordinates, not the attribute values. Example: an LL attribute of
            ' (0,0) with vertices (0.1,0.2) and (10,0) gives lengths of about 0.224 and 10, so
            ' (0.1,0.2) is taken for LL.
            For i = 0 To Polygon.PointCount - 1
                p = Polygon.Point(i)

                '頂点計算
                curveLine.PutCoords(pLL_POINT, p)
                If curveLine.Length < dblLLX Then
                    pLL_POINTc = p
                    dblLLX = curveLine.Length
                End If

                curveLine.PutCoords(pUL_POINT, p)
                If curveLine.Length < dblULY Then
                    pUL_POINTc = p
                    dblULY = curveLine.Length
                End If

                curveLine.PutCoords(pUR_POINT, p)
                If curveLine.Length < dblURX Then
                    pUR_POINTc = p
                    dblURX = curveLine.Length
                End If

                curveLine.PutCoords(pLR_POINT, p)
                If curveLine.Length < dblLRY Then
                    pLR_POINTc = p
                    dblLRY = curveLine.Length
                End If

            Next

            ' Coordinates go out per corner as Y then X, in the corner order LL, UL, UR, LR.
            Call AddScaleForCoords(pLL_POINTc.Y.ToString, strLineData)
            Call AddScaleForCoords(pLL_POINTc.X.ToString, strLineData)

            Call AddScaleForCoords(pUL_POINTc.Y.ToString, strLineData)
            Call AddScaleForCoords(pUL_POINTc.X.ToString, strLineData)

            Call AddScaleForCoords(pUR_POINTc.Y.ToString, strLineData)
            Call AddScaleForCoords(pUR_POINTc.X.ToString, strLineData)

            Call AddScaleForCoords(pLR_POINTc.Y.ToString, strLineData)
            Call AddScaleForCoords(pLR_POINTc.X.ToString, strLineData)

            '記号
            intFLD = rowPoly.Fields.FindField("KIKANMEI")
            ' KIKANMEI, KUBUN and SHINKYU follow the corners, each trimmed. A Null gives an empty
            ' column that still gets its comma.
            If intFLD = -1 Then
                Exit Do
            End If
            If Not IsDBNull(rowPoly.Value(intFLD)) Then
                strLineData = strLineData & Trim(rowPoly.Value(intFLD))
            End If
            strLineData = strLineData & ","

            '区分
            intFLD = rowPoly.Fields.FindField("KUBUN")
            If intFLD = -1 Then
                Exit Do
            End If
            If Not IsDBNull(rowPoly.Value(intFLD)) Then
                strLineData = strLineData & Trim(rowPoly.Value(intFLD))
            End If
            strLineData = strLineData & ","

            '測図期
            intFLD = rowPoly.Fields.FindField("SHINKYU")
            If intFLD = -1 Then
                Exit Do
            End If
            If Not IsDBNull(rowPoly.Value(intFLD)) Then
                strLineData = strLineData & Trim(rowPoly.Value(intFLD))
            End If
            strLineData = strLineData & ","

            '調査年月
            '測図年月
            If Not rowLine Is Nothing Then

                '図郭と図郭線を結び付ける（一対多）
                Do While Not rowLine Is Nothing

                    ' This is a one-to-many link, so every matching line row appends its own pair
                    ' of date columns. A sheet with no matching line row gets no date columns at
                    ' all. A Null key matches an empty one, as the import stores an empty MAPNO
                    ' as "".
                    If Convert.ToString(rowPoly.Value(fldMAPNO_P)) = Convert.ToString(rowLine.Value(fldMAPNO_N)) Then
                        '調査年月
                        intFLD = rowLine.Fields.FindField("CHOUSAYM")
                        ' A missing date column leaves only the inner loop. The intFLD check after
                        ' that loop then ends the outer loop too.
                        If intFLD = -1 Then
                            Exit Do
                        End If
                        If Not IsDBNull(rowLine.Value(intFLD)) Then
                            strLineData = strLineData & Trim(rowLine.Value(intFLD))
                        End If
                        strLineData = strLineData & ","

                        '測図年月
                        intFLD = rowLine.Fields.FindField("SOKUZUYM")
                        If intFLD = -1 Then
                            Exit Do
                        End If
                        If Not IsDBNull(rowLine.Value(intFLD)) Then
                            strLineData = strLineData & Trim(rowLine.Value(intFLD))
                        End If

                        strLineData = strLineData & ","

                    End If

                    ' intCount2 counts the line rows scanned for this sheet. Reaching intMAPnum_N
                    ' ends the scan and resets the count to 0 for the next sheet. Example: with 3
                    ' line rows, the scan stops after the third row instead of calling NextRow
                    ' again.
                    intCount2 = intCount2 + 1

                    If intCount2 = intMAPnum_N Then
                        intCount2 = 0
                        rowLine = Nothing
                        Exit Do
                    End If

                    rowLine = curLine.NextRow '次(図郭線）

                Loop

                ' Carries a missing date column out of the sheet loop, so the function returns
                ' False.
                If intFLD = -1 Then
                    Exit Do
                End If

                '図郭線カーソルを先頭に戻す
                If Not curLine Is Nothing Then
                    If Marshal.IsComObject(curLine) Then Marshal.ReleaseComObject(curLine)
                    curLine = Nothing
                End If
                curLine = tblLine.Search(Nothing, False)
                rowLine = curLine.NextRow '第一行目へ(図郭線）

            End If

            '最後がコンマの場合削除
            If ("," = Right(strLineData, 1)) Then
                strLineData = Left(strLineData, Len(strLineData) - 1)
            End If

            sw.WriteLine(strLineData)

            strLineData = ""

            intCount = intCount + 1

            '次のレコードへ移動（図郭）
            rowPoly = curPoly.NextRow '次
            fntLine = curFeature.NextFeature '次

        Loop


        ' The writer is closed only after every sheet, or after an early exit on a missing column,
        ' so the lines written up to that point are flushed.
        sw.Close()
        sw.Dispose()
        sw = Nothing

        If Not curPoly Is Nothing Then
            If Marshal.IsComObject(curPoly) Then Marshal.ReleaseComObject(curPoly)
            curPoly = Nothing
        End If

        If Not curFeature Is Nothing Then
            If Marshal.IsComObject(curFeature) Then Marshal.ReleaseComObject(curFeature)
            curFeature = Nothing
        End If


        ' intFLD holds the last FindField result, so True means every sheet was written with all
        ' of its columns found.
        GetMAPAttributes = IIf(intFLD = -1, False, True)

    End Function

End Module
