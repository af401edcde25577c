' Reads comma-separated MAP text files in Shift_JIS, one per district name, into two module-level
' string arrays, then writes them out through ArcObjects. Each record becomes a four-corner
' polygon feature with its attributes, and each trailing pair of tokens becomes a row in a
' separate table keyed by the record's MAPNO. GetMAPDataFromTxtFile must run first, because it
' fills mstrMAPField, mstrMAPNField and the two counts that every writer loops over. SetFields_MAP
' and SetFields_MAP2 define the field sets that the writers look up by name. The two polygon
' writers differ in how they store empty values, and PolygonFeature_MAP also rewrites empty corner
' columns in the shared array as a side effect.
Imports System.Text
Imports System.IO
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry


''' <summary>
''' Module-level state keeps the parsed data between the read call and the write calls, so every
''' caller shares it and it holds only the most recent read.
''' </summary>
Public Module mdlMap

    ''' <summary>
    ''' ＭAPテキストファイルで吐き出されたレコード・マルチレコード数を求める
    ''' </summary>
    Private mlngRecCount As Integer                     'レコード数
    ''' <summary>
    ''' Number of date rows in mstrMAPNField. It is one less than the array's row count, because a
    ''' spare row is always allocated ahead for the next record.
    ''' </summary>
    Private mlngMAPmultiRec As Integer                        'マルチレコード数


    ''' <summary>
    ''' MAPテキストファイルのデータをコレクションに読み込み
    ''' </summary>
    ''' <param name="inputFolder"></param>
    ''' <param name="AreaName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private mstrMAPField(12, 0) As String                   'テキスト読み込み - レコード
    ''' <summary>
    ''' mstrMAPField holds one row per non-empty line, with tokens 0 to 12 in columns 0 to 12:
    ''' column 0 is MAPNO, 1 is the scale, 2 to 9 are four (Y, X) corner pairs, and 10 to 12 are the
    ''' KIKANMEI, KUBUN and SHINKYU values. mstrMAPNField holds date rows, with the two trailing
    ''' tokens in columns 0 and 1 and the owning MAPNO in column 2.
    ''' </summary>
    Private mstrMAPNField(2, 0) As String                   'テキスト読み込み - マルチレコード
    ''' <summary>
    ''' Reads inputFolder\&lt;name&gt;.MAP for each entry of AreaName in order, and a name whose
    ''' file does not exist is skipped without error. Rows from all files are appended to the same
    ''' arrays, because intI and intM are not reset between files. On any failure the reader is
    ''' closed in Finally, and a new exception carries the path, intLine and the text of the last
    ''' line read.
    ''' </summary>
    Public Function GetMAPDataFromTxtFile(ByVal inputFolder As String, ByVal AreaName() As String) As Boolean

        'ファイルパスと行数を取得
        Dim strPath As String = ""
        Dim strCvs As String = ""
        ' intI and intM are the next record row and the next date row. Both start at 0 and keep
        ' growing across all files of one call.
        Dim intI As Integer = 0
        Dim tmpText As System.IO.StreamReader = Nothing
        ' Restarts at 0 for each file and rises once per token stored in columns 0 to 12. It is
        ' the figure shown in the error message.
        Dim intLine As Integer
        Dim intM As Integer
        Dim c As Integer

        ' The counters and both arrays restart, so nothing of an earlier call (another district)
        ' is kept.
        mlngRecCount = 0
        mlngMAPmultiRec = 0
        ReDim mstrMAPField(12, 0)
        ReDim mstrMAPNField(2, 0)
        Try

            ' An empty AreaName array (UBound -1) runs no pass, so both counts stay 0.
            For j As Integer = 0 To UBound(AreaName)

                strPath = inputFolder + "\" + AreaName(j) + ".MAP"

                ' Dir returns an empty string when no file matches, so that name is passed over
                ' silently.
                If Dir(strPath) <> "" Then
                    tmpText = New System.IO.StreamReader(strPath, System.Text.Encoding.GetEncoding("shift_jis"))
                    intLine = 0

                    'データの読み込み
                    Do Until tmpText.EndOfStream

                        strCvs = tmpText.ReadLine
                        'csvデータを","毎に配列に格納
                        If String.IsNullOrEmpty(strCvs) Then
                        Else
                            ' Split keeps empty tokens, so ",," yields empty strings that the
                            ' writers treat as missing. A line with fewer than 13 tokens leaves
                            ' the rest of its row as Nothing, which the writers' = "" tests also
                            ' treat as empty, since VB compares Nothing as equal to an empty
                            ' string.
                            Dim tmpList() As String = Split(strCvs, ",")
                            c = 0

                            For i As Integer = 0 To UBound(tmpList)
                                ' Both arrays are grown to cover the current row indexes before
                                ' writing. ReDim Preserve can only change the last dimension,
                                ' which is why rows are the second index.
                                ReDim Preserve mstrMAPField(12, intI)
                                ReDim Preserve mstrMAPNField(2, intM)
                                ' Tokens 0 to 12 fill the record row. At token 13 the Else branch
                                ' consumes every remaining token at once and then leaves the loop.
                                If i < 13 Then

                                    mstrMAPField(i, intI) = tmpList(i)

                                    If i = 0 Then
                                        ' Column 2 of the pending date row is seeded with MAPNO.
                                        ' If this line has no trailing tokens, that row is not
                                        ' counted and the next line overwrites it.
                                        mstrMAPNField(2, intM) = mstrMAPField(0, intI)
                                    End If


                                Else
                                    ' For example, with 16 tokens UBound is 15 and intcount is 3.
                                    ' At c=0 row intM opens with token 13; at c=1 token 14 goes to
                                    ' column 1 of that row; at c=2 a second row opens with token
                                    ' 15 and no column 1, so intM rises by 2.
                                    Dim intcount As Integer = UBound(tmpList) - 12
                                    For c = 0 To intcount - 1
                                        ' Trailing tokens alternate. Each even offset starts a new
                                        ' date row intM keyed by this sheet's MAPNO, with the token
                                        ' in column 0 (CHOUSAYM); the odd offset after it goes to
                                        ' column 1 (SOKUZUYM) of that row.
                                        If c Mod 2 = 0 Then
                                            ' Grows the array to the new row index before that row
                                            ' is written.
                                            ReDim Preserve mstrMAPNField(2, intM)
                                            mstrMAPNField(2, intM) = mstrMAPField(0, intI)
                                            mstrMAPNField(0, intM) = tmpList(c + 13)
                                            intM += 1
                                        Else
                                            mstrMAPNField(1, intM - 1) = tmpList(c + 13)
                                        End If
                                    Next
                                    ' Leaving here also skips the intLine increment, so trailing
                                    ' tokens are not counted in it.
                                    Exit For
                                End If
                                intLine += 1
                            Next
                            ' Each non-empty line yields exactly one record row, whatever its
                            ' token count.
                            intI += 1
                            ' intM moves on only for date rows, so a sheet without dates gives no
                            ' row, and a lone last date gives a row of its own.
                            mlngMAPmultiRec = intM
                        End If
                    Loop

                    ' Set after every file that exists, so it also includes rows from earlier
                    ' files in AreaName.
                    mlngRecCount = intI

                    '保管場所のCSVファイルを閉じる
                    tmpText.Close()
                    tmpText.Dispose()
                    ' Clearing the reference keeps Finally from closing the same reader a second
                    ' time.
                    tmpText = Nothing

                End If
            Next

        Catch ex As Exception
            ' The caught message is appended as text, and the caught exception is not attached as
            ' the inner exception of the new one.
            Dim strW As String = "エラー：" + strPath + " (" + intLine.ToString + "行)" + vbCrLf
            strW += """" + strCvs + """"
            Throw New System.Exception(strW + vbCrLf + ex.Message)
        Finally

            ' A reader is still open here only when an exception left the read loop; the normal
            ' path has already closed it and set it to Nothing.
            If Not tmpText Is Nothing Then
                tmpText.Close()
                tmpText.Dispose()
                tmpText = Nothing

            End If

        End Try

    End Function

    ''' <summary>
    ''' 属性転送先フィールドの設定
    ''' </summary>
    ''' <param name="pFieldsEdit"></param>
    ''' <remarks></remarks>
    Public Sub SetFields_MAP(ByVal pFieldsEdit As IFieldsEdit)

        ' Adds the thirteen attribute fields that the polygon writers fill to the IFieldsEdit
        ' supplied by the caller. No object ID or shape field is added here.
        Dim pField As IField = New Field
        Dim pFieldEdit As IFieldEdit = pField

        With pFieldEdit
            .Length = 30
            .Name = "MAPNO"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 9
            .Name = "SCALE"
            .Type = esriFieldType.esriFieldTypeInteger
            .IsNullable = True
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            ' Precision 10 with scale 3 gives each corner coordinate three decimal places.
            .Precision = 10
            .Scale = 3
            .Name = "LLX"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "LLY"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "ULX"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "ULY"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "URX"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "URY"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "LRX"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "LRY"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 50
            .Name = "KIKANMEI"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            ' Precision 1 sizes KUBUN, and SHINKYU below, for a single digit.
            .Precision = 1
            .Name = "KUBUN"
            .Type = esriFieldType.esriFieldTypeInteger

        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "SHINKYU"
            .Type = esriFieldType.esriFieldTypeInteger

        End With
        pFieldsEdit.AddField(pField)

    End Sub

    ''' <summary>
    ''' 属性転送先フィールドの設定
    ''' </summary>
    ''' <param name="pFieldsEdit"></param>
    ''' <remarks></remarks>
    Public Sub SetFields_MAP2(ByVal pFieldsEdit As IFieldsEdit)

        ' Defines the date table: an object ID field plus three 20-character strings matching
        ' mstrMAPNField columns 0, 1 and 2. KEYFLD receives the MAPNO of the record each date row
        ' came from.
        Dim pField As IField = New Field
        Dim pFieldEdit As IFieldEdit = pField

        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        ' Unlike SetFields_MAP, this field set includes the object ID field itself.
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "CHOUSAYM"
            .Type = esriFieldType.esriFieldTypeString

        End With
        pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "SOKUZUYM"
            .Type = esriFieldType.esriFieldTypeString
            .IsNullable = True

        End With
        pFieldsEdit.AddField(pField)


        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString

        End With
        pFieldsEdit.AddField(pField)

    End Sub
    ''' <summary>
    ''' 属性の設定
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="pCursor"></param>
    ''' <remarks></remarks>
    Public Sub dBASE_MAP2(ByVal pTable As ITable, ByVal pCursor As ICursor)

        ' Inserts one row per counted date row through the caller's insert cursor, reusing a
        ' single row buffer. Every column is overwritten on each pass, so no value carries over
        ' from the previous row, and empty or Nothing entries are written as empty strings.
        ' Nothing here flushes or releases pCursor.
        Dim intIndex As Integer, intRow As Integer, lngOid As Integer

        Dim pRB As IRowBuffer = pTable.CreateRowBuffer

        ' The loop bound is the date row count from GetMAPDataFromTxtFile, and each row carries
        ' its own sheet's MAPNO in column 2.
        For intRow = 0 To mlngMAPmultiRec - 1

            ' FindField returns -1 for a name that is not present, so the table needs the names
            ' set up by SetFields_MAP2.
            intIndex = pRB.Fields.FindField("CHOUSAYM")
            If Not mstrMAPNField(0, intRow) = "" Then
                pRB.Value(intIndex) = mstrMAPNField(0, intRow)
            Else
                pRB.Value(intIndex) = ""
            End If

            intIndex = pRB.Fields.FindField("SOKUZUYM")
            If Not mstrMAPNField(1, intRow) = "" Then
                pRB.Value(intIndex) = mstrMAPNField(1, intRow)
            Else
                pRB.Value(intIndex) = ""
            End If

            intIndex = pRB.Fields.FindField("KEYFLD")
            If Not mstrMAPNField(2, intRow) = "" Then
                pRB.Value(intIndex) = mstrMAPNField(2, intRow)
            Else
                pRB.Value(intIndex) = ""
            End If
            lngOid = pCursor.InsertRow(pRB)

        Next

    End Sub

    ''' <summary>
    ''' 多角形フィーチャー
    ''' </summary>
    ''' <param name="pFeatureClass"></param>
    ''' <param name="pFeatureCur"></param>
    ''' <remarks></remarks>
    Public Sub PolygonFeature_MAP(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        ' Builds one polygon per record row from its four corner pairs and inserts it with its
        ' attributes through the caller's feature cursor, reusing one feature buffer. It first
        ' calls CheckEmptyString, which rewrites empty corner columns of the shared array to "0".
        ' Empty corners therefore become 0 both in the shape and in the eight coordinate fields,
        ' and a later PolygonFeature_MAP_GDB over the same data no longer sees them as empty.
        Dim lngOid As Integer, lngRow As Integer, intIndex As Integer, lngIndex As Integer, i As Integer
        Dim pPoints(4) As IPoint, pGeometrybag As IPointCollection, pFBuf As IFeatureBuffer
        pFBuf = pFeatureClass.CreateFeatureBuffer()

        For lngRow = 0 To mlngRecCount - 1

            For i = 0 To 4

                ' Fresh points and a fresh polygon are made for every row, so no geometry object
                ' is shared between inserted features.
                pPoints(i) = New Point
            Next
            pGeometrybag = New Polygon

            CheckEmptyString(lngRow)
            ' Columns come in (Y, X) pairs, so X is taken from the odd column of each pair. The
            ' ring runs lower-left, upper-left, upper-right, lower-right and back to lower-left;
            ' with columns 2 and 3 holding 100 and 200, the first vertex is X=200, Y=100. CDbl
            ' throws on non-numeric text, and that exception leaves this Sub uncaught.
            pPoints(0).PutCoords(CDbl(mstrMAPField(3, lngRow)), CDbl(mstrMAPField(2, lngRow)))
            pPoints(1).PutCoords(CDbl(mstrMAPField(5, lngRow)), CDbl(mstrMAPField(4, lngRow)))
            pPoints(2).PutCoords(CDbl(mstrMAPField(7, lngRow)), CDbl(mstrMAPField(6, lngRow)))
            pPoints(3).PutCoords(CDbl(mstrMAPField(9, lngRow)), CDbl(mstrMAPField(8, lngRow)))
            pPoints(4).PutCoords(CDbl(mstrMAPField(3, lngRow)), CDbl(mstrMAPField(2, lngRow)))

            'Ringの閉合
            For lngIndex = 0 To 4
                pGeometrybag.AddPoint(pPoints(lngIndex))
            Next

            pFBuf.Shape = pGeometrybag

            'MAPNO
            intIndex = pFBuf.Fields.FindField("MAPNO")
            If Not mstrMAPField(0, lngRow) = "" Then
                pFBuf.Value(intIndex) = mstrMAPField(0, lngRow)
            Else
                pFBuf.Value(intIndex) = ""
            End If

            'SCALE
            intIndex = pFBuf.Fields.FindField("SCALE")
            If Not mstrMAPField(1, lngRow) = "" Then
                ' CLng throws on non-numeric text, and an empty SCALE is stored as 0.
                pFBuf.Value(intIndex) = CLng(mstrMAPField(1, lngRow))
            Else
                pFBuf.Value(intIndex) = 0

            End If

            'LLX
            intIndex = pFBuf.Fields.FindField("LLX")
            ' After CheckEmptyString, columns 2 to 9 are never empty here, so the Else branches of
            ' the eight coordinate fields are not reached.
            If Not mstrMAPField(2, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(3, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'LLY
            intIndex = pFBuf.Fields.FindField("LLY")
            If Not mstrMAPField(3, lngRow) = "" Then                 '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(2, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'ULX
            intIndex = pFBuf.Fields.FindField("ULX")
            If Not mstrMAPField(4, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(5, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'ULY
            intIndex = pFBuf.Fields.FindField("ULY")
            If Not mstrMAPField(5, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(4, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'URX
            intIndex = pFBuf.Fields.FindField("URX")
            If Not mstrMAPField(6, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(7, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'URY
            intIndex = pFBuf.Fields.FindField("URY")
            If Not mstrMAPField(7, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(6, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'LRX
            intIndex = pFBuf.Fields.FindField("LRX")
            If Not mstrMAPField(8, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(9, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'LRY
            intIndex = pFBuf.Fields.FindField("LRY")
            If Not mstrMAPField(9, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(8, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'KIKANMEI
            intIndex = pFBuf.Fields.FindField("KIKANMEI")
            If Not mstrMAPField(10, lngRow) = "" Then                  '属性値が空白でない時
                pFBuf.Value(intIndex) = mstrMAPField(10, lngRow)
            Else
                pFBuf.Value(intIndex) = ""
            End If

            'KUBUN
            intIndex = pFBuf.Fields.FindField("KUBUN")
            ' CInt throws on non-numeric text, and an empty KUBUN or SHINKYU becomes 0.
            If Not mstrMAPField(11, lngRow) = "" Then                  '属性値が空白でない時
                pFBuf.Value(intIndex) = CInt(mstrMAPField(11, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If

            'SHINKYU
            intIndex = pFBuf.Fields.FindField("SHINKYU")
            If Not mstrMAPField(12, lngRow) = "" Then                  '属性値が空白でない時
                pFBuf.Value(intIndex) = CInt(mstrMAPField(12, lngRow))
            Else
                pFBuf.Value(intIndex) = 0
            End If



            ' The shape is assigned again, and Simplify then runs on the geometry read back from
            ' the buffer just before InsertFeature.
            pFBuf.Shape = pGeometrybag
            Dim pTopo As ITopologicalOperator2
            pTopo = pFBuf.Shape
            pTopo.Simplify()
            lngOid = pFeatureCur.InsertFeature(pFBuf)

        Next


    End Sub

    ''' <summary>
    ''' Uses the same ring and attribute layout as PolygonFeature_MAP but does not call
    ''' CheckEmptyString, so the shared array stays as read. Empty MAPNO and KIKANMEI still become
    ''' empty strings. Empty SCALE, coordinate, KUBUN and SHINKYU columns are written as
    ''' DBNull.Value, which requires those fields to accept nulls.
    ''' </summary>
    Public Sub PolygonFeature_MAP_GDB(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        Dim lngOid As Integer, lngRow As Integer, intIndex As Integer, lngIndex As Integer, i As Integer
        Dim pPoints(4) As IPoint, pGeometrybag As IPointCollection, pFBuf As IFeatureBuffer
        pFBuf = pFeatureClass.CreateFeatureBuffer()

        For lngRow = 0 To mlngRecCount - 1

            For i = 0 To 4

                pPoints(i) = New Point
            Next
            pGeometrybag = New Polygon


            ' CheckEmptyString is not called in this variant, so an empty corner column 2 to 9
            ' gives 0 in the shape and Null in its field below.
            pPoints(0).PutCoords(CornerValue(mstrMAPField(3, lngRow)), CornerValue(mstrMAPField(2, lngRow)))
            pPoints(1).PutCoords(CornerValue(mstrMAPField(5, lngRow)), CornerValue(mstrMAPField(4, lngRow)))
            pPoints(2).PutCoords(CornerValue(mstrMAPField(7, lngRow)), CornerValue(mstrMAPField(6, lngRow)))
            pPoints(3).PutCoords(CornerValue(mstrMAPField(9, lngRow)), CornerValue(mstrMAPField(8, lngRow)))
            pPoints(4).PutCoords(CornerValue(mstrMAPField(3, lngRow)), CornerValue(mstrMAPField(2, lngRow)))

            'Ringの閉合
            For lngIndex = 0 To 4
                pGeometrybag.AddPoint(pPoints(lngIndex))
            Next

            pFBuf.Shape = pGeometrybag

            'MAPNO
            intIndex = pFBuf.Fields.FindField("MAPNO")
            If Not mstrMAPField(0, lngRow) = "" Then
                pFBuf.Value(intIndex) = mstrMAPField(0, lngRow)
            Else
                pFBuf.Value(intIndex) = ""
            End If

            'SCALE
            intIndex = pFBuf.Fields.FindField("SCALE")
            If Not mstrMAPField(1, lngRow) = "" Then
                pFBuf.Value(intIndex) = CLng(mstrMAPField(1, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value

            End If

            'LLX
            intIndex = pFBuf.Fields.FindField("LLX")
            ' Each coordinate field here tests the same column it stores, so a missing corner
            ' value yields Null in that field only.
            If Not mstrMAPField(3, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(3, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'LLY
            intIndex = pFBuf.Fields.FindField("LLY")
            If Not mstrMAPField(2, lngRow) = "" Then                 '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(2, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'ULX
            intIndex = pFBuf.Fields.FindField("ULX")
            If Not mstrMAPField(5, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(5, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'ULY
            intIndex = pFBuf.Fields.FindField("ULY")
            If Not mstrMAPField(4, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(4, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'URX
            intIndex = pFBuf.Fields.FindField("URX")
            If Not mstrMAPField(7, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(7, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'URY
            intIndex = pFBuf.Fields.FindField("URY")
            If Not mstrMAPField(6, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(6, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'LRX
            intIndex = pFBuf.Fields.FindField("LRX")
            If Not mstrMAPField(9, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(9, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'LRY
            intIndex = pFBuf.Fields.FindField("LRY")
            If Not mstrMAPField(8, lngRow) = "" Then                   '属性値が空白でない時
                pFBuf.Value(intIndex) = CDbl(mstrMAPField(8, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'KIKANMEI
            intIndex = pFBuf.Fields.FindField("KIKANMEI")
            If Not mstrMAPField(10, lngRow) = "" Then                  '属性値が空白でない時
                pFBuf.Value(intIndex) = mstrMAPField(10, lngRow)
            Else
                pFBuf.Value(intIndex) = ""
            End If

            'KUBUN
            intIndex = pFBuf.Fields.FindField("KUBUN")
            If Not mstrMAPField(11, lngRow) = "" Then                  '属性値が空白でない時
                pFBuf.Value(intIndex) = CInt(mstrMAPField(11, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If

            'SHINKYU
            intIndex = pFBuf.Fields.FindField("SHINKYU")
            If Not mstrMAPField(12, lngRow) = "" Then                  '属性値が空白でない時
                pFBuf.Value(intIndex) = CInt(mstrMAPField(12, lngRow))
            Else
                pFBuf.Value(intIndex) = DBNull.Value
            End If



            pFBuf.Shape = pGeometrybag
            Dim pTopo As ITopologicalOperator2
            pTopo = pFBuf.Shape
            pTopo.Simplify()
            lngOid = pFeatureCur.InsertFeature(pFBuf)

        Next


    End Sub

    '空文字リプレース
    Private Sub CheckEmptyString(ByVal j As Integer)
        ' Columns 2 to 9 are the eight corner coordinates of row j, and j must be below the row
        ' count of mstrMAPField. An empty or Nothing entry is replaced by "0" in the shared array
        ' itself, so CDbl in the caller receives a number and the change remains for any later
        ' reader of that row.
        For i As Integer = 2 To 9
            If mstrMAPField(i, j) = "" Then
                mstrMAPField(i, j) = "0"
            End If
        Next

    End Sub
End Module
