Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports ESRI.ArcGIS.Geodatabase
Imports OBVOZO.ArcGIS.ChisekiConverter.mdlCommon
''' <summary>
''' Exports parcel attributes from a geodatabase table and its "_N" companion table into a Shift_JIS
''' comma-separated text file. GetATRAttributes reads each row of the parcel table and writes one
''' line of its fields in a fixed order. It then queries the companion table by the shared KEYFLD
''' value and writes each related MAPNO on its own line beneath that parcel line. A new filtered
''' companion cursor is opened for each parcel and released before the next, and the Finally block
''' closes the writer and both cursors. The Boolean result is False when a table, a key field or an
''' exported column is not found.
''' </summary>
Module mdlAtr_R
    'ＡＴＲ属性に登録用
    'strFC：地番・所有者（SKTMB_GPPL00・SKTMB_GPPL00_N）
    'AtrFile : Atr属性.TXT          'Atr_final.txtを作成したロジックと異なり、工事上の都合で変更しています
    '参考例：Csv_tmaeusr_final.txtを作成したロジックも工事上の都合で変更しています
    '地図地図No.コードが複数存在する場合がある 
    '地図地図No.コード７つ毎に別の行として、設定する
    '参考例 GetCSVtmaeusrFinalAttributes_Add
    Public Function GetATRAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        ' The writer is created only after the table and field checks pass, so the early False
        ' returns never create or truncate the file at strPath.
        Dim fs As System.IO.StreamWriter
        ' FWS and pWS2 are two interfaces on the same workspace: pWS2 checks that the names exist,
        ' and FWS opens the tables.
        Dim FWS As IFeatureWorkspace = CType(GDBWorkspace, IFeatureWorkspace)
        Dim pQFilter As IQueryFilter = New QueryFilter
        Dim icurT As ICursor
        Dim icurTN As ICursor
        Dim iTotalRows1 As Integer
        Dim iTotalRows2 As Integer
        Dim iDanRow1 As Integer
        Dim strLineBuffer As String
        Dim pTableT As ITable
        Dim pTableTN As ITable
        Dim pRowT As IRow
        Dim pRowTN As IRow
        Dim iMapNoCount As Integer
        Dim iIdx As Integer
        'Step 0.Input ParameterCheck
        Dim pWS2 As IWorkspace2 = CType(GDBWorkspace, IWorkspace2)
        'Step 1.変換対象Objectがない場合[終了]
        If pWS2.NameExists(esriDatasetType.esriDTTable, strFC) = False Or
           pWS2.NameExists(esriDatasetType.esriDTTable, strFC & "_N") = False Then
            ' Both names must exist as tables, not as feature classes or other dataset types; if
            ' either is missing, nothing is opened and no file is touched.
            GetATRAttributes = False
            Exit Function
        End If
        'Step 1.地番テーブル OPEN
        pTableT = FWS.OpenTable(strFC)
        'Step 2.地目名称テーブル OPEN
        pTableTN = FWS.OpenTable(strFC & "_N")
        iTotalRows1 = pTableT.RowCount(Nothing)
        iTotalRows2 = pTableTN.RowCount(Nothing)
        'Step 3.地番テーブル Open
        icurT = pTableT.Search(Nothing, False)
        'Step 4.地目名称テーブル Open
        icurTN = pTableTN.Search(Nothing, False)
        'Step 3. Cursor Open
        pRowT = icurT.NextRow
        pRowTN = icurTN.NextRow
        'VB-ADD-20150115 +++
        Dim _KEYIdx1 As Integer
        Dim _KEYIdx2 As Integer
        Dim _MAPNOIdx2 As Integer
        Dim _NUMMAPSIdx1 As Integer
        ' These indexes come from the field list of each table and are reused for every row
        ' of the same table.
        _KEYIdx1 = pTableT.Fields.FindField("KEYFLD")
        _KEYIdx2 = pTableTN.Fields.FindField("KEYFLD")
        _MAPNOIdx2 = pTableTN.Fields.FindField("MAPNO")
        _NUMMAPSIdx1 = pTableT.Fields.FindField("NUMMAPS")
        ' A missing key, map number or count field returns False before the output file is
        ' created.
        If _KEYIdx1 = -1 Or _KEYIdx2 = -1 Or _MAPNOIdx2 = -1 Or _NUMMAPSIdx1 = -1 Then
            ' The cursors opened above are released here, because this path returns before the Try
            ' and its Finally block are reached.
            GetATRAttributes = False
            'End(Cursor,Instance Close)
            'Instance Close
            If Marshal.IsComObject(icurT) Then Marshal.ReleaseComObject(icurT)
            If Marshal.IsComObject(icurTN) Then Marshal.ReleaseComObject(icurTN)
            Exit Function
        End If
        'VB-ADD-20150115 ++++
        '[地番]地番テーブルを１行ずつ読む
        fs = New StreamWriter(strPath, False, Encoding.GetEncoding("shift_jis"))
        ' The StreamWriter just above was opened with append set to False, so it overwrites any
        ' existing file. The Try closes it and releases the cursors even when a row read throws,
        ' and the exception still reaches the caller.
        Try
        ' An empty parcel table leaves an empty file. The result is then True, because iIdx keeps
        ' its default of 0.
        Do Until pRowT Is Nothing
            ' Fields are appended in the order below, each trimmed and followed by a comma. For
            ' example, a row with OCODE 13, KCODE 5 and a null ONAME starts its line as "13,5,,".
            strLineBuffer = ""
            'ATR_D GT_D
            '行政区域コードR1
            iIdx = pRowT.Fields.FindField("OCODE")
            ' A missing column ends the whole export, not just this record, and leaves iIdx at -1
            ' for the result.
            If iIdx = -1 Then Exit Do
            ' Trim turns the field value into text. A null value adds nothing, but the separator
            ' is still written, so later columns keep their positions on the line.
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            iIdx = pRowT.Fields.FindField("KCODE")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '行政区域名R1
            iIdx = pRowT.Fields.FindField("ONAME")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            iIdx = pRowT.Fields.FindField("KNAME")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '地番
            iIdx = pRowT.Fields.FindField("CHIBAN")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '精度区分
            iIdx = pRowT.Fields.FindField("SEIDO")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            iIdx = pRowT.Fields.FindField("ZUKAISUCHI")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            iIdx = pRowT.Fields.FindField("CONDITION")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            iIdx = pRowT.Fields.FindField("CHOUSAYM")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '測量年月
            iIdx = pRowT.Fields.FindField("SOKUZUYM")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '地目記号
            iIdx = pRowT.Fields.FindField("CHIMOKU")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '面積
            iIdx = pRowT.Fields.FindField("CHISEKI")
            If iIdx = -1 Then Exit Do
            ' Area is appended through AddScaleForArea, and no comma is appended here, unlike the
            ' other fields.
            AddScaleForArea(pRowT, iIdx, strLineBuffer)
            '所有者コード
            iIdx = pRowT.Fields.FindField("SHOYUCODE")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '所有者カナ
            iIdx = pRowT.Fields.FindField("SHOYUKANA")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '所有者
            iIdx = pRowT.Fields.FindField("SHOYUSHA")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '郵便番号
            iIdx = pRowT.Fields.FindField("ZIP")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '住所
            iIdx = pRowT.Fields.FindField("ADDRESS")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '共有者
            iIdx = pRowT.Fields.FindField("KYOUYUSHA")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '土地利用コード
            iIdx = pRowT.Fields.FindField("LANDUSE")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '所有形態
            iIdx = pRowT.Fields.FindField("SHOYUFORM")
            If iIdx = -1 Then Exit Do
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If : strLineBuffer = strLineBuffer & ","
            '地図番号
            iIdx = pRowT.Fields.FindField("NUMMAPS")
            ' NUMMAPS is the last field of the parcel line, so no comma follows it.
            If iIdx = -1 Then Exit Do
            ' NUMMAPS is written here as text, and the map loop below also uses it as the cap on
            ' how many MAPNO lines follow.
            If IsDBNull(pRowT.Value(iIdx)) = False Then
                strLineBuffer = strLineBuffer & Trim(pRowT.Value(iIdx))
            End If
            'Change Attribute
            fs.WriteLine(strLineBuffer)
            strLineBuffer = ""
            'ＡＴＲ地図対象として[地目名称テーブルＭＡＰＮＯ]取得
            pQFilter.WhereClause = "KEYFLD = '" & Replace(CStr(pRowT.Value(_KEYIdx1)), "'", "''") & "'"
            ' The where clause doubles any single quote in the key so the value stays one string
            ' literal: a key of A'1 becomes KEYFLD = 'A''1'. The previous companion cursor is
            ' released before the filtered search replaces it.
            If Marshal.IsComObject(icurTN) Then Marshal.ReleaseComObject(icurTN)
            icurTN = pTableTN.Search(pQFilter, False)
            pRowTN = icurTN.NextRow
            ' Counts the MAPNO lines written for this parcel only, and starts again at zero for
            ' each parcel.
            iMapNoCount = 0
            'ループ処理    '*****[地目名称テーブルを１行をずつ読む]*****-------Start
            Do Until pRowTN Is Nothing
                '[地番テーブル]と[地目名称テーブル]とのジョインフィールドの一致条件
                If CStr(pRowT.Value(_KEYIdx1)) = CStr(pRowTN.Value(_KEYIdx2)) Then
                    ' Each map number goes on its own line directly after its parcel line.
                    strLineBuffer = Trim(pRowTN.Value(_MAPNOIdx2))         '地図番号
                    'Change Attribute
                    fs.WriteLine(strLineBuffer)
                    strLineBuffer = ""
                    ' The count goes up before the cap check below. With NUMMAPS 2 and three
                    ' matching rows, two MAPNO lines are written and the third row is never read.
                    ' When NUMMAPS is null, every matching row is written.
                    iMapNoCount = iMapNoCount + 1
                End If
                '地番テーブルの地図番号と地目テーブルの取得地図数をチェック
                If Not IsDBNull(pRowT.Value(_NUMMAPSIdx1)) AndAlso iMapNoCount = CInt(pRowT.Value(_NUMMAPSIdx1)) Then
                    iMapNoCount = 0
                    pRowTN = Nothing   '抜ける
                    Exit Do
                End If
                'Next ROW
                pRowTN = icurTN.NextRow
            Loop     '*****[地目名称テーブルを１行ずつ読む]*****--------End
            If iDanRow1 > iTotalRows1 - 1 Then
                pRowT = Nothing  '抜ける
            End If
            'Done This Feature cursor
            If Not icurTN Is Nothing Then
                ' This release keeps at most one companion cursor alive at a time. Setting the
                ' variable to Nothing stops the Finally block from releasing the same cursor a
                ' second time.
                If Marshal.IsComObject(icurTN) Then Marshal.ReleaseComObject(icurTN)
                icurTN = Nothing
            End If
            'Next ROW
            pRowT = icurT.NextRow
            iDanRow1 = iDanRow1 + 1
        Loop
        Finally
        'End(Cursor,Instance Close)
        fs.Close()  '閉じる
        fs.Dispose()
        fs = Nothing
        'Instance Close
        If Not icurT Is Nothing Then
            ' The parcel cursor is released only here, whether the loop ran to the end, stopped at
            ' a missing column or was interrupted by an exception.
            If Marshal.IsComObject(icurT) Then Marshal.ReleaseComObject(icurT)
            icurT = Nothing
        End If
        If Not icurTN Is Nothing Then
            ' icurTN is still set here when the loop ends before the per-parcel release runs; for
            ' example, an empty parcel table leaves the first unfiltered companion cursor open.
            If Marshal.IsComObject(icurTN) Then Marshal.ReleaseComObject(icurTN)
            icurTN = Nothing
        End If
        End Try
        ' The result is False only when a field lookup last returned -1, which means a missing
        ' column stopped the export partway; lines written before that stay in the file.
        GetATRAttributes = IIf(iIdx = -1, False, True)
    End Function
End Module
