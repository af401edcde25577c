''' <summary>
''' Loads comma-separated point records from one Shift-JIS .PNT text file per area into a shared
''' 11-column string table, then turns that table into point features with a fixed set of
''' attributes. GetPNTDataFromTxtFile fills mstrPNTfield and mlngRecCount and rebuilds gPNTField.
''' SetFields_PNT defines the fields whose names the two writers look up. PointFeature_PNT and
''' PointFeature_PNT_GDB then walk the same table and insert one feature per row through the
''' caller's cursor, so they need a prior load and a feature class built with SetFields_PNT's
''' fields. The two writers differ in how they store empty numeric text: one writes 0 and the other
''' writes DBNull.
''' </summary>
Public Module mdlPnt
    ''' <summary>
    ''' Number of rows loaded into mstrPNTfield. The writers loop over rows 0 to mlngRecCount - 1,
    ''' so they ignore any rows beyond that which are left in the array from growth or an earlier
    ''' load.
    ''' </summary>
    Dim mlngRecCount As Integer
    ''' <summary>
    ''' The first index, 0 to 10, is the field of a PNT line: 0 is the name, 1 and 2 are the planar
    ''' coordinates, 3 is Z and 4 to 10 are the attributes. The second index is the row. Rows sit in
    ''' the last dimension because ReDim Preserve can only grow that one.
    ''' </summary>
    Dim mstrPNTfield(10, 0) As String

    '■機能
    'テキストファイルからレコード情報を増やしながら読み込む
    '■引数
    '引数１(入力値）  inputFolder          :入力フォルダ名
    '引数２(入力値）  AreaName()           :エリア名
    '■返り値
    '   無し
    Public Sub GetPNTDataFromTxtFile(ByVal inputFolder As String, _
                                    ByVal AreaName() As String)

        ' Reads each listed area's file in AreaName order into the same table, so rows from later
        ' files follow earlier ones and keep that order through the SORTID the writers assign. Any
        ' failure while reading is rethrown as a new exception that names the file, the line count
        ' and the raw line; in that case gPNTField is not rebuilt.
        Dim objTextStream As IO.StreamReader
        Dim strfile As String = ""
        Dim i As Integer
        Dim j As Integer
        Dim strworkText() As String
        Dim strReadline As String = ""
        Dim lngCntCol As Integer
        Dim LINECNT As Integer
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint

        ' Not reset per file, so the row index carries on across areas. For example, 3 lines in
        ' the first file and 2 in the second fill rows 0 to 4.
        lngCntCol = 0
        objTextStream = Nothing
        mlngRecCount = 0

        Try

            For CntAreaName As Integer = 0 To UBound(AreaName)

                strfile = inputFolder & "\" & AreaName(CntAreaName) & ".PNT"

                ' Dir returns an empty string when the file is absent, so a missing area file is
                ' skipped without error. Its index still counts, so with areas A, B and C and B
                ' missing, names from C get the prefix 2_.
                If Dir(strfile) <> "" Then

                    'ファイルオープン
                    objTextStream = New IO.StreamReader(strfile, _
                                                        System.Text.Encoding.GetEncoding("shift_jis"))

                    ' Counts lines of the current file only, for the error message. Because it
                    ' rises after a line is stored, it equals the number of lines fully read
                    ' before the failing one.
                    LINECNT = 0

                    'EOFまで繰り返し
                    Do Until (objTextStream.EndOfStream)

                        'ファイルの読み込み
                        strReadline = objTextStream.ReadLine()
                        ' Each line needs at least 11 comma-separated values. With fewer,
                        ' including a blank line that splits into one empty value, strworkText(i)
                        ' throws and the whole read ends. Values past the eleventh are ignored.
                        strworkText = Split(strReadline, ",")

                        'データの分解
                        For i = 0 To 10  '0スタートのみ

                            ' Grows the row dimension in steps of 10000. The table starts with
                            ' room for 1 row, so the second row resizes it to 10002 rows, and row
                            ' index 10002 triggers the next resize, to 20003.
                            If lngCntCol >= mstrPNTfield.GetLength(1) Then
                                ReDim Preserve mstrPNTfield(10, (lngCntCol + 10000))
                            End If

                            If i = 0 Then
                                '点名
                                '(エリア番号が0の場合は接頭辞を付けない)
                                mstrPNTfield(0, lngCntCol) = _
                                                        IIf(CntAreaName > 0, _
                                                        CntAreaName.ToString() & "_" _
                                                       & strworkText(0), _
                                                       strworkText(0))
                            Else
                                mstrPNTfield(i, lngCntCol) = strworkText(i)
                            End If

                        Next i

                        lngCntCol = lngCntCol + 1
                        LINECNT = LINECNT + 1

                    Loop

                    ' Set after each file, so it holds the total rows of all files read so far.
                    mlngRecCount = lngCntCol

                    ' ファイルクローズ
                    objTextStream.Close()
                    objTextStream.Dispose()
                    objTextStream = Nothing

                End If

            Next CntAreaName

        Catch ex As Exception

            ' Only the caught exception's message is carried into the new one, placed after the
            ' file path, the line count and the quoted raw line.
            Dim errstr As String
            errstr = "エラー：" _
                     & strfile & " (" & LINECNT.ToString() & "行)" & vbCrLf
            errstr = errstr & """" & strReadline & """"
            Throw New Exception(errstr & vbCrLf & ex.Message)

        Finally

            'ファイルクローズ
            If Not objTextStream Is Nothing Then
                ' Runs only when the read stopped inside a file with the stream still open. The
                ' normal path has already closed the stream and set it to Nothing.
                objTextStream.Close()
                objTextStream.Dispose()
                objTextStream = Nothing
            End If

        End Try

        'ポイント一覧に追加
        gPNTField.Clear()

        ' Reached only when every file was read without an exception. gPNTField was cleared just
        ' before, so it is rebuilt from the loaded rows, keyed by the possibly prefixed name.
        For i = 0 To mlngRecCount - 1

            pPoint = New ESRI.ArcGIS.Geometry.Point
            ' Here X comes from column 1 and Y from column 2, and text that IsNumeric rejects,
            ' such as an empty value, gives 0.0. The feature writers instead take X from column 2
            ' and Y from column 1.
            pPoint.X = If(IsNumeric(mstrPNTfield(1, i)), CDbl(mstrPNTfield(1, i)), 0.0)
            pPoint.Y = If(IsNumeric(mstrPNTfield(2, i)), CDbl(mstrPNTfield(2, i)), 0.0)
            gPNTField.Add(mstrPNTfield(0, i), pPoint)

        Next i

    End Sub

    '■機能:ポイントフィーチャにフィールドを追加する
    '■引数
    '   ByVal pFieldsEdit      As ESRI.ArcGIS.Geodatabase.IFieldsEdit  : フィールド構造体
    '■返り値
    Public Sub SetFields_PNT(ByVal pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit)

        ' Adds twelve fields in a fixed order. Their names must stay equal to the names passed to
        ' FindField in PointFeature_PNT, PointFeature_PNT_GDB and GetPNTAttributes, since those
        ' look up every field by name. PNTNAME and PNTK to ZUKONTEN carry columns 0 and 4 to 10 of
        ' a PNT line, X and Y carry columns 2 and 1, and Z carries column 3.
        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        pField = New ESRI.ArcGIS.Geodatabase.Field

        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 30
            .Name = "PNTNAME"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            ' Precision 10 with scale 3 leaves 7 digits before the decimal point for X, Y and Z.
            .Precision = 10
            .Scale = 3
            .Name = "X"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 10
            .Scale = 3
            .Name = "Y"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            ' Z is the only field marked nullable here; the other fields keep whatever nullability
            ' a new Field object starts with.
            .IsNullable = True
            .Precision = 10
            .Scale = 3
            .Name = "Z"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 1
            .Name = "PNTK"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 1
            .Name = "HYOUSHIKIK"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 2
            .Name = "ZAISHITSUK"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "SOKURYOUYM"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 1
            .Name = "SOKUTEIHOU"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 1
            .Name = "VALSHUTOKU"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 30
            .Name = "ZUKONTEN"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        'PNTファイルの順番を保持する為のフィールド
        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 9
            .Name = "SORTID"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

    End Sub

    '■機能:PNT情報を作る(for SDE)
    '■引数
    '   ByVal pFeatureClass        As ESRI.ArcGIS.Geodatabase.IFeatureClass : フィーチャクラス
    '   ByVal pFeatureCur          As ESRI.ArcGIS.Geodatabase.IFeatureCursor : 対象のカーソル
    '■返り値
    Public Sub PointFeature_PNT(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                    ByVal pFeatureCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor)

        ' Requires GetPNTDataFromTxtFile to have run, pFeatureClass to carry the fields from
        ' SetFields_PNT, and pFeatureCur to be an insert cursor on that class. Empty numeric text
        ' becomes 0 and empty text becomes an empty string, so no field receives DBNull.
        Dim pPoint() As ESRI.ArcGIS.Geometry.IPoint

        Dim lngCol As Integer, lngPos As Integer
        ' One buffer is reused for every row. Each pass reassigns the shape and every field, so no
        ' value from the previous row carries into the next insert.
        Dim pFeatureBuf As ESRI.ArcGIS.Geodatabase.IFeatureBuffer

        ' Starts at 0 and rises by one per inserted row, so SORTID equals the row index in
        ' mstrPNTfield.
        Dim lngPNT_No As Integer

        ' レコードバッファ
        pFeatureBuf = pFeatureClass.CreateFeatureBuffer

        'レコードセットからデータを取得しながらポイントフィーチャを作成するループ
        For lngRowCnt As Integer = 0 To mlngRecCount - 1

            '出力データへ書き込み
            ReDim Preserve pPoint(lngRowCnt)

            pPoint(lngRowCnt) = New ESRI.ArcGIS.Geometry.Point
            ' Without ZAware the Z value set below would not be kept on the shape.
            CType(pPoint(lngRowCnt), ESRI.ArcGIS.Geometry.IZAware).ZAware = True

            '座標が空の場合は0とする
            If mstrPNTfield(2, lngRowCnt) = "" Then mstrPNTfield(2, lngRowCnt) = "0"
            ' These replacements write "0" back into mstrPNTfield itself. A later
            ' PointFeature_PNT_GDB call on the same data therefore stores 0 rather than DBNull in
            ' X and Y.
            If mstrPNTfield(1, lngRowCnt) = "" Then mstrPNTfield(1, lngRowCnt) = "0"
            ' PutCoords takes X first, so X is column 2 and Y is column 1, matching
            ' GetPNTAttributes, which writes Y before X. The strings are converted to Double
            ' implicitly, so non-numeric text throws here.
            pPoint(lngRowCnt).PutCoords(mstrPNTfield(2, lngRowCnt), mstrPNTfield(1, lngRowCnt))

            If mstrPNTfield(3, lngRowCnt) <> "" Then
                ' Non-empty Z text is converted implicitly. Anything that is not a number throws
                ' out of this method, since nothing here catches it.
                pPoint(lngRowCnt).Z = mstrPNTfield(3, lngRowCnt)
            Else
                '▼空の場合、0を書き込む（NULLは不可能）
                pPoint(lngRowCnt).Z = 0
            End If

            pFeatureBuf.Shape = pPoint(lngRowCnt)

            'NULLは出力できないため、値が無しの場合0(文字列は空白)にする
            lngPos = pFeatureBuf.Fields.FindField("PNTNAME")
            If mstrPNTfield(0, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CStr(mstrPNTfield(0, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = ""
            End If

            lngPos = pFeatureBuf.Fields.FindField("X")
            If mstrPNTfield(2, lngRowCnt) <> "" Then
                ' CDbl and CInt in these branches throw on non-numeric text. No row is skipped, so
                ' one bad value ends the insert loop for all remaining rows.
                pFeatureBuf.Value(lngPos) = CDbl(mstrPNTfield(2, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("Y")
            If mstrPNTfield(1, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CDbl(mstrPNTfield(1, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("Z")
            If mstrPNTfield(3, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CDbl(mstrPNTfield(3, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("PNTK")
            If mstrPNTfield(4, lngRowCnt) <> "" Then
                ' CInt rounds to the nearest integer, with halves going to the even one: 2.5 gives
                ' 2 and 3.5 gives 4.
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(4, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("HYOUSHIKIK")
            If mstrPNTfield(5, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(5, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("ZAISHITSUK")
            If mstrPNTfield(6, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(6, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("SOKURYOUYM")
            If mstrPNTfield(7, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CStr(mstrPNTfield(7, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = ""
            End If

            lngPos = pFeatureBuf.Fields.FindField("SOKUTEIHOU")
            If mstrPNTfield(8, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(8, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("VALSHUTOKU")
            If mstrPNTfield(9, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(9, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = 0
            End If

            lngPos = pFeatureBuf.Fields.FindField("ZUKONTEN")
            If mstrPNTfield(10, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CStr(mstrPNTfield(10, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = ""
            End If

            lngPos = pFeatureBuf.Fields.FindField("SORTID")
            ' For input files of 3 and 2 lines, the rows get SORTID 0 to 4 in read order, which
            ' GetPNTAttributes uses to restore that order.
            pFeatureBuf.Value(lngPos) = lngPNT_No

            '書き込み
            lngCol = pFeatureCur.InsertFeature(pFeatureBuf)

            'レコード番号アップ
            lngPNT_No = lngPNT_No + 1
        Next lngRowCnt

    End Sub

    '■機能:PNT情報を作る(for GDB)
    '■引数
    '   ByVal pFeatureClass        As ESRI.ArcGIS.Geodatabase.IFeatureClass : フィーチャクラス
    '   ByVal pFeatureCur          As ESRI.ArcGIS.Geodatabase.IFeatureCursor : 対象のカーソル
    '■返り値
    Public Sub PointFeature_PNT_GDB(ByVal pFeatureClass As ESRI.ArcGIS.Geodatabase.IFeatureClass, _
                                    ByVal pFeatureCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor)

        ' Same row walk and preconditions as PointFeature_PNT. The difference is that an empty
        ' numeric value is stored as DBNull in its field, while empty text still becomes an empty
        ' string.
        Dim pPoint() As ESRI.ArcGIS.Geometry.IPoint

        Dim lngCol As Integer, lngPos As Integer
        Dim pFeatureBuf As ESRI.ArcGIS.Geodatabase.IFeatureBuffer

        Dim lngPNT_No As Integer

        ' レコードバッファ
        pFeatureBuf = pFeatureClass.CreateFeatureBuffer

        'レコードセットからデータを取得しながらポイントフィーチャを作成するループ
        For lngRowCnt As Integer = 0 To mlngRecCount - 1

            '出力データへ書き込み
            ReDim Preserve pPoint(lngRowCnt)

            pPoint(lngRowCnt) = New ESRI.ArcGIS.Geometry.Point
            CType(pPoint(lngRowCnt), ESRI.ArcGIS.Geometry.IZAware).ZAware = True

            ' Unlike PointFeature_PNT, empty coordinate text is not replaced with "0" here; the
            ' shape uses 0 for it while the X and Y fields below receive DBNull.
            pPoint(lngRowCnt).PutCoords(If(mstrPNTfield(2, lngRowCnt) = "", 0.0, CDbl(mstrPNTfield(2, lngRowCnt))), _
                                        If(mstrPNTfield(1, lngRowCnt) = "", 0.0, CDbl(mstrPNTfield(1, lngRowCnt))))

            If mstrPNTfield(3, lngRowCnt) <> "" Then
                ' Z text is converted implicitly and throws on non-numeric text, as in
                ' PointFeature_PNT, while an empty Z gives 0 on the shape but DBNull in the Z
                ' field.
                pPoint(lngRowCnt).Z = mstrPNTfield(3, lngRowCnt)
            Else
                'NUMBER型である為
                pPoint(lngRowCnt).Z = 0
            End If

            pFeatureBuf.Shape = pPoint(lngRowCnt)

            lngPos = pFeatureBuf.Fields.FindField("PNTNAME")
            If mstrPNTfield(0, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CType(mstrPNTfield(0, lngRowCnt), String)
            Else
                '文字列は空白文字とする
                pFeatureBuf.Value(lngPos) = ""
            End If

            lngPos = pFeatureBuf.Fields.FindField("X")
            If mstrPNTfield(2, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CDbl(CType(mstrPNTfield(2, lngRowCnt), Double))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("Y")
            If mstrPNTfield(1, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CDbl(CType(mstrPNTfield(1, lngRowCnt), Double))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("Z")
            If mstrPNTfield(3, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CDbl(CType(mstrPNTfield(3, lngRowCnt), Double))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("PNTK")
            If mstrPNTfield(4, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(4, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("HYOUSHIKIK")
            If mstrPNTfield(5, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(5, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("ZAISHITSUK")
            If mstrPNTfield(6, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(6, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("SOKURYOUYM")
            If mstrPNTfield(7, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CType(mstrPNTfield(7, lngRowCnt), String)
            Else
                '文字列は空白文字とする
                pFeatureBuf.Value(lngPos) = ""
            End If

            lngPos = pFeatureBuf.Fields.FindField("SOKUTEIHOU")
            If mstrPNTfield(8, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(8, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("VALSHUTOKU")
            If mstrPNTfield(9, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CInt(mstrPNTfield(9, lngRowCnt))
            Else
                pFeatureBuf.Value(lngPos) = DBNull.Value
            End If

            lngPos = pFeatureBuf.Fields.FindField("ZUKONTEN")
            If mstrPNTfield(10, lngRowCnt) <> "" Then
                pFeatureBuf.Value(lngPos) = CType(mstrPNTfield(10, lngRowCnt), String)
            Else
                '文字列は空白文字とする
                pFeatureBuf.Value(lngPos) = ""
            End If

            lngPos = pFeatureBuf.Fields.FindField("SORTID")
            ' SORTID is the one attribute that does not depend on the input text, so it is written
            ' for every row, counting from 0.
            pFeatureBuf.Value(lngPos) = lngPNT_No

            '書き込み
            lngCol = pFeatureCur.InsertFeature(pFeatureBuf)

            'レコード番号アップ
            lngPNT_No = lngPNT_No + 1
        Next lngRowCnt

    End Sub

End Module
