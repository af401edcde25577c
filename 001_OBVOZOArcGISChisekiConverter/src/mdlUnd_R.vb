' Exports parcel records and their linked owner records from a geodatabase workspace into a
' Shift-JIS text file of comma-separated lines. GetUNDAttributes reads every row of the table
' named strFC and writes one four-field line for it. It then queries the table named strFC with
' "_N" appended for rows sharing that parcel's KEYFLD value, and writes one longer line per owner
' row, capped by the number held in the parcel's NUMCHIBAN. The area column of each owner line is
' produced by AddScaleForArea. A missing table or field makes the function return False, sometimes
' after part of the file has already been written, while exceptions are rethrown to the caller.
Imports System.IO
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Module mdlUnd_R

    ''----------------------------------------------------------------------------
    '' 【機能】
    '''     地番,所有者名,所有者住所名シェープファイルから属性抽出を行う
    '' 【引数】
    '''     strPath               : Output File Path
    '''     strFC                 : 入力フィーチャクラス
    '''     GDBWorkspace          : 入力ワークスペース
    '' 【戻り値】
    '''     Boolean               : 成否
    '' 【機能説明】
    ''----------------------------------------------------------------------------
    Public Function GetUNDAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        'Default訂正(2016/01/04)
        GetUNDAttributes = True
        ' The result starts as True and is set to False only when a table or field is missing.
        ' Each path that sets it also stops further processing, either by returning or by leaving
        ' the loops.
        Try
            Dim FWorkspace As IFeatureWorkspace : FWorkspace = GDBWorkspace
            Dim WS2 As IWorkspace2 : WS2 = GDBWorkspace
            ' Both the parcel table and its "_N" companion must exist. Or evaluates both checks,
            ' and if either table is missing the function returns False before any output file is
            ' opened.
            If WS2.NameExists(esriDatasetType.esriDTTable, strFC) = False Or _
                WS2.NameExists(esriDatasetType.esriDTTable, strFC & "_N") = False Then
                Return False
            End If

            '地番図シェープファイルのオープン
            Dim TmpTable As ITable : TmpTable = FWorkspace.OpenTable(strFC)
            Dim TmpTable2 As ITable : TmpTable2 = FWorkspace.OpenTable(strFC & "_N")
            Dim RowCount1 As Integer : RowCount1 = TmpTable.RowCount(Nothing)
            Dim RowCount2 As Integer : RowCount2 = TmpTable2.RowCount(Nothing)

            '検索カーソル取得・フィーチャ数取得
            Dim TmpCursor As ICursor : TmpCursor = TmpTable.Search(Nothing, False)
            ' This unfiltered cursor over the companion table is never read. It is released at the
            ' first parcel, just before a filtered search replaces it.
            Dim TmpCursor2 As ICursor : TmpCursor2 = TmpTable2.Search(Nothing, False)

            'フィールドのチェック
            Dim TmpRow As IRow : TmpRow = TmpCursor.NextRow
            ' KEYFLD is looked up once on the parcel table's fields and its index is reused for
            ' every row.
            Dim flgID As Integer : flgID = TmpTable.Fields.FindField("KEYFLD")
            ' A missing KEYFLD is found before the StreamWriter is created, so on this path no
            ' output file is opened or overwritten and only the two cursors need releasing.
            If flgID = -1 Then
                GetUNDAttributes = False
                If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor)
                If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor2)
                Exit Function
            End If
            Dim strBuf As String
            Dim flgBuf As Integer
            Dim flgBuf2 As Integer
            Dim GetCount As Integer
            Dim WriteCount As Integer = 0
            Dim LoopCount As Integer

            Dim objWriter As System.IO.StreamWriter
            'MOD 2016.09.08 東北課題No.12
            Try
                ' Passing False for append truncates any existing file at strPath, and every line
                ' is encoded with the Shift-JIS code page.
                objWriter = New System.IO.StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))
                'Shift-JISを使用したStreamWriterの作成

                Do Until TmpRow Is Nothing
                    ' The buffer and both counters start fresh for each parcel, so an owner-row
                    ' cap from the previous parcel never carries over.
                    strBuf = ""
                    GetCount = 0
                    WriteCount = 0

                    flgBuf = TmpRow.Fields.FindField("MITEIOCODE")
                    ' A missing parcel field leaves the outer loop at once, before this parcel's
                    ' line is written. Lines from earlier parcels stay in the file, the writer is
                    ' still closed normally below, and the function returns False.
                    If flgBuf = -1 Then
                        GetUNDAttributes = False
                        Exit Do
                    Else
                        ' A null value contributes nothing but its separator, so a parcel whose
                        ' four fields are all null still writes the line ",,,".
                        If IsDBNull(TmpRow.Value(flgBuf)) <> True Then strBuf = strBuf & Trim(TmpRow.Value(flgBuf))
                    End If
                    strBuf = strBuf & ","
                    flgBuf = TmpRow.Fields.FindField("MITEIKCODE")
                    If flgBuf = -1 Then
                        GetUNDAttributes = False
                        Exit Do
                    Else
                        If IsDBNull(TmpRow.Value(flgBuf)) <> True Then strBuf = strBuf & Trim(TmpRow.Value(flgBuf))
                    End If
                    strBuf = strBuf & ","

                    flgBuf = TmpRow.Fields.FindField("KARICHIBAN")
                    If flgBuf = -1 Then
                        GetUNDAttributes = False
                        Exit Do
                    Else
                        If IsDBNull(TmpRow.Value(flgBuf)) <> True Then strBuf = strBuf & Trim(TmpRow.Value(flgBuf))
                    End If
                    strBuf = strBuf & ","

                    flgBuf = TmpRow.Fields.FindField("NUMCHIBAN")
                    If flgBuf = -1 Then
                        GetUNDAttributes = False
                        Exit Do
                    Else
                        If IsDBNull(TmpRow.Value(flgBuf)) <> True Then
                            strBuf = strBuf & Trim(TmpRow.Value(flgBuf))
                            ' GetCount is reset for each parcel and assigned only when NUMCHIBAN
                            ' is non-null, so a null value leaves it at 0. The implicit
                            ' string-to-Integer conversion throws on non-numeric text, and the
                            ' outer handler rethrows it.
                            GetCount = Trim(TmpRow.Value(flgBuf))
                        End If
                    End If
                    'MOD 2016.09.08 東北課題No.12
                    objWriter.WriteLine(strBuf)

                    strBuf = ""

                    Dim objTargetQueryFilter As IQueryFilter : objTargetQueryFilter = New QueryFilter
                    ' Single quotes in the key are doubled so the value stays inside the SQL
                    ' string literal. For example, a key of 12'3 produces the clause KEYFLD =
                    ' '12''3'.
                    objTargetQueryFilter.WhereClause = "KEYFLD = '" & Replace(CStr(TmpRow.Value(flgID)), "'", "''") & "'"
                    ' The cursor from the previous search, or the unfiltered one opened earlier,
                    ' is released before the variable is overwritten. After the first parcel the
                    ' variable is already Nothing, so IsComObject returns False and nothing is
                    ' released.
                    If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor2)
                    TmpCursor2 = TmpTable2.Search(objTargetQueryFilter, False)

                    Dim TmpRow2 As IRow : TmpRow2 = TmpCursor2.NextRow
                    Do Until TmpRow2 Is Nothing
                        strBuf = ""
                        'フィールドのチェック
                        Dim flgID2 As Integer : flgID2 = TmpRow2.Fields.FindField("KEYFLD")
                        ' KEYFLD is looked up on the owner row itself because the index found on
                        ' the parcel table need not match the companion table's field order.
                        If flgID2 = -1 Then
                            GetUNDAttributes = False
                            Exit Do
                        End If
                        ' The filter already limits the rows to this key, so this text comparison
                        ' is a second check. A row that fails it is neither written nor counted.
                        If CStr(TmpRow.Value(flgID)) = CStr(TmpRow2.Value(flgID2)) Then
                            flgBuf2 = TmpRow2.Fields.FindField("OCODE")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("KCODE")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("ONAME")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("KNAME")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("CHIBAN")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("CONDITION")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("CHOUSAYM")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("CHIMOKU")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            'strBuf & CHISEKI（地図面積）（レイヤ名+_N）
                            flgBuf2 = TmpRow2.Fields.FindField("CHISEKI")
                            ' Unlike the other columns, nothing is appended here. The CHISEKI
                            ' index is only checked, then passed with the row and strBuf to
                            ' AddScaleForArea, and SHOYUCODE is appended directly after whatever
                            ' strBuf holds when that call returns.
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            End If
                            '地図面積スケール変換対応
                            AddScaleForArea(TmpRow2, flgBuf2, strBuf)

                            flgBuf2 = TmpRow2.Fields.FindField("SHOYUCODE")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("SHOYUKANA")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("SHOYUSHA")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("ZIP")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("ADDRESS")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            strBuf = strBuf & ","

                            flgBuf2 = TmpRow2.Fields.FindField("KYOUYUUSHA")
                            If flgBuf2 = -1 Then
                                GetUNDAttributes = False
                                Exit Do
                            Else
                                ' KYOUYUUSHA is the last column and gets no trailing comma, so
                                ' each owner line ends with that value.
                                If IsDBNull(TmpRow2.Value(flgBuf2)) <> True Then strBuf = strBuf & Trim(TmpRow2.Value(flgBuf2))
                            End If
                            'MOD 2016.09.08 東北課題No.12
                            objWriter.WriteLine(strBuf)

                            strBuf = ""
                            ' Only written lines are counted, so the cap below compares against
                            ' the owner lines actually emitted for this parcel.
                            WriteCount = WriteCount + 1
                        End If
                        ' Only NUMCHIBAN matching owner rows are written per parcel.
                        ' WriteCount is reset to 0 at the start of each parcel and when it
                        ' reaches GetCount.
                        If WriteCount = GetCount Then
                            ' Example: NUMCHIBAN 2 with three matching owner rows writes two lines
                            ' and stops at the second, while NUMCHIBAN 5 with two rows simply runs
                            ' the cursor out. With a null NUMCHIBAN, GetCount is 0, so the first
                            ' written row makes WriteCount 1, the cap is never reached, and every
                            ' matching row is written.
                            WriteCount = 0
                            Exit Do
                        End If
                        TmpRow2 = TmpCursor2.NextRow
                    Loop
                    ' A missing owner field only leaves the inner loop, so this check carries the
                    ' failure out of the parcel loop as well.
                    If GetUNDAttributes = False Then Exit Do
                    ' Releasing the cursor after each parcel keeps at most one filtered cursor
                    ' open at a time. Setting it to Nothing lets the next release step and the
                    ' Finally block skip it.
                    If TmpCursor2 IsNot Nothing Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor2)
                        TmpCursor2 = Nothing
                    End If
                    TmpRow = TmpCursor.NextRow
                    LoopCount = LoopCount + 1
                Loop

                ' The normal path closes the writer and sets it to Nothing, so the Finally block
                ' disposes it only when an exception skipped these lines.
                objWriter.Close()
                objWriter.Dispose()
                objWriter = Nothing

                If TmpCursor IsNot Nothing Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor)
                    TmpCursor = Nothing
                End If
            Catch ex As Exception
                ' Errors such as a non-numeric NUMCHIBAN or a failure to create the file pass
                ' through here to the outer handler. The Finally block runs first.
                Throw ex
            Finally
                ' objWriter stays Nothing if the StreamWriter constructor failed, so this check
                ' avoids disposing a writer that was never created.
                If Not objWriter Is Nothing Then
                    objWriter.Dispose()
                    objWriter = Nothing
                End If
                If TmpCursor IsNot Nothing Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor)
                    TmpCursor = Nothing
                End If
                ' After an early Exit Do or an exception, TmpCursor2 may still hold the filtered
                ' cursor of the parcel in progress, so it is released here too.
                If TmpCursor2 IsNot Nothing Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(TmpCursor2) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TmpCursor2)
                    TmpCursor2 = Nothing
                End If
            End Try
        Catch ex As Exception
            ' Failures from opening the tables or cursors happen before the inner Try and are
            ' rethrown here as well, so errors reach the caller as exceptions rather than as a
            ' False result.
            Throw ex
        End Try
    End Function

End Module
