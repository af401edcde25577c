' Loads parcel polygon records and their vertex names from comma-separated .POL text files, then
' writes them to ArcGIS feature classes and a table. GetPOLDataFromTxtFile must run first: it
' fills the module arrays mstrPOLField (one column per polygon) and mstrPOLNField (one column per
' vertex line), and every later method reads them. The SetFields_* methods build field sets whose
' names match what the writers fill: SetFields_POL for PolygonFeature_POL and
' PolygonFeature_POL_GDB, SetFields_POL_LINE for LineFeature_POL, and SetFields_POL2 for
' dBASE_POL2. The writers look up vertex coordinates by name in gPNTField, and each keeps a
' running index into mstrPOLNField that assumes each polygon's vertex lines follow it in file
' order.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem

Public Module mdlPol

    '--------------------------------------
    'txtファイルからポリゴンデータ取得
    '--------------------------------------
    Private mlngRecCount As Integer                   'レコード数
    ''' <summary>
    ''' Number of vertex lines, derived as total lines minus polygon lines; used as the upper bound
    ''' of mstrPOLNField.
    ''' </summary>
    Private mlngPOLpntRec As Integer                   'ポイントレコード数
    ''' <summary>
    ''' Rows 0 to 5 hold the first six comma fields of a polygon line, and row 6 holds the built
    ''' key; column = polygon index across all files.
    ''' </summary>
    Private mstrPOLField(6, 0) As String        '項目（主)
    ''' <summary>
    ''' Row 0 = vertex name (area-prefixed), row 1 = second field of the vertex line (later written
    ''' as SHUBETSU), row 2 = key of the polygon the vertex belongs to.
    ''' </summary>
    Private mstrPOLNField(2, 0) As String       '項目（名称)
    
    ''' <summary>
    ''' Reads every existing &lt;inputFolder&gt;\&lt;area&gt;.POL file twice: once to count lines so
    ''' the arrays can be sized in one ReDim, and once to fill them. Both passes skip the same
    ''' missing files, so the counts and the filled data agree.
    ''' </summary>
    Public Sub GetPOLDataFromTxtFile(ByVal inputFolder As String, ByVal AreaNames() As String)
        '*******************************************************************
        'データファイルから各ポリゴンデータを取得
        'データ取得
        'データ配列数
        '*******************************************************************

        Dim wrkFile As String = ""
        Dim wrkBuff As String = ""
        Dim rs As System.IO.StreamReader = Nothing
        Dim i As Integer
        Dim lngY As Integer
        Dim lngX As Integer
        Dim Pntcnt As Integer
        Dim lngLineCnt As Integer

        '-----------------------------------------------
        '件数カウント（処理速度向上のため）
        '-----------------------------------------------
        'レコード数初期化
        mlngRecCount = 0
        ' Counts every line read from all files; polygon and vertex lines are told apart only in
        ' the second pass's rule, so the same test is repeated here to keep the sizes in step.
        Dim lngPntCount As Integer = 0
        mlngPOLpntRec = 0
        '処理件数カウント
        For i = 0 To UBound(AreaNames) '図郭長さ分処理を行う
            ' Dir returns an empty string when the file does not exist, so missing area files are
            ' skipped without error.
            wrkFile = inputFolder & "\" & AreaNames(i) & ".POL"
            If Dir(wrkFile) <> "" Then
                ' The files are decoded as Shift_JIS, so names with Japanese text come through
                ' intact.
                rs = New System.IO.StreamReader(wrkFile, System.Text.Encoding.GetEncoding("shift_jis"))
                lngY = 0
                ' These per-file resets are what leave lngX and Pntcnt at zero before the second
                ' pass; that pass does not reset them per file, so they run on across all files
                ' into the shared arrays.
                Pntcnt = 0
                lngX = 0
                While Not rs.EndOfStream
                    Dim plnBfrInfo As String()
                    '行読み込み
                    wrkBuff = rs.ReadLine
                    '「,」で区分け
                    plnBfrInfo = Split(wrkBuff, ",")
                    ' A line with three or more comma fields (UBound above 1) is a polygon record;
                    ' one or two fields is a vertex line. For example "1,2,A,B,10,4" counts as a
                    ' polygon and "P1,1" as a vertex.
                    If Not (UBound(plnBfrInfo) <= 1) Then   '集計データの場合
                        mlngRecCount = mlngRecCount + 1
                    End If
                    lngPntCount = lngPntCount + 1
                End While

                '開放()
                rs.Close()
                rs.Dispose()
                rs = Nothing
            End If
        Next i

        ' Example: one file with a polygon line followed by its four vertex lines gives 5 total
        ' lines, 1 record and 4 vertex lines.
        mlngPOLpntRec = lngPntCount - mlngRecCount

        '-----------------------------------------------
        'データ取得
        '-----------------------------------------------
        Try
            '配列数を決定
            ReDim mstrPOLField(6, mlngRecCount)
            ' ReDim sets the upper bound to the count, so each array has one trailing column that
            ' stays unused; consumers loop only to mlngRecCount - 1.
            ReDim mstrPOLNField(2, mlngPOLpntRec)

            i = 0
            '-----------------------------------------------
            '各登記所分ループを開始
            '-----------------------------------------------
            For i = 0 To UBound(AreaNames) '図郭長さ分処理を行う
                ' Second pass uses the same path and existence test as the count pass so the data
                ' lands in the slots that were sized for it.
                wrkFile = inputFolder & "\" & AreaNames(i) & ".POL"
                If Dir(wrkFile) <> "" Then
                    rs = New System.IO.StreamReader(wrkFile, System.Text.Encoding.GetEncoding("shift_jis"))

                    ' Lines finished in the current file; the error message reports it so the
                    ' failing line can be found.
                    lngLineCnt = 0
                    While Not rs.EndOfStream
                        Dim plnBfrInfo As String()
                        '-----------------------------------------------
                        '行読み込み
                        '-----------------------------------------------
                        wrkBuff = rs.ReadLine
                        '「,」で区分け
                        plnBfrInfo = Split(wrkBuff, ",")
                        ' Same classification rule as the counting pass. A polygon line must carry
                        ' at least six fields, because indexes 0 to 5 are read.
                        If Not (UBound(plnBfrInfo) <= 1) Then
                            '-----------------------------------------------
                            '各項目格納（ポリゴン単位）
                            '-----------------------------------------------
                            For lngY = 0 To 6
                                If lngY = 6 Then
                                    ' The key joins fields 0, 1, 3, 4 and 5 without separators;
                                    ' for "1,2,A,B,10,4" it is "12B104". For files after the
                                    ' first, the area index is prepended, so in file 2 it becomes
                                    ' "2_12B104", keeping keys from different files distinct.
                                    mstrPOLField(lngY, lngX) = plnBfrInfo(0) & plnBfrInfo(1) & plnBfrInfo(3) & plnBfrInfo(4) & plnBfrInfo(5)
                                    ''図郭番号と地図番号を結合
                                    mstrPOLField(lngY, lngX) = CStr(IIf(i > 0, i.ToString + "_" + mstrPOLField(lngY, lngX), mstrPOLField(lngY, lngX)))
                                Else
                                    ' Fields 0 to 5 are stored as text; the writers convert the
                                    ' numeric ones (0, 1 and 5) with CLng or CInt.
                                    mstrPOLField(lngY, lngX) = plnBfrInfo(lngY)
                                End If
                            Next lngY
                            ' lngX advances only on polygon lines, so it is also the count of
                            ' polygons stored so far.
                            lngX = lngX + 1
                        Else
                            '-----------------------------------------------
                            '通過点名称情報を取得（図郭権利一覧表作成用）
                            '-----------------------------------------------
                            mstrPOLNField(0, Pntcnt) = CStr(IIf(i > 0, i.ToString + "_" + plnBfrInfo(0), plnBfrInfo(0)))                'ポイント名称
                            ' The vertex name gets the same area-index prefix as the key, e.g.
                            ' "P1" in file 2 becomes "2_P1", and this prefixed name is what the
                            ' writers look up in gPNTField.
                            mstrPOLNField(1, Pntcnt) = plnBfrInfo(1)                'シュートポイント
                            ' Links the vertex to the polygon line read most recently, so vertex
                            ' lines are expected to follow their polygon line; a vertex line
                            ' before any polygon line would index column -1 and end in the Catch.
                            mstrPOLNField(2, Pntcnt) = mstrPOLField(6, lngX - 1)                        'キーフィールド（ポイント名称とポリゴンレコードの結合）
                            Pntcnt = Pntcnt + 1
                        End If
                        lngY = 0
                        lngLineCnt = lngLineCnt + 1
                    End While
                    '開放
                    rs.Close()
                    rs.Dispose()
                    rs = Nothing
                End If
            Next i
            '-----------------------------------------------

        Catch ex As Exception
            '閉じる
            wrkFile = "エラー：" & wrkFile & " (" & lngLineCnt.ToString & "行)" & vbNewLine
            ' The rethrown message carries the file path, the number of lines finished and the raw
            ' text of the line being handled, followed by the original message.
            wrkFile = wrkFile & """" & wrkBuff & """"
            Throw New Exception(wrkFile & vbNewLine & ex.Message)
        Finally
            ' Each file's reader is closed and set to Nothing after use, so this only closes a
            ' reader left open by an exception. Exceptions in the counting pass are outside the
            ' Try and propagate unwrapped.
            If Not rs Is Nothing Then
                '閉じる
                rs.Close()
                rs.Dispose()
                rs = Nothing
            End If
        End Try

    End Sub

    '--------------------------------------
    'フィルド設定
    '--------------------------------------
    Public Sub SetFields_POL(ByVal pFieldsEdit As IFieldsEdit)
        '-----------------------------------------------
        'フィールドを定義する（登記所別)
        '-----------------------------------------------
        'フィールドオブジェクトの生成
        Dim pField As IField = New FieldClass
        'フィールドエディットへキャストするオブジェクト。このオプジェクトは破棄せず、
        '最後のスコープまで保持していてください。
        Dim pFieldEdit As IFieldEdit = pField

        'フィールド定義(OCODE)。
        With pFieldEdit
            ' Seven fields in the same order as rows 0 to 6 of mstrPOLField; PolygonFeature_POL
            ' and PolygonFeature_POL_GDB find them by these exact names.
            .Precision = 5
            .Name = "OCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        '作成した段階でフィールドを追加。
        pFieldsEdit.AddField(pField)
        '作成したフィールドを初期化。
        pField = New FieldClass
        ' A new FieldClass is created for each field before it is configured and added, rather
        ' than reconfiguring the object already added.
        pFieldEdit = pField

        'フィールド定義(KCODE)
        With pFieldEdit
            .Precision = 5
            .Name = "KCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(ONAME)
        With pFieldEdit
            .Length = 20
            .Name = "ONAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(KNAME)
        With pFieldEdit
            .Length = 20
            .Name = "KNAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(CHIBAN)
        With pFieldEdit
            .Length = 20
            .Name = "CHIBAN"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(NUMPNTS)
        With pFieldEdit
            ' Holds the vertex count from field 5; the polygon writers also use that value to size
            ' each shape.
            .Precision = 5
            .Name = "NUMPNTS"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(KEYFLD)
        With pFieldEdit
            ' Length 30 must hold the joined key, including any "n_" area prefix.
            .Length = 30
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

    End Sub
    '--------------------------------------
    'ラインフィールド設定
    '--------------------------------------
    Public Sub SetFields_POL_LINE(ByVal pFieldsEdit As IFieldsEdit)
        '-----------------------------------------------
        'フィールドを定義する（登記所別)
        '-----------------------------------------------
        'フィールドオブジェクトの生成
        Dim pField As IField = New FieldClass
        'フィールドエディットへキャストするオブジェクト。このオプジェクトは破棄せず、
        '最後のスコープまで保持していてください。
        Dim pFieldEdit As IFieldEdit = pField

        'フィールド定義(STARTPNT)。
        With pFieldEdit
            ' Line field set for LineFeature_POL: start and end vertex names, the start vertex's
            ' type code, the owning polygon's key and a running order number.
            .Length = 30
            .Name = "STARTPNT"
            .Type = esriFieldType.esriFieldTypeString
        End With
        '作成した段階でフィールドを追加。
        pFieldsEdit.AddField(pField)
        '作成したフィールドを初期化。
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義（ENDPNT)
        With pFieldEdit
            .Length = 30
            .Name = "ENDPNT"
            .Type = esriFieldType.esriFieldTypeString
        End With
        '作成した段階でフィールドを追加。
        pFieldsEdit.AddField(pField)
        'フィールドの初期化。
        pField = New FieldClass
        pFieldEdit = pField


        'フィールド定義(SHUBETSU)
        With pFieldEdit
            ' Filled with CInt of the vertex line's second field.
            .Precision = 1
            .Name = "SHUBETSU"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(KEYFLD)
        With pFieldEdit
            .Length = 30
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField

        'フィールド定義(SORTID)
        With pFieldEdit
            ' Receives a counter that runs across all polygons, so lines can be ordered globally.
            .Precision = 9
            .Name = "SORTID"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

    End Sub
    '--------------------------------------
    'フィルド設定（図郭権利一覧表作成用）
    '--------------------------------------
    Public Sub SetFields_POL2(ByVal pFieldsEdit As IFieldsEdit)
        '-----------------------------------------------
        'フィールドを定義する（登記所別)
        '-----------------------------------------------
        'フィールドオブジェクトの生成
        Dim pField As IField = New FieldClass
        'フィールドエディットへキャストするオブジェクト。このオプジェクトは破棄せず、
        '最後のスコープまで保持していてください。
        Dim pFieldEdit As IFieldEdit = CType(pField, IFieldEdit)

        'フィールド定義(OBJECTID)。
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        ' This is the only field set here that adds an explicit OID field; the other two leave
        ' object ids to the feature class.
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
        '作成した段階でフィールドを追加。
        pFieldsEdit.AddField(pField)

        'フィールド定義(PNTNAME)
        pField = New FieldClass
        pFieldEdit = CType(pField, IFieldEdit)
        With pFieldEdit
            ' Receives the area-prefixed vertex name, which can be longer than the raw name
            ' because of the prefix.
            .Length = 30
            .Name = "PNTNAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        'フィールドの初期化
        pField = New FieldClass
        pFieldEdit = pField


        'フィールド定義(KEYFLD)
        With pFieldEdit
            .Length = 30
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        'フィールド定義(SORTID)
        pField = New FieldClass
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 9
            .Name = "SORTID"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

    End Sub

    '--------------------------------------
    'ポリゴンフィーチャー作成
    '--------------------------------------
    Public Sub PolygonFeature_POL(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        '-----------------------------------------------
        'ポリゴンフィーチャーの作成
        'ポイント情報を格納する配列
        Dim i As Integer = 0
        ' Builds one polygon feature per record: collects NUMPNTS vertices by name from gPNTField,
        ' copies the record's attributes into one reused feature buffer, simplifies the shape and
        ' inserts it through the given cursor.
        Dim lngPntCnt As Integer = 0
        Dim lngPntCnt2 As Integer = 0
        Dim j As Integer = 0
        Dim lngSts As Integer = 0
        Dim lngCIndex As Integer = 0
        'フィーチャーバッファ生成()
        Dim pFeatureBuffer As IFeatureBuffer = pFeatureClass.CreateFeatureBuffer
        Dim pointColFeature As IPointCollection
        Dim pPntAry() As IPoint
        Dim pTopologicalOp2 As ITopologicalOperator2
        '-----------------------------------------------
        'POLレコード数分処理を開始
        '-----------------------------------------------
        Dim pPoint As IPoint
        ' lngPntCnt is not reset here, so it keeps walking mstrPOLNField across records; the
        ' vertex lines of record k start where record k-1's ended.
        For lngCIndex = 0 To mlngRecCount - 1
            ' NUMPNTS must be a number; e.g. "4" gives four slots (indexes 0 to 3), each starting
            ' as an empty point.
            ReDim pPntAry(CInt(mstrPOLField(5, lngCIndex)) - 1)
            For i = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                pPntAry(i) = New PointClass
            Next i
            ' A new polygon per record, so vertices from the previous record are not carried over.
            pointColFeature = New PolygonClass

            '-----------------------------------------------
            '通過点名称単位処理を開始
            '-----------------------------------------------
            For j = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                ' lngPntCnt2 counts the slots filled for the current record and restarts at zero
                ' for each record.
                If j = 0 Then lngPntCnt2 = 0
                If lngPntCnt2 <= CInt(mstrPOLField(5, lngCIndex)) - 1 Then
                    ' Both counters advance only when a point is found. Example: NUMPNTS 4 with
                    ' names P1 to P4 all found fills slots 0 to 3, and the next record starts at
                    ' the fifth vertex line.
                    pPoint = gPNTField.Item(mstrPOLNField(0, lngPntCnt))
                    If Not pPoint Is Nothing Then
                        ' PutCoords takes X then Y, so the looked-up point's Y becomes the new X
                        ' and its X the new Y.
                        pPntAry(lngPntCnt2).PutCoords(pPoint.Y, pPoint.X)
                        lngPntCnt = lngPntCnt + 1
                        lngSts = lngSts + CInt(mstrPOLField(5, lngCIndex))
                        lngPntCnt2 = lngPntCnt2 + 1
                    End If
                End If
            Next j
            '-----------------------------------------------
            'ポイントをポリゴンに追加
            '-----------------------------------------------
            For i = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                ' All NUMPNTS slots are added, including any that were not filled by a found
                ' point.
                pointColFeature.AddPoint(pPntAry(i))
            Next i

            '-----------------------------------------------
            'フィールドのセット
            '-----------------------------------------------
            Dim fldIndex As Integer
            '値の設定（OCODE）
            fldIndex = pFeatureBuffer.Fields.FindField("OCODE")
            ' Empty numeric text is written as 0 and empty text as ""; every field is rewritten
            ' for each record, so nothing leaks from the previous record in the reused buffer.
            If mstrPOLField(0, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = CLng(mstrPOLField(0, lngCIndex))
            Else
                pFeatureBuffer.Value(fldIndex) = 0
            End If
            '値の設定（KCODE）
            fldIndex = pFeatureBuffer.Fields.FindField("KCODE")
            If mstrPOLField(1, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = CLng(mstrPOLField(1, lngCIndex))
            Else
                pFeatureBuffer.Value(fldIndex) = 0
            End If
            '値の設定（ONAME）
            fldIndex = pFeatureBuffer.Fields.FindField("ONAME")
            If mstrPOLField(2, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(2, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If
            '値の設定（KNAME）
            fldIndex = pFeatureBuffer.Fields.FindField("KNAME")
            If mstrPOLField(3, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(3, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If

            '値の設定（CHIBAN）
            fldIndex = pFeatureBuffer.Fields.FindField("CHIBAN")
            If mstrPOLField(4, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(4, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If
            '値の設定（NUMPNTS）
            fldIndex = pFeatureBuffer.Fields.FindField("NUMPNTS")
            If mstrPOLField(5, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = CLng(mstrPOLField(5, lngCIndex))
            Else
                pFeatureBuffer.Value(fldIndex) = 0
            End If
            '値の設定（キーフィールド）
            fldIndex = pFeatureBuffer.Fields.FindField("KEYFLD")
            If mstrPOLField(6, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(6, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If
            ' The shape is assigned and then read back as ITopologicalOperator2 so Simplify works
            ' on the geometry the buffer will store.
            pFeatureBuffer.Shape = pointColFeature
            pTopologicalOp2 = pFeatureBuffer.Shape
            ' Simplify makes the polygon topologically consistent (ring closure and orientation)
            ' before it is stored.
            pTopologicalOp2.Simplify()
            ' The insert cursor takes the buffer's current values; the returned id is not used.
            lngSts = pFeatureCur.InsertFeature(pFeatureBuffer)
        Next lngCIndex

    End Sub


    '--------------------------------------
    'ポリゴンフィーチャー作成（図形データベース）
    '--------------------------------------
    Public Sub PolygonFeature_POL_GDB(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        '-----------------------------------------------
        'ポリゴンフィーチャーの作成
        'ポイント情報を格納する配列
        Dim i As Integer = 0
        ' Same vertex collection and shape building as PolygonFeature_POL, but empty numeric
        ' fields (OCODE, KCODE, NUMPNTS) are written as DBNull rather than 0, so missing codes
        ' stay distinguishable from a real zero.
        Dim lngPntCnt As Integer = 0
        Dim lngPntCnt2 As Integer = 0
        Dim j As Integer = 0
        Dim lngSts As Integer = 0
        Dim lngCIndex As Integer = 0
        'フィーチャーバッファ生成()
        Dim pFeatureBuffer As IFeatureBuffer = pFeatureClass.CreateFeatureBuffer
        Dim pointColFeature As IPointCollection
        Dim pPntAry() As IPoint
        Dim pTopologicalOp2 As ITopologicalOperator2
        '-----------------------------------------------
        'POLレコード数分処理を開始
        '-----------------------------------------------
        Dim pPoint As IPoint
        For lngCIndex = 0 To mlngRecCount - 1
            ReDim pPntAry(CInt(mstrPOLField(5, lngCIndex)) - 1)
            For i = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                pPntAry(i) = New PointClass
            Next i
            pointColFeature = New PolygonClass

            '-----------------------------------------------
            '通過点名称単位処理を開始
            '-----------------------------------------------
            For j = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                If j = 0 Then lngPntCnt2 = 0
                If lngPntCnt2 <= CInt(mstrPOLField(5, lngCIndex)) - 1 Then
                    pPoint = gPNTField.Item(mstrPOLNField(0, lngPntCnt))
                    If Not pPoint Is Nothing Then
                        pPntAry(lngPntCnt2).PutCoords(pPoint.Y, pPoint.X)
                        lngPntCnt = lngPntCnt + 1
                        lngSts = lngSts + CInt(mstrPOLField(5, lngCIndex))
                        lngPntCnt2 = lngPntCnt2 + 1
                    End If
                End If
            Next j
            '-----------------------------------------------
            'ポイントをポリゴンに追加
            '-----------------------------------------------
            For i = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                pointColFeature.AddPoint(pPntAry(i))
            Next i

            '-----------------------------------------------
            'フィールドのセット
            '-----------------------------------------------
            Dim fldIndex As Integer
            '値の設定（OCODE）
            fldIndex = pFeatureBuffer.Fields.FindField("OCODE")
            If mstrPOLField(0, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = CLng(mstrPOLField(0, lngCIndex))
            Else
                ' DBNull stores a null in the geodatabase field, where PolygonFeature_POL would
                ' store 0.
                pFeatureBuffer.Value(fldIndex) = System.DBNull.Value
            End If
            '値の設定（KCODE）
            fldIndex = pFeatureBuffer.Fields.FindField("KCODE")
            If mstrPOLField(1, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = CLng(mstrPOLField(1, lngCIndex))
            Else
                pFeatureBuffer.Value(fldIndex) = System.DBNull.Value
            End If
            '値の設定（ONAME）
            fldIndex = pFeatureBuffer.Fields.FindField("ONAME")
            If mstrPOLField(2, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(2, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If
            '値の設定（KNAME）
            fldIndex = pFeatureBuffer.Fields.FindField("KNAME")
            If mstrPOLField(3, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(3, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If

            '値の設定（CHIBAN）
            fldIndex = pFeatureBuffer.Fields.FindField("CHIBAN")
            If mstrPOLField(4, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(4, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If
            '値の設定（NUMPNTS）
            fldIndex = pFeatureBuffer.Fields.FindField("NUMPNTS")
            If mstrPOLField(5, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = CLng(mstrPOLField(5, lngCIndex))
            Else
                pFeatureBuffer.Value(fldIndex) = System.DBNull.Value
            End If
            '値の設定（キーフィールド）
            fldIndex = pFeatureBuffer.Fields.FindField("KEYFLD")
            If mstrPOLField(6, lngCIndex) <> "" Then
                pFeatureBuffer.Value(fldIndex) = mstrPOLField(6, lngCIndex)
            Else
                pFeatureBuffer.Value(fldIndex) = ""
            End If

            pFeatureBuffer.Shape = pointColFeature
            pTopologicalOp2 = pFeatureBuffer.Shape
            ' Simplified before insertion, as in PolygonFeature_POL.
            pTopologicalOp2.Simplify()
            lngSts = pFeatureCur.InsertFeature(pFeatureBuffer)
        Next lngCIndex

    End Sub



    '--------------------------------------
    'ラインフィーチャー作成
    '--------------------------------------
    Public Sub LineFeature_POL(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        '-----------------------------------------------
        'ラインフィーチャーの作成
        Dim pFeatureBuffer As IFeatureBuffer
        ' Writes each polygon's boundary as separate two-point lines between consecutive found
        ' vertices. Example: vertices A, B, C, D give lines A-B, B-C, C-D; no line is added from D
        ' back to A here.
        Dim pSegAry() As ISegmentCollection
        Dim pointColFeature As IPointCollection
        Dim pPntAry() As IPoint
        Dim pTopologicalOp2 As ITopologicalOperator2
        Dim m_Start_Y As Double
        Dim m_Start_X As Double
        Dim lngCIndex As Integer = 0
        Dim pPoint As IPoint
        Dim ln As Integer = 0
        Dim lngPntCnt2 As Integer = 0
        Dim lngSts As Integer = 0
        Dim strFieldVal As String
        Dim strshubetu As String = ""
        Dim m_S_Field_Val As String = ""
        ' 0 means the next found point of a record becomes the start point; 1 means a start is
        ' already held and the next found point completes the first line.
        Dim m_GetPolFlg As Integer = 0

        '-----------------------------------------------
        'ラインの作成と属性の作成
        '-----------------------------------------------
        ReDim pPntAry(1)
        ' pSegAry is sized but never filled; only pPntAry's two points are used to build each
        ' line.
        ReDim pSegAry(5)
        Dim lngPntCount As Integer
        Dim lngPntNCount As Integer
        Dim lngReginCnt As Integer
        '-----------------------------------------------
        'ポイント配列の作成
        '-----------------------------------------------
        pPntAry(0) = New PointClass
        pPntAry(1) = New PointClass
        '-----------------------------------------------
        'フィーチャーバッファ生成()
        '-----------------------------------------------
        pFeatureBuffer = pFeatureClass.CreateFeatureBuffer

        '-----------------------------------------------
        'ポリゴンデータを取得する
        '-----------------------------------------------
        For lngCIndex = 0 To mlngRecCount - 1
            ' Runs NUMPNTS + 1 times; the extra pass hits the check below that clears lngPntCount
            ' for the next record.
            For ln = 0 To CInt(mstrPOLField(5, lngCIndex))
                ' lngPntCount counts the found points of this record; once it reaches NUMPNTS the
                ' loop is forced to its last value and ends.
                If lngPntCount > CInt(mstrPOLField(5, lngCIndex)) - 1 Then
                    lngPntCount = 0
                    ln = CInt(mstrPOLField(5, lngCIndex))
                Else
                    'ポイント名称を取得する
                    strFieldVal = mstrPOLNField(0, lngPntNCount)
                    '処理ポイント情報を取得
                    pPoint = gPNTField.Item(strFieldVal)
                    ' lngPntCount and lngPntNCount advance only on a found point; lngPntNCount is
                    ' not reset per record, so it walks the vertex lines in file order across all
                    ' records.
                    If Not pPoint Is Nothing Then
                        lngPntCount = lngPntCount + 1
                        lngPntNCount = lngPntNCount + 1
                        If lngPntCount <= CInt(mstrPOLField(5, lngCIndex)) Then
                            ' The first two found points of a record go through the flag
                            ' handshake: point one only records start coordinates, name and type;
                            ' point two completes the first line.
                            If ln < 2 Then
                                If m_GetPolFlg = 0 Then
                                    pPntAry(0).PutCoords(pPoint.Y, pPoint.X)
                                    strshubetu = mstrPOLNField(1, lngPntNCount - 1)
                                    m_S_Field_Val = strFieldVal
                                    m_GetPolFlg = 1
                                Else
                                    pPntAry(1).PutCoords(pPoint.Y, pPoint.X)
                                    strFieldVal = strFieldVal
                                    m_GetPolFlg = 0
                                End If
                            Else
                                ' From the third point on, the previous end point (saved after the
                                ' last insert) becomes this line's start.
                                pPntAry(0).PutCoords(m_Start_Y, m_Start_X)
                                pPntAry(1).PutCoords(pPoint.Y, pPoint.X)
                            End If
                            ' A new PointClass is empty until PutCoords, so after the first found
                            ' point slot 1 is still empty and no line is made yet.
                            If Not pPntAry(0).IsEmpty And Not pPntAry(1).IsEmpty Then
                                '-----------------------------------------------
                                'ラインの作成
                                '-----------------------------------------------
                                pointColFeature = New PolylineClass
                                pointColFeature.AddPoint(pPntAry(0))
                                pointColFeature.AddPoint(pPntAry(1))
                                pFeatureBuffer.Shape = pointColFeature
                                ' ENDPNT is the name of the point just found; STARTPNT comes from
                                ' m_S_Field_Val, the previous point.
                                strFieldVal = mstrPOLNField(0, lngPntNCount - 1)
                                'フィールド番号格納
                                Dim fldIndex As Integer
                                fldIndex = pFeatureBuffer.Fields.FindField("STARTPNT")
                                'フィールド情報を取得
                                If m_S_Field_Val <> "" Then
                                    pFeatureBuffer.Value(fldIndex) = m_S_Field_Val
                                Else
                                    pFeatureBuffer.Value(fldIndex) = ""
                                End If
                                '終点の時の作業
                                fldIndex = pFeatureBuffer.Fields.FindField("ENDPNT")
                                'フィールド情報を取得
                                If strFieldVal <> "" Then
                                    pFeatureBuffer.Value(fldIndex) = strFieldVal
                                Else
                                    pFeatureBuffer.Value(fldIndex) = ""
                                End If

                                '値の設定（境界種別）
                                fldIndex = pFeatureBuffer.Fields.FindField("SHUBETSU")
                                If strshubetu <> "" Then
                                    ' SHUBETSU is the type stored on the start point's line, so
                                    ' each segment takes the type of the vertex it begins at.
                                    pFeatureBuffer.Value(fldIndex) = CInt(strshubetu)
                                Else
                                    pFeatureBuffer.Value(fldIndex) = 0
                                End If

                                '値の設定（キーフィールド）
                                fldIndex = pFeatureBuffer.Fields.FindField("KEYFLD")
                                '値の設定
                                If mstrPOLField(6, lngCIndex) <> "" Then
                                    pFeatureBuffer.Value(fldIndex) = mstrPOLField(6, lngCIndex)
                                Else
                                    pFeatureBuffer.Value(fldIndex) = ""
                                End If
                                'ソートID
                                fldIndex = pFeatureBuffer.Fields.FindField("SORTID")
                                'フィールド情報を取得
                                pFeatureBuffer.Value(fldIndex) = lngReginCnt

                                pFeatureBuffer.Shape = pointColFeature
                                pTopologicalOp2 = pFeatureBuffer.Shape
                                pTopologicalOp2.Simplify()
                                lngSts = pFeatureCur.InsertFeature(pFeatureBuffer)
                                lngReginCnt = lngReginCnt + 1

                                ' The current point becomes the next line's start, with its name
                                ' and type; slot 0 is then emptied.
                                m_Start_Y = pPoint.Y
                                m_Start_X = pPoint.X
                                m_S_Field_Val = strFieldVal
                                strshubetu = mstrPOLNField(1, lngPntNCount - 1)
                                'ポイント情報初期化
                                pPntAry(0) = New PointClass
                            End If
                        End If
                    End If
                End If
            Next ln

            ' Resets per-record state so the next record starts again with the two-point
            ' handshake; lngPntNCount and lngReginCnt carry on.
            lngPntCount = 0
            ln = 0
            lngPntCnt2 = 0
            lngSts = 0
            m_GetPolFlg = 0
            pPntAry(0) = New PointClass
            pPntAry(1) = New PointClass
        Next lngCIndex


    End Sub
    '--------------------------------------
    'データベースフィールドのセット（図郭権利一覧表作成用)
    '--------------------------------------
    Public Sub dBASE_POL2(ByVal pTable As ITable, ByVal pCursor As ICursor)

        ' Writes one table row per vertex of each polygon: the vertex name, the owning polygon's
        ' key and a running SORTID. It relies on each polygon's NUMPNTS matching the number of
        ' vertex lines that follow it.
        Dim lngCIndex As Integer = 0
        Dim lngCIndex2 As Integer = 0
        Dim lngCIndex3 As Integer = 0
        Dim lngS As Integer = 0
        '-----------------------------------------------
        'テーブル情報格納用変数などのバッファを生成
        '-----------------------------------------------
        Dim pRowBuffer As IRowBuffer = pTable.CreateRowBuffer

        '-----------------------------------------------
        'データレコード数分に対しテーブルへのフィールドセット
        '-----------------------------------------------
        For lngCIndex = 0 To mlngRecCount - 1
            ' Consumes exactly NUMPNTS vertex lines per record. Example: records with NUMPNTS 3
            ' and 2 produce rows with SORTID 0 to 4, the first three carrying the first record's
            ' key.
            For lngCIndex2 = 0 To CInt(mstrPOLField(5, lngCIndex)) - 1
                '値の設定
                Dim fldIndex As Integer
                fldIndex = pRowBuffer.Fields.FindField("PNTNAME")
                ' Names are taken by the running index lngCIndex3, not by the stored row-2 key, so
                ' the rows stay aligned only while the counts match the file order.
                If mstrPOLNField(0, lngCIndex3) <> "" Then
                    pRowBuffer.Value(fldIndex) = mstrPOLNField(0, lngCIndex3)
                Else
                    pRowBuffer.Value(fldIndex) = ""
                End If
                '値の設定
                fldIndex = pRowBuffer.Fields.FindField("KEYFLD")
                If mstrPOLField(6, lngCIndex) <> "" Then
                    pRowBuffer.Value(fldIndex) = mstrPOLField(6, lngCIndex)
                Else
                    pRowBuffer.Value(fldIndex) = ""
                End If
                'ソートID
                fldIndex = pRowBuffer.Fields.FindField("SORTID")
                'フィールド情報を取得
                pRowBuffer.Value(fldIndex) = lngCIndex3
                'レコードの生成
                lngS = pCursor.InsertRow(pRowBuffer)
                ' lngCIndex3 serves both as the index into mstrPOLNField and as the written
                ' SORTID.
                lngCIndex3 = lngCIndex3 + 1
            Next lngCIndex2
        Next lngCIndex
        '-----------------------------------------------

    End Sub

End Module
