''' <summary>
''' Writes a feature class back out as a Shift-JIS PNT text file, one comma-separated line per row,
''' ordered by the SORTID field that the writers in mdlPnt fill from read order. GetPNTAttributes
''' opens the class in two ways. As a table, its rows are sorted by SORTID and supply the
''' attributes; as a feature class, each row's point is fetched by OID to give its Y, X and Z. Each
''' line follows the column order the loader reads: name, Y, X, Z, then PNTK through ZUKONTEN. It
''' returns False when the class or a needed field is missing.
''' </summary>
Public Module mdlPnt_R

#Region "ポイントフィーチャクラスのセットアップ"

    '■機能:ポイントフィーチャクラスの属性をPNTファイルに書き出す
    '■引数
    '   ByVal strPath              As String : 出力ファイルパス
    '   ByVal strFC                As String : フィーチャクラス名
    '   ByRef GDBWorkspace         As ESRI.ArcGIS.Geodatabase.IWorkspace : ワークスペース
    '■返り値
    '   True:正常 False:異常
    Public Function GetPNTAttributes(ByVal strPath As String, ByVal strFC As String _
                                    , ByRef GDBWorkspace As ESRI.ArcGIS.Geodatabase.IWorkspace) As Boolean

        Dim pFeatureWork As ESRI.ArcGIS.Geodatabase.IFeatureWorkspace
        Dim pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass
        Dim pLayer As ESRI.ArcGIS.Carto.IFeatureLayer
        Dim strText As String

        Dim pPNT As ESRI.ArcGIS.Geometry.IPoint
        Dim lngFieldPos As Integer, i As Integer, lngRowCnt As Integer, lngMaxRows As Integer

        Dim strValue As String
        Dim cKoutan As ESRI.ArcGIS.Geodatabase.IRow
        Dim cKoutanFields As ESRI.ArcGIS.Geodatabase.IFields
        Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor
        Dim ptable As ESRI.ArcGIS.Geodatabase.ITable
        Dim pTableSort2 As ESRI.ArcGIS.Geodatabase.ITableSort2
        Dim lngFieldCnt As Integer
        Dim lngSORTIDPos As Integer

        Dim pWs2 As ESRI.ArcGIS.Geodatabase.IWorkspace2
        ' The workspace must implement both IFeatureWorkspace and IWorkspace2, because these
        ' implicit casts throw otherwise.
        pFeatureWork = GDBWorkspace
        pWs2 = GDBWorkspace

        ' A missing class returns False before the output file is opened, so any existing file at
        ' strPath is left untouched.
        If pWs2.NameExists(ESRI.ArcGIS.Geodatabase.esriDatasetType.esriDTFeatureClass, strFC) = False Then
            GetPNTAttributes = False
            Exit Function
        End If

        '  テーブルを開く
        ptable = pFeatureWork.OpenTable(strFC)

        'レコードカウント
        lngMaxRows = ptable.RowCount(Nothing)

        ' テーブルの全件検索
        pCursor = ptable.Search(Nothing, False)

        ' フィーチャレイヤの作成
        pLayer = New ESRI.ArcGIS.Carto.FeatureLayer
        ' The layer is used only to open the feature class; pFeatureClass then serves the
        ' GetFeature lookups by OID.
        pLayer.FeatureClass = pFeatureWork.OpenFeatureClass(strFC)

        pFeatureClass = pLayer.FeatureClass

        'フィールドのカウント数を取得
        cKoutanFields = ptable.Fields
        lngFieldCnt = cKoutanFields.FieldCount

        'PNTのSORTIDでソート
        lngSORTIDPos = ptable.Fields.FindField("SORTID")
        ' Without SORTID the file order cannot be restored, so nothing is written and the cursor
        ' opened so far is released.
        If lngSORTIDPos = -1 Then
            'SORTIDが無い場合
            GetPNTAttributes = False
            '解放
            If Runtime.InteropServices.Marshal.IsComObject(pCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
            Exit Function
        End If

        'ソート
        pTableSort2 = New ESRI.ArcGIS.Geodatabase.TableSort
        With pTableSort2
            .Table = ptable
            .Fields = "SORTID"
        End With
        pTableSort2.Sort(Nothing)
        ' The unsorted search cursor is released before pCursor is replaced by the sorted rows, so
        ' it is not left open.
        If Runtime.InteropServices.Marshal.IsComObject(pCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = pTableSort2.Rows
        ' Rows now arrive in ascending SORTID order.
        cKoutan = pCursor.NextRow

        'ファイルを開く
        Dim objTextStream As New System.IO.StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))

        'レコードが無くなった場合、抜ける
        lngRowCnt = 0

        'ポイントフィーチャー処理
        While Not pCursor Is Nothing AndAlso Not cKoutan Is Nothing

            '初期化
            strValue = ""

            ' Coordinates come from the feature whose OID matches the SORTID-sorted row, so each
            ' line pairs a point with its own attributes.
            pPNT = pFeatureClass.GetFeature(cKoutan.OID).Shape

            'PNTNAME
            lngFieldPos = cKoutan.Fields.FindField("PNTNAME")
            ' A missing field jumps straight to EndModule. The line being built is dropped, lines
            ' already written stay in the file, and the method returns False.
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                ' Values are trimmed, and a DBNull value leaves an empty slot between the commas;
                ' for example, a null PNTK yields two adjacent commas in that position.
                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            '座標値
            ' A feature with no shape leaves all three coordinates empty.
            If pPNT Is Nothing Then
                strValue = strValue & ",,,"
            Else
            ' Y is written before X, so file column 1 is Y and column 2 is X, which is the order
            ' PointFeature_PNT maps back to the Y and X fields.
            strText = pPNT.Y
            AddScaleForCoords(strText, strValue)
            strText = pPNT.X
            AddScaleForCoords(strText, strValue)
            strText = pPNT.Z
            AddScaleForCoords(strText, strValue)
            End If

            lngFieldPos = cKoutan.Fields.FindField("PNTK")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            lngFieldPos = cKoutan.Fields.FindField("HYOUSHIKIK")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            lngFieldPos = cKoutan.Fields.FindField("ZAISHITSUK")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            lngFieldPos = cKoutan.Fields.FindField("SOKURYOUYM")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            lngFieldPos = cKoutan.Fields.FindField("SOKUTEIHOU")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            lngFieldPos = cKoutan.Fields.FindField("VALSHUTOKU")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            strValue = strValue & ","

            lngFieldPos = cKoutan.Fields.FindField("ZUKONTEN")
            If lngFieldPos = -1 Then
                GoTo EndModule
            End If

            If Not IsDBNull(cKoutan.Value(lngFieldPos)) Then

                ' ZUKONTEN ends the line without a trailing comma.
                strValue = strValue & Trim(CType(cKoutan.Value(lngFieldPos), String))
            End If

            '▲SIMA.PNTの生成
            objTextStream.WriteLine(strValue)

            'レコードが無くなった場合、抜ける
            lngRowCnt = lngRowCnt + 1
            ' Stops after lngMaxRows lines, the count taken before the search, even if the sorted
            ' cursor has more rows. With 5 rows, for example, the fifth write makes lngRowCnt 5
            ' and exits.
            If lngRowCnt > lngMaxRows - 1 Then
                GoTo EndModule
            End If

            cKoutan = pCursor.NextRow

        End While

' Reached from the loop end or any GoTo; the file is closed and the cursor released on each of
' these paths.
EndModule:

        ' ファイルクローズ
        objTextStream.Close()
        objTextStream.Dispose()
        objTextStream = Nothing

        '解放
        If Runtime.InteropServices.Marshal.IsComObject(pCursor) Then Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)

        ' True unless the last FindField failed. With an empty table the loop never runs,
        ' lngFieldPos keeps its initial 0, and the result is True with an empty file written.
        GetPNTAttributes = IIf(lngFieldPos = -1, False, True)

    End Function

#End Region

End Module
