' Writes polygon records from a geodatabase to a Shift JIS text file, one attribute line per
' polygon followed by its boundary point lines. The point lines come from a companion table named
' after the polygon class plus "_LINE". The two tables are matched on KEYFLD, and each polygon's
' line rows are sorted by SORTID before they are written. The writer and both COM cursors are
' released in the Finally block whether or not an error occurs.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem

Public Module mdlPol_R

    ''' <summary>
    ''' Returns True after every polygon is written. Returns the default False, without creating the
    ''' file, when either table is missing. Errors are rethrown after cleanup, which leaves a partly
    ''' written file.
    ''' </summary>
    Public Function GetPOLAttributes(strPath As String, strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        Dim pTable As ITable, pRow As IRow, pCursor As ICursor, pPolygonCur As ICursor

        Dim pLineTable As ITable

        Dim pFields As IFields
        Dim pLineFields As IFields

        Dim cnt As Integer
        Dim lngLineCnt As Long
        Dim strReadLine As String
        Dim strLineBuf As String

        Dim pFWorkspace As IFeatureWorkspace
        Dim pWorkspace2 As IWorkspace2

        Dim pTableSort As ITableSort
        Dim lngCurrentPntID As Integer

        Dim pLineRow As IRow
        Dim objStreamWriter As StreamWriter = Nothing
        Dim lngNumPnts As Long
        pFWorkspace = GDBWorkspace
        pWorkspace2 = GDBWorkspace


        If Not pWorkspace2.NameExists(esriDatasetType.esriDTFeatureClass, strFC) Or Not pWorkspace2.NameExists(esriDatasetType.esriDTFeatureClass, strFC & "_LINE") Then
            Exit Function
        End If

        Try
            '開く
            pTable = pFWorkspace.OpenTable(strFC)
            pLineTable = pFWorkspace.OpenTable(strFC & "_LINE")

            pFields = pTable.Fields
            pLineFields = pLineTable.Fields

            'POLYGONのキーフィールドIDの管理フィールドを指定
            lngCurrentPntID = pFields.FindField("KEYFLD")

            ' KEYFLD's index comes from the polygon table, while the where clause below names
            ' KEYFLD in the line table, so both tables need that field. One sort object serves
            ' every polygon, and only its where clause changes.
            pTableSort = New TableSortClass
            'POLYGONの組み立てる順のフィールドを指定
            pTableSort.Fields = "SORTID"
            pTableSort.QueryFilter = New QueryFilter
            pTableSort.Table = pLineTable

            'Shift JISで出力
            objStreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))

            '全レコードを取得するために検索カーソルを生成。
            pCursor = pTable.Search(Nothing, False)

            ' The cursor has no filter, so every polygon row is visited once; the loop ends when
            ' NextRow returns Nothing.
            pRow = pCursor.NextRow

            'Row内にデータがなくなるまで
            Do While Not pRow Is Nothing
                ' Header order is fixed: OCODE,KCODE,ONAME,KNAME,CHIBAN,NUMPNTS. A null field
                ' leaves an empty slot, e.g. "A1,,N,,12,5".
                strReadLine = ""
                'Polygonの属性は都度「,」を付けて改行
                cnt = pFields.FindField("OCODE")
                If Not IsDBNull(pRow.Value(cnt)) Then strReadLine = strReadLine + Trim(pRow.Value(cnt))
                strReadLine = strReadLine + ","

                cnt = pFields.FindField("KCODE")
                If Not IsDBNull(pRow.Value(cnt)) Then strReadLine = strReadLine + Trim(pRow.Value(cnt))
                strReadLine = strReadLine + ","

                cnt = pFields.FindField("ONAME")
                If Not IsDBNull(pRow.Value(cnt)) Then strReadLine = strReadLine + Trim(pRow.Value(cnt))
                strReadLine = strReadLine + ","

                cnt = pFields.FindField("KNAME")
                If Not IsDBNull(pRow.Value(cnt)) Then strReadLine = strReadLine + Trim(pRow.Value(cnt))
                strReadLine = strReadLine + ","

                cnt = pFields.FindField("CHIBAN")
                If Not IsDBNull(pRow.Value(cnt)) Then strReadLine = strReadLine + Trim(pRow.Value(cnt))
                strReadLine = strReadLine + ","

                lngNumPnts = 0
                cnt = pFields.FindField("NUMPNTS")
                If Not IsDBNull(pRow.Value(cnt)) Then
                    strReadLine = strReadLine + Trim(pRow.Value(cnt))
                    lngNumPnts = pRow.Value(cnt)
                End If

                objStreamWriter.WriteLine(strReadLine)
                'LINEの中で
                pTableSort.QueryFilter.WhereClause = "KEYFLD = '" & Replace(CStr(pRow.Value(lngCurrentPntID)), "'", "''") & "'"
                pTableSort.Sort(Nothing)
                pPolygonCur = pTableSort.Rows
                lngLineCnt = 0
                pLineRow = pPolygonCur.NextRow
                Do While Not pLineRow Is Nothing


                    cnt = pLineFields.FindField("STARTPNT")
                    strLineBuf = Trim(pLineRow.Value(cnt)) & ","
                    cnt = pLineFields.FindField("SHUBETSU")
                    strLineBuf = strLineBuf & Trim(pLineRow.Value(cnt))
                    objStreamWriter.WriteLine(strLineBuf)
                    lngLineCnt = lngLineCnt + 1
                    ' Stops after NUMPNTS-1 segments and appends the last segment's ENDPNT with
                    ' type 0. With NUMPNTS 5, four STARTPNT lines are followed by one ENDPNT line.
                    ' With NUMPNTS null or 0 the count never matches, so every row is written and
                    ' no end line is added. Fewer rows than NUMPNTS-1 also omit the end line.
                    If lngLineCnt = lngNumPnts - 1 Then
                        cnt = pLineFields.FindField("ENDPNT")
                        strLineBuf = Trim(pLineRow.Value(cnt)) & ",0"
                        objStreamWriter.WriteLine(strLineBuf)
                        Exit Do
                    End If
                    pLineRow = pPolygonCur.NextRow
                Loop

                ' Each polygon's cursor is released before the next Sort opens another one.
                If Not pPolygonCur Is Nothing Then
                    If Marshal.IsComObject(pPolygonCur) Then Marshal.ReleaseComObject(pPolygonCur)
                    pPolygonCur = Nothing
                End If

                '読み込みライン数インクリメント
                pRow = pCursor.NextRow
            Loop

        Catch ex As Exception
            Throw

        Finally
            If Not objStreamWriter Is Nothing Then
                objStreamWriter.Close()
                objStreamWriter.Dispose()
                objStreamWriter = Nothing
            End If

            If Not pPolygonCur Is Nothing Then
                If Marshal.IsComObject(pPolygonCur) Then Marshal.ReleaseComObject(pPolygonCur)
                pPolygonCur = Nothing
            End If
            If Not pCursor Is Nothing Then
                If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                pCursor = Nothing
            End If
        End Try

        Return True

    End Function


End Module
