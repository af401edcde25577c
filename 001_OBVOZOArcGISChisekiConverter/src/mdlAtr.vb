' Reads comma-separated .ATR text files, one per area name, from a folder into module-level string
' arrays, then writes them as rows of two tables whose fields it also defines. Each line with
' three or more fields becomes an attribute record of up to 21 values plus a built key, and each
' shorter line becomes a map-number row tied to the key of the record read just before it.
' GetATRDataFromTxtFile must run first, because the writer methods only walk the counts and arrays
' it fills. The SetFields methods create the field names those writers look up. The plain writers
' put 0 into empty numeric columns, while the _GDB writers put DBNull into most of them.
Imports ESRI.ArcGIS.esriSystem
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports System.IO

''' <summary>
''' All loaded data lives in module-level fields, so one load is shared by every writer call that
''' follows, and a second GetATRDataFromTxtFile call replaces it.
''' </summary>
Public Module mdlAtr

    ' ATR出力ファイル情報　配列変数
    Private mlngRecCount As Integer         ' レコード数
    ''' <summary>
    ''' Number of map-number lines (one or two fields) across all files. It sizes the second
    ''' dimension of mstrATRNField and bounds the ATR2 writers' loops, just as mlngRecCount does for
    ''' attribute records and mstrATRField.
    ''' </summary>
    Private mlngMAPRec As Integer
    ''' <summary>
    ''' Rows 0-20 hold a record's columns as raw text in file order, matching OCODE through NUMMAPS,
    ''' and row 21 holds the KEYFLD value; the second index is the record number. The initial
    ''' one-column size is replaced by ReDim on each load.
    ''' </summary>
    Private mstrATRField(21, 0) As String   ' ATR
    ''' <summary>
    ''' Row 0 is the map number and row 1 the key of the attribute record it belongs to, one column
    ''' per map-number line.
    ''' </summary>
    Private mstrATRNField(1, 0) As String   ' MAPNO-KEYFLD

    ''' <summary>
    ''' テキストファイルの読み込み
    ''' </summary>
    ''' <param name="inputFolder"></param>
    ''' <param name="AreaName"></param>
    ''' <remarks></remarks>
    Public Sub GetATRDataFromTxtFile(ByVal inputFolder As String, ByVal AreaName() As String)
        ' Makes two passes over the same files: the first only counts lines to size the arrays,
        ' and the second fills them. An area name whose .ATR file is absent is skipped in both
        ' passes, but the area index used in keys still counts it, so the third name always gets
        ' prefix "2_". Files are decoded as Shift_JIS.
        Dim pPath As String
        Dim stLine As String
        Dim sr As StreamReader = Nothing
        Dim stDelimiter As String
        Dim i, j, iii As Integer
        Dim ArrayValue() As String
        Dim lngTmpCount As Integer
        Dim iRec As Integer

        pPath = ""
        stLine = ""

        ' Both counters are reset so that a repeated load starts from zero; lngTmpCount, the count
        ' of all lines, starts at zero as a fresh local.
        mlngRecCount = 0    ' 初期化
        mlngMAPRec = 0
        For iii = 0 To UBound(AreaName)
            '存在するファイルなら
            pPath = inputFolder & "\" & AreaName(iii) & ".ATR"
            ' Dir returns an empty string when no file matches the path, which is how a missing
            ' area file is detected.
            If Dir(pPath) <> "" Then
                ' インプットStreamReaderオブジェクト変数の生成
                sr = New StreamReader(pPath, System.Text.Encoding.GetEncoding("shift_jis"))
            Else
                GoTo NEXT_STEP
            End If

            Do While sr.EndOfStream = False
                stLine = sr.ReadLine()               ' ファイルの 1 行をコレクションに代入

                ' Trailing commas are removed before splitting, so a line such as "5,," splits
                ' into one field instead of three. That field count decides a line's kind below:
                ' "5,," counts as a map-number line, not a record.
                stLine = stLine.TrimEnd(","c)        ' 空のフィールドが無いようにする。
                ' デリミタで分割
                stDelimiter = ","
                ' Split does no quote handling, so a comma inside a value starts a new field and
                ' shifts every later column.
                ArrayValue = Split(stLine, stDelimiter)

                ' A UBound above 1 means at least three fields, so the line is an attribute
                ' record. Lines of one or two fields are map-number lines, and so is an empty
                ' line, since Split returns one empty element for it.
                If UBound(ArrayValue) > 1 Then mlngRecCount += 1

                ' Counts every line of both kinds across all files; the map-row count is derived
                ' from it after the loop.
                lngTmpCount += 1
            Loop
            sr.Close()
            sr.Dispose()
            sr = Nothing
