' Loads comma-separated .TCP point records into module-level arrays and turns them into Z-aware
' point features. GetTCPDataFromTxtFile must run first, because it fills mstrTCPField and
' mlngRecCount, which both insert routines read. SetFields_TCP defines the ten attribute fields
' whose names the insert routines look up by name, so the target feature class should be built
' with it. The two insert routines differ in how empty cells are written: one stores nulls, while
' the other stores zeros and also rewrites empty coordinate cells in the shared array.
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Public Module mdlTcp
    ''' <summary>
    ''' Indexed (column, record), where columns 0 to 9 are the ten file values in file order.
    ''' Records sit in the last dimension because ReDim Preserve can only grow that dimension.
    ''' </summary>
    Private mstrTCPField(9, 0) As String                    'TCPField(項目) (データ)
    ''' <summary>
    ''' Total records loaded by the last GetTCPDataFromTxtFile call across all its files. The insert
    ''' loops run from 0 to this value minus 1.
    ''' </summary>
    Private mlngRecCount As Integer                         'レコード数

    '------------------------------------------------------------------------------------------------------------------
    '       処理名 : TcpファイルのデータセットをStringに代入
    '     機能説明 : TcpファイルをStringに代入する('txt'で指定されたファイル)。
    '
    '       引数 : inputFolder - フォルダのパス
    '　　　　　　 AreaName - ファイル名称一覧
    '     戻り値 : 処理成功(True)/処理失敗(False)
    '     備考　 :
    '------------------------------------------------------------------------------------------------------------------
    Public Function GetTCPDataFromTxtFile(ByVal inputFolder As String, ByVal AreaName() As String) As Boolean
        ' Names with no matching .TCP file in inputFolder are skipped silently. The function
        ' returns False when no file yields a record, for example when every name is missing or
        ' every file is empty.
        Dim objStreamReader As StreamReader = Nothing           'テキストファイル読み込み用ストリームリーダ
        Dim strFilePath As String = ""                          'ファイルパス
        Dim strReadLine As String = ""                          'データセットを格納する変数(レコード内容をカンマ区切りで持つ)
        Dim strFieldData() As String                            '区切られたデータセットを１つ１つ格納する
        Dim lngErrorRowCount As Integer                         'エラーレコード数
        Dim iCnt As Integer
        mlngRecCount = 0                                        'レコード数
        Try
            Dim lngCnt As Integer = 0
            For lngCnt = 0 To UBound(AreaName)
                strFilePath = inputFolder & "\" & AreaName(lngCnt) & ".TCP"
                ' Dir returns an empty string when nothing matches the path.
                If Dir(strFilePath) <> "" Then
                    'Shift JISで読み込み
                    objStreamReader = New StreamReader(strFilePath, System.Text.Encoding.GetEncoding("shift_jis"))

                    lngErrorRowCount = 0                        'エラーレコード数
                    ' This variable has no initializer, and a VB block variable keeps its value
                    ' between passes of the enclosing loop, so each file's records are appended
                    ' after the previous file's. With files of 3 and 4 lines, records 0-2 come
                    ' from the first file and 3-6 from the second, and mlngRecCount ends at 7.
                    Dim lngRecNo As Integer                     'レコード
                    iCnt = 0                                    '項目

                    '=======================================================
                    '1レコードずつ読み込む
                    '=======================================================
                    Do While Not objStreamReader.EndOfStream
                        strReadLine = objStreamReader.ReadLine()                    '読み込み
                        ' Only the first ten values are read and any extras are ignored. A line
                        ' with fewer than ten values, including a blank line, raises an index
                        ' error that stops all remaining files.
                        strFieldData = Split(strReadLine, ",")                      'データセット カンマ区切り
                        For iCnt = 0 To 9                                           '項目数分ループ
                            ' The array grows by one record before the first value is stored;
                            ' repeating the ReDim for later columns leaves the size unchanged.
                            ReDim Preserve mstrTCPField(9, lngRecNo)                '配列サイズを変更
                            mstrTCPField(iCnt, lngRecNo) = strFieldData(iCnt)       'カンマ区切りの要素データを一つずつ代入
                        Next
                        lngRecNo = lngRecNo + 1                                     'レコード加算
                        lngErrorRowCount = lngErrorRowCount + 1                     '行の加算
                    Loop
                    mlngRecCount = lngRecNo                                     'レコード数
                    objStreamReader.Close()
                    objStreamReader.Dispose()
                    objStreamReader = Nothing
                End If
            Next

        Catch ex As Exception
            ' The message carries the file path, that count and the raw failing line. The original
            ' exception survives only as its message text.
            Throw New Exception("エラー：" & strFilePath & " (" & lngErrorRowCount.ToString & "行)" & vbNewLine & """" & strReadLine & """" & vbNewLine & ex.Message)
        Finally
            If Not objStreamReader Is Nothing Then
                objStreamReader.Close()
                objStreamReader.Dispose()
                objStreamReader = Nothing
            End If
        End Try
        If mlngRecCount < 1 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Adds the ten fields in file-column order. PointFeature_TCP_GDB and PointFeature_TCP look
    ''' them up by these exact names, so any rename must be matched there. X, Y and Z hold up to 10
    ''' digits, 3 of them after the point.
    ''' </summary>
    Public Sub SetFields_TCP(ByVal pFieldsEdit As IFieldsEdit)
        'ZUKONTEN:図根点名称
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 30
            .Name = "ZUKONTEN"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        '-------------------------------------------------------
        'X:Ｘ座標（※１）
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "X"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        '-------------------------------------------------------
        'Y:Ｙ座標（※１）
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "Y"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        '-------------------------------------------------------
        'Z:標高（※１）
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 3
            .Name = "Z"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        '-------------------------------------------------------
        'SHUBETSU:図根点種別
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            ' The integer fields follow their precision: SHUBETSU and ZAISHITSUK allow 2 digits,
            ' while TOUKYUJISU, HYOUSHIKIK and SOKUTEIHOU allow 1.
            .Precision = 2
            .Name = "SHUBETSU"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        '-------------------------------------------------------
        'TOUKYUJISU:等級(主に一級と二級)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "TOUKYUJISU"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        '-------------------------------------------------------
        'HYOUSHIKIK:標識(更新で参照する)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "HYOUSHIKIK"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        '-------------------------------------------------------
        'ZAISHITSUK:材質区分
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 2
            .Name = "ZAISHITSUK"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        '-------------------------------------------------------
        'SOKURYOUYM:測量年月
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            ' SOKURYOUYM is stored as text, so the file's value is kept as written.
            .Length = 20
            .Name = "SOKURYOUYM"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        '-------------------------------------------------------
        'SOKUTEIHOU:測定法
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "SOKUTEIHOU"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
    End Sub

    ''' <summary>
    ''' Inserts one feature per loaded record through the caller's insert cursor; the caller owns
    ''' that cursor and any flush. Empty numeric cells become null attributes while the geometry
    ''' falls back to 0, so a record with no X yields a point at X 0 but a null X field.
    ''' </summary>
    Public Sub PointFeature_TCP_GDB(ByVal pFeatureClass As IFeatureClass, pFeatureCur As IFeatureCursor)
        Dim objPoint() As IPoint
        Dim pFeatureBuffer As IFeatureBuffer, intPosition As Integer, lngObjectID As Integer
        Dim i As Integer
        ' One buffer is reused for every record. Every field is assigned on each pass, so no value
        ' carries over from one record to the next.
        pFeatureBuffer = pFeatureClass.CreateFeatureBuffer()

        Dim zAware As IZAware
        For i = 0 To mlngRecCount - 1
            ReDim Preserve objPoint(i)
            objPoint(i) = New Point()
            '読み取った座標をObjPointに代入# 座標はGM2TCPに依存する
            objPoint(i).PutCoords(If(mstrTCPField(2, i) <> "", CDbl(mstrTCPField(2, i)), 0.0), If(mstrTCPField(1, i) <> "", CDbl(mstrTCPField(1, i)), 0.0)) '座標値
            zAware = objPoint(i)
            ' The point is made Z-aware so the elevation set next becomes part of the shape. An
            ' empty elevation becomes 0.
            zAware.ZAware = True
            If mstrTCPField(3, i) <> "" Then objPoint(i).Z = mstrTCPField(3, i) Else objPoint(i).Z = 0 '標高値


            pFeatureBuffer.Shape = objPoint(i) '図形のセット
            'TCPのデータセットをフィーチャクラスに代入
            intPosition = pFeatureBuffer.Fields.FindField("ZUKONTEN") '図根点名称
            If mstrTCPField(0, i) <> "" Then pFeatureBuffer.Value(intPosition) = mstrTCPField(0, i) Else pFeatureBuffer.Value(intPosition) = ""

            intPosition = pFeatureBuffer.Fields.FindField("X") 'Ｘ座標（※１）
            If mstrTCPField(2, i) <> "" Then pFeatureBuffer.Value(intPosition) = CDbl(mstrTCPField(2, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("Y") 'Ｙ座標（※１）
            If mstrTCPField(1, i) <> "" Then pFeatureBuffer.Value(intPosition) = CDbl(mstrTCPField(1, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("Z") '標高（※１）
            If mstrTCPField(3, i) <> "" Then pFeatureBuffer.Value(intPosition) = CDbl(mstrTCPField(3, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("SHUBETSU") '図根点種別
            ' CInt rounds a fractional value to the nearest integer, with halves going to even, so
            ' "2.5" gives 2.
            If mstrTCPField(4, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(4, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("TOUKYUJISU") '等級(主に一級と二級)
            If mstrTCPField(5, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(5, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("HYOUSHIKIK") '標識(更新で参照する)
            If mstrTCPField(6, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(6, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("ZAISHITSUK") '材質区分
            If mstrTCPField(7, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(7, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value

            intPosition = pFeatureBuffer.Fields.FindField("SOKURYOUYM") '測量年月
            If mstrTCPField(8, i) <> "" Then pFeatureBuffer.Value(intPosition) = mstrTCPField(8, i) Else pFeatureBuffer.Value(intPosition) = ""

            intPosition = pFeatureBuffer.Fields.FindField("SOKUTEIHOU") '測定法
            If mstrTCPField(9, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(9, i)) Else pFeatureBuffer.Value(intPosition) = System.DBNull.Value


            ' The returned ObjectID is not used afterwards.
            lngObjectID = pFeatureCur.InsertFeature(pFeatureBuffer)

        Next i
    End Sub

    ''' <summary>
    ''' Uses the same column mapping as PointFeature_TCP_GDB, but empty numeric cells are written as
    ''' 0 instead of null.
    ''' </summary>
    Public Sub PointFeature_TCP(ByVal pFeatureClass As IFeatureClass, pFeatureCur As IFeatureCursor)
        Dim objPoint() As IPoint
        Dim pFeatureBuffer As IFeatureBuffer, intPosition As Integer, lngObjectID As Integer
        Dim i As Integer
        pFeatureBuffer = pFeatureClass.CreateFeatureBuffer()

        Dim zAware As IZAware
        For i = 0 To mlngRecCount - 1
            ReDim Preserve objPoint(i)
            objPoint(i) = New Point()
            '読み取った座標をObjPointに代入# 座標はGM2TCPに依存する
            If mstrTCPField(2, i) = "" Then mstrTCPField(2, i) = "0"
            If mstrTCPField(1, i) = "" Then mstrTCPField(1, i) = "0"
            objPoint(i).PutCoords(CDbl(mstrTCPField(2, i)), CDbl(mstrTCPField(1, i))) '座標値
            zAware = objPoint(i)
            zAware.ZAware = True
            If mstrTCPField(3, i) <> "" Then objPoint(i).Z = mstrTCPField(3, i) Else objPoint(i).Z = 0 '標高値


            pFeatureBuffer.Shape = objPoint(i) '図形のセット
            'TCPのデータセットをフィーチャクラスに代入
            intPosition = pFeatureBuffer.Fields.FindField("ZUKONTEN") '図根点名称
            If mstrTCPField(0, i) <> "" Then pFeatureBuffer.Value(intPosition) = mstrTCPField(0, i) Else pFeatureBuffer.Value(intPosition) = ""

            intPosition = pFeatureBuffer.Fields.FindField("X") 'Ｘ座標（※１）
            If mstrTCPField(2, i) <> "" Then pFeatureBuffer.Value(intPosition) = CDbl(mstrTCPField(2, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("Y") 'Ｙ座標（※１）
            If mstrTCPField(1, i) <> "" Then pFeatureBuffer.Value(intPosition) = CDbl(mstrTCPField(1, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("Z") '標高（※１）
            If mstrTCPField(3, i) <> "" Then pFeatureBuffer.Value(intPosition) = CDbl(mstrTCPField(3, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("SHUBETSU") '図根点種別
            If mstrTCPField(4, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(4, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("TOUKYUJISU") '等級(主に一級と二級)
            If mstrTCPField(5, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(5, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("HYOUSHIKIK") '標識(更新で参照する)
            If mstrTCPField(6, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(6, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("ZAISHITSUK") '材質区分
            If mstrTCPField(7, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(7, i)) Else pFeatureBuffer.Value(intPosition) = 0

            intPosition = pFeatureBuffer.Fields.FindField("SOKURYOUYM") '測量年月
            ' Empty text cells are written as an empty string in both routines.
            If mstrTCPField(8, i) <> "" Then pFeatureBuffer.Value(intPosition) = mstrTCPField(8, i) Else pFeatureBuffer.Value(intPosition) = ""

            intPosition = pFeatureBuffer.Fields.FindField("SOKUTEIHOU") '測定法
            If mstrTCPField(9, i) <> "" Then pFeatureBuffer.Value(intPosition) = CInt(mstrTCPField(9, i)) Else pFeatureBuffer.Value(intPosition) = 0


            lngObjectID = pFeatureCur.InsertFeature(pFeatureBuffer)

        Next i
    End Sub
End Module