' Missing files jump here, skipping both the read loop and the close.
NEXT_STEP:
        Next iii
        ' Map-number rows are the lines that were not records. For example, 10 lines of which 7
        ' are records give 3 map rows.
        mlngMAPRec = lngTmpCount - mlngRecCount

        ' Only the second pass is inside Try, so only its errors are rewrapped with the file name
        ' and line.
        Try
            ' With a count of zero, the upper bound becomes -1, which gives an empty dimension,
            ' and the matching writer loop then runs no times.
            ReDim mstrATRNField(1, mlngMAPRec - 1)
            ReDim mstrATRField(21, mlngRecCount - 1)

            ' メインループ(レコード数分)
            lngTmpCount = 0
            ' iRec indexes mstrATRField, and the reused lngTmpCount now indexes mstrATRNField.
            ' Neither restarts per file, so rows from all areas end up in one pair of arrays in
            ' reading order.
            iRec = 0
            iii = 0
            For iii = 0 To UBound(AreaName)
                pPath = inputFolder & "\" & AreaName(iii) & ".ATR"
                '存在するファイルなら
                If Dir(pPath) <> "" Then
                    ' インプットStreamReaderオブジェクト変数の生成
                    sr = New StreamReader(pPath, System.Text.Encoding.GetEncoding("shift_jis"))
                Else
                    GoTo NEXT_STEP_2
                End If
                ' i counts lines within the current file for the error message and restarts at
                ' each file.
                i = 0
                j = 0

                Do While sr.EndOfStream = False
                    stLine = sr.ReadLine()               ' ファイルの 1 行をコレクションに代入

                    stLine = stLine.TrimEnd(","c)        ' 空のフィールドが無いようにする。
                    ' デリミタで分割
                    stDelimiter = ","
                    ArrayValue = Split(stLine, stDelimiter)

                    ' This is the same test as the first pass, which keeps the rows written here
                    ' within the sizes counted there. The key joins fields 0, 1 and 4 (OCODE,
                    ' KCODE, CHIBAN) with no separator, so a record line needs at least five
                    ' fields. From the second area, fields "12", "3" and "45-1" give "1_12345-1";
                    ' from the first area they give "12345-1".
                    If UBound(ArrayValue) > 1 Then
                        ' MAPNO以降の項目を取得
                        For j = 0 To UBound(ArrayValue)
                            ' The key built next goes into KEYFLD's row 21, also when trailing
                            ' empty fields were trimmed. A line with more than 21 fields throws
                            ' IndexOutOfRange, which the Catch reports with the file and line.
                            mstrATRField(j, iRec) = ArrayValue(j)
                        Next j
                        'KeyField 作成
                        mstrATRField(21, iRec) = ArrayValue(0) & ArrayValue(1) & ArrayValue(4)
                        ' AreaNo.Add
                        mstrATRField(21, iRec) = IIf(iii > 0, iii.ToString & "_" & mstrATRField(21, iRec), mstrATRField(21, iRec))
                        ' iRec advances only after the key is stored, so iRec - 1 points at the
                        ' latest record for the map lines that follow it.
                        iRec += 1
                    Else
                        ' A map-number line takes the key of the record just before it, even one
                        ' from an earlier file, so a map line must come after at least one record
                        ' line in the load. With none before it, iRec - 1 is -1 and the index
                        ' fails.
                        mstrATRNField(0, lngTmpCount) = ArrayValue(0)
                        mstrATRNField(1, lngTmpCount) = mstrATRField(21, iRec - 1)
                        lngTmpCount += 1
                    End If
                    j = 0
                    ' i is incremented only after a line is handled, so in the error message it is
                    ' the zero-based index of the failing line within its file.
                    i += 1
                Loop
                sr.Close()
                sr.Dispose()
                sr = Nothing
NEXT_STEP_2:
            Next iii
        Catch ex As Exception
            ' pPath, i and stLine still hold the file, line index and text being handled when the
            ' exception arose; stLine is shown with trailing commas already trimmed. The caller
            ' receives a new Exception whose message ends with the original message.
            Dim msg As String = "エラー：" & pPath & " (" & i.ToString & "行)" & vbCrLf
            msg = msg & """" & stLine & """"
            Throw New Exception(msg & vbCrLf & ex.Message)
        Finally
            ' Closes the reader left open when the loop failed mid-file; after a normal run, it is
            ' already Nothing.
            If Not sr Is Nothing Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try

    End Sub

    ''' <summary>
    ''' フィールドの定義 ATR
    ''' </summary>
    ''' <param name="pFieldsEdit"></param>
    ''' <remarks></remarks>
    Public Sub SetFields_ATR(ByVal pFieldsEdit As IFieldsEdit)
        ' Appends OBJECTID and then 22 fields in the same order as rows 0-21 of mstrATRField, so
        ' field k+1 matches row k. The writers look fields up by name, so a field renamed here
        ' must be renamed in dBASE_ATR and dBASE_ATR_GDB as well. Integer fields get a Precision
        ' and string fields a Length, giving the widths noted beside each.
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        ' OBJECTID
        pField = New Field
        ' The same Field object is set up through IFieldEdit and then added through its IField
        ' reference.
        pFieldEdit = pField
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        ' The OID field is filled by the table itself, and none of the writers assign it.
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.AddField(pField)
        ' OCODE ('DBF(5:0)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 5
            .Name = "OCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' KCODE
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 5
            .Name = "KCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' ONAME('CHARACTER(20)) 
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "ONAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' KNAME('CHARACTER(20))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "KNAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' CHIBAN('CHARACTER(20))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "CHIBAN"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' SEIDO('N(1:0)  ※ N(2:0)だと0落ちするため
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "SEIDO"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' ZUKAISUCHI
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "ZUKAISUCHI"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' CONDITION
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "CONDITION"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' CHOUSAYM('CHARACTER(20))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "CHOUSAYM"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' SOKUZUYM('CHARACTER(20))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "SOKUZUYM"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' CHIMOKU
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 2
            .Name = "CHIMOKU"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' CHISEKI('N(10:2)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            ' CHISEKI is the only Double field, with two decimal places, for fractional values.
            .Scale = 2
            .Name = "CHISEKI"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)
        ' SHOYUCODE('CHARACTER(20))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "SHOYUCODE"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' SHOYUKANA('CHARACTER(50))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 50
            .Name = "SHOYUKANA"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' SHOYUSHA('CHARACTER(50))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 50
            .Name = "SHOYUSHA"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' ZIP('CHARACTER(20))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "ZIP"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' ADDRESS('CHARACTER(80))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 80
            .Name = "ADDRESS"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' KYOUYUSHA('N(1:0)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "KYOUYUSHA"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' LANDUSE('N(2:0)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 2
            .Name = "LANDUSE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' SHOYUFORM('N(1:0)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "SHOYUFORM"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' NUMMAPS('N(1:0)
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "NUMMAPS"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)
        ' KEYFLD('CHARACTER(30))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 30
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

    End Sub

    ''' <summary>
    ''' フィールドの定義 ATR2
    ''' </summary>
    ''' <param name="pFieldsEdit"></param>
    ''' <remarks></remarks>
    Public Sub SetFields_ATR2(ByVal pFieldsEdit As IFieldsEdit)
        ' Defines OBJECTID plus the two columns of mstrATRNField. KEYFLD here carries the same key
        ' text as KEYFLD in the ATR table, which links each map row to its record.
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit
        ' OBJECTID
        pField = New Field
        pFieldEdit = pField
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.AddField(pField)
        ' MAPNO ('CHARACTER(20)) 
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "MAPNO"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
        ' KEYFLD('CHARACTER(30))
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 30
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

    End Sub

    ''' <summary>
    ''' レコードの編集
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="pCursor"></param>
    ''' <remarks></remarks>
    Public Sub dBASE_ATR(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Inserts one row per loaded record through the given cursor. It requires that
        ' GetATRDataFromTxtFile has run and that pTable has the field names from SetFields_ATR;
        ' FindField returns -1 for a missing name. An empty numeric column is written as 0 and an
        ' empty string column as an empty string. Non-numeric text in a numeric column makes the
        ' conversion throw, which is not caught here and stops the remaining inserts.
        Dim pRowBuffer As IRowBuffer
        Dim index As Integer
        Dim value As Integer
        Dim lngArrayCount As Integer

        ' One row buffer serves every insert; each iteration assigns every field, so no value
        ' carries over from the previous record.
        pRowBuffer = pTable.CreateRowBuffer

        ' レコードの編集(フィールドはMDBとは異なり全部定義されているため
        ' イメージ的にはUPDATEと同様と思われるハズ・・・)
        For lngArrayCount = 0 To mlngRecCount - 1

            index = pRowBuffer.Fields.FindField("OCODE")
            If mstrATRField(0, lngArrayCount) <> "" Then
                ' CLng converts the text to a number, so "012" is stored as 12 and the leading
                ' zero is lost.
                pRowBuffer.Value(index) = CLng(mstrATRField(0, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CLng(0)
            End If

            index = pRowBuffer.Fields.FindField("KCODE")
            If mstrATRField(1, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CLng(mstrATRField(1, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CLng(0)
            End If

            index = pRowBuffer.Fields.FindField("ONAME")
            If mstrATRField(2, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(2, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("KNAME")
            If mstrATRField(3, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(3, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("CHIBAN")
            If mstrATRField(4, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(4, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SEIDO")
            If mstrATRField(5, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(5, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("ZUKAISUCHI")
            If mstrATRField(6, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(6, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("CONDITION")
            If mstrATRField(7, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(7, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("CHOUSAYM")
            If mstrATRField(8, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(8, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SOKUZUYM")
            If mstrATRField(9, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(9, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("CHIMOKU")
            If mstrATRField(10, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(10, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("CHISEKI")
            If mstrATRField(11, lngArrayCount) <> "" Then
                ' CHISEKI is the only column converted with CDbl, which keeps fractional values;
                ' the other numeric columns go through CInt or CLng.
                pRowBuffer.Value(index) = CDbl(mstrATRField(11, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CDbl(0)
            End If

            index = pRowBuffer.Fields.FindField("SHOYUCODE")
            If mstrATRField(12, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(12, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SHOYUKANA")
            If mstrATRField(13, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(13, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SHOYUSHA")
            If mstrATRField(14, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(14, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("ZIP")
            If mstrATRField(15, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(15, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("ADDRESS")
            If mstrATRField(16, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(16, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("KYOUYUSHA")
            If mstrATRField(17, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(17, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("LANDUSE")
            If mstrATRField(18, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(18, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("SHOYUFORM")
            If mstrATRField(19, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(19, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("NUMMAPS")
            If mstrATRField(20, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(20, lngArrayCount))
            Else
                pRowBuffer.Value(index) = CInt(0)
            End If

            'KeyField
            index = pRowBuffer.Fields.FindField("KEYFLD")
            ' A record from the first area with empty OCODE, KCODE and CHIBAN gets an empty key.
            ' Keys from later areas always have at least the index prefix, such as "2_".
            If mstrATRField(21, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(21, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            ' InsertRow takes the buffer's current values; this method does no flushing, so that
            ' is left to whoever owns the cursor.
            value = pCursor.InsertRow(pRowBuffer)
        Next

    End Sub

    ''' <summary>
    ''' レコードの編集(GDB版)
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="pCursor"></param>
    ''' <remarks></remarks>
    Public Sub dBASE_ATR_GDB(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Walks the loaded records the same way as dBASE_ATR and differs only for empty numeric
        ' columns, which get DBNull here, so those target fields must accept nulls. Empty string
        ' columns still get an empty string rather than null.
        Dim pRowBuffer As IRowBuffer
        Dim index As Integer
        Dim value As Integer
        Dim lngArrayCount As Integer

        pRowBuffer = pTable.CreateRowBuffer

        ' レコードの編集(フィールドはMDBとは異なり全部定義されているため
        ' イメージ的にはUPDATEと同様と思われるハズ・・・)
        For lngArrayCount = 0 To mlngRecCount - 1

            index = pRowBuffer.Fields.FindField("OCODE")
            If mstrATRField(0, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CLng(mstrATRField(0, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("KCODE")
            If mstrATRField(1, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CLng(mstrATRField(1, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("ONAME")
            If mstrATRField(2, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(2, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("KNAME")
            If mstrATRField(3, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(3, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("CHIBAN")
            If mstrATRField(4, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(4, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SEIDO")
            If mstrATRField(5, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(5, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("ZUKAISUCHI")
            If mstrATRField(6, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(6, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("CONDITION")
            If mstrATRField(7, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(7, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("CHOUSAYM")
            If mstrATRField(8, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(8, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SOKUZUYM")
            If mstrATRField(9, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(9, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("CHIMOKU")
            If mstrATRField(10, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(10, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("CHISEKI")
            If mstrATRField(11, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CDbl(mstrATRField(11, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("SHOYUCODE")
            If mstrATRField(12, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(12, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SHOYUKANA")
            If mstrATRField(13, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(13, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("SHOYUSHA")
            If mstrATRField(14, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(14, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("ZIP")
            If mstrATRField(15, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(15, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("ADDRESS")
            If mstrATRField(16, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(16, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            index = pRowBuffer.Fields.FindField("KYOUYUSHA")
            If mstrATRField(17, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(17, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("LANDUSE")
            If mstrATRField(18, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(18, lngArrayCount))
            Else
                ' LANDUSE alone keeps the 0 default of dBASE_ATR, so an empty land-use value is
                ' stored as 0 here, not as null.
                pRowBuffer.Value(index) = CInt(0)
            End If

            index = pRowBuffer.Fields.FindField("SHOYUFORM")
            If mstrATRField(19, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(19, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            index = pRowBuffer.Fields.FindField("NUMMAPS")
            If mstrATRField(20, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = CInt(mstrATRField(20, lngArrayCount))
            Else
                pRowBuffer.Value(index) = System.DBNull.Value
            End If

            'KeyField
            index = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrATRField(21, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRField(21, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            ' The order of inserted rows follows the order in which records were read, area by
            ' area.
            value = pCursor.InsertRow(pRowBuffer)
        Next

    End Sub

    ''' <summary>
    ''' レコードの編集 ATR2
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="pCursor"></param>
    ''' <remarks></remarks>
    Public Sub dBASE_ATR2(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Inserts one row per map-number line, mlngMAPRec in all, holding the map number and the
        ' key of its record. pTable needs the field names from SetFields_ATR2.
        Dim pRowBuffer As IRowBuffer
        Dim index As Integer
        Dim value As Integer
        Dim lngArrayCount As Integer

        pRowBuffer = pTable.CreateRowBuffer

        ' Rows follow reading order, so the map numbers belonging to one record are written one
        ' after another, directly after those of the previous record.
        For lngArrayCount = 0 To mlngMAPRec - 1

            index = pRowBuffer.Fields.FindField("MAPNO")
            If mstrATRNField(0, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRNField(0, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            'KeyField
            index = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrATRNField(1, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRNField(1, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            value = pCursor.InsertRow(pRowBuffer)

        Next
    End Sub

    ''' <summary>
    ''' レコードの編集 ATR2(GDB版)
    ''' </summary>
    ''' <param name="pTable"></param>
    ''' <param name="pCursor"></param>
    ''' <remarks></remarks>
    Public Sub dBASE_ATR2_GDB(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Matches dBASE_ATR2 line for line: both columns are text, and empty text becomes an empty
        ' string in both versions, so no null handling differs.
        Dim pRowBuffer As IRowBuffer
        Dim index As Integer
        Dim value As Integer
        Dim lngArrayCount As Integer

        pRowBuffer = pTable.CreateRowBuffer

        For lngArrayCount = 0 To mlngMAPRec - 1

            index = pRowBuffer.Fields.FindField("MAPNO")
            If mstrATRNField(0, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRNField(0, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            'KeyField
            index = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrATRNField(1, lngArrayCount) <> "" Then
                pRowBuffer.Value(index) = mstrATRNField(1, lngArrayCount)
            Else
                pRowBuffer.Value(index) = ""
            End If

            ' Each row reuses the one buffer, and both fields are reassigned before every insert.
            value = pCursor.InsertRow(pRowBuffer)

        Next
    End Sub

End Module
