' Exports every row of a named geodatabase table to a Shift_JIS comma-separated text file, one
' line per row. The caller passes the output path, the table name and an open workspace. The
' function checks that the table exists, walks a search cursor over all rows, and for each row
' joins 26 fixed fields in a fixed order, trimming values and writing nulls as empty columns. If
' any of those fields is missing, output stops, the file is closed with the lines already written,
' and False is returned. Option Strict Off lets the late-bound field values go straight to Trim
' and lets the IIf result convert to Boolean.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.DataSourcesFile
Imports System
Imports System.IO
Imports System.Runtime.InteropServices

Module mdlTxt_R

    '-----------------------------------------
    ' テキストファイルから属性情報取得関数
    '-----------------------------------------

    Function GetTXTAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        ' intNo holds the most recent FindField result and doubles as the success flag read at the
        ' end; it stays at its default 0 when the table has no rows.
        Dim intNo As Integer
        Dim intOpenCount As Integer
        Dim strWrite As IO.StreamWriter
        Dim intRowCount As Integer
        Dim intFieldCount As Integer
        Dim pCursor As ICursor
        Dim pFields As IFields
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pRow As IRow
        Dim pTable As ITable
        Dim pWorkspace As IWorkspace2
        Dim strRecord As String

        ' The same workspace object is used through two more of its interfaces; these implicit
        ' conversions are COM interface casts and throw if the object does not implement the
        ' interface.
        pFeatureWorkspace = GDBWorkspace
        pWorkspace = GDBWorkspace

        '操作対象のFCが存在するかを調べ、存在しない場合は抜ける
        If pWorkspace.NameExists(esriDatasetType.esriDTTable, strFC) = False Then
            ' Returning here happens before the StreamWriter is created, so a file already at
            ' strPath is left untouched when the table is absent.
            Return False
        End If

        pTable = pFeatureWorkspace.OpenTable(strFC)
        ' Passing Nothing counts every row; the total is compared with intOpenCount after each
        ' line is written.
        intRowCount = pTable.RowCount(Nothing) '全レコード数を取得
        ' A null query filter selects all rows, and False for recycling makes NextRow return a
        ' separate row object each time rather than reusing one buffer.
        pCursor = pTable.Search(Nothing, False)
        pFields = pTable.Fields
        intFieldCount = pFields.FieldCount

        ' The first row is fetched before the writer opens; for an empty table the loop body never
        ' runs, an empty file is created and the function returns True.
        pRow = pCursor.NextRow

        ' Append is False, so any existing file at strPath is overwritten rather than extended.
        strWrite = New IO.StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))

        ' The loop ends when NextRow returns Nothing after the last row.
        Do While Not pRow Is Nothing '念のため
            strRecord = "" '1行ごとに初期化
            '各属性を文字列strRecordに順次つなげる
            intNo = pRow.Fields.FindField("ID")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                ' Example: ID " 12 " becomes "12", a null SHUUSEIKU adds nothing, and TOUKINAIYO
                ' "A" gives "12,,A," after the third field.
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            ' The comma is appended even when the value is null, so every column keeps its
            ' position: 26 fields give 25 commas per line.
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("SHUUSEIKU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("TOUKINAIYO")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("KOUKOKUBI")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("TOKUSHU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("SHUBETSU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MCHIBANKU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MCHIBAN")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MCHIMOKU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MCHISEKI")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("CONDITION")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("GCHIBANKU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("GCHIBAN")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("GCHIMOKU")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("GCHISEKI")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("SHORIKUBUN")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MEIGIADD")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MEIGINAME")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MAPNO")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("SHOZAIHEN")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("RIREKIHEN")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("SHOYUHEN")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MOKUTEKI1")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MOKUTEKI2")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            intNo = pRow.Fields.FindField("MOKUTEKI3")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If
            strRecord = strRecord & ","

            ' MOKUTEKI4 is the last column, so no comma follows it and the line ends with its
            ' value.
            intNo = pRow.Fields.FindField("MOKUTEKI4")
            If intNo = -1 Then
                GoTo ERROR_HANDLER
            End If
            If IsDBNull(pRow.Value(intNo)) = False Then
                strRecord = strRecord & Trim(pRow.Value(intNo))
            End If

            'ファイルに書き込み
            strWrite.WriteLine(strRecord)

            'ここまで
            strRecord = ""

            'レコード上限数まで来ていればループ抜ける
            If intOpenCount > intRowCount - 1 Then
                pRow = Nothing
            End If

            ' The cursor advances after the line is written; intOpenCount then counts rows already
            ' output.
            pRow = pCursor.NextRow
            intOpenCount = intOpenCount + 1
        Loop

' Reached both when the loop finishes and by the jump for a missing field; Close flushes the
' buffer, so lines written for earlier rows remain in the file in either case.
ERROR_HANDLER:

        strWrite.Close()
        strWrite.Dispose()
        strWrite = Nothing

        If Not pCursor Is Nothing Then
            ' Releases the cursor's COM reference immediately instead of waiting for garbage
            ' collection.
            If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            pCursor = Nothing
        End If

        ' intNo is -1 only after a jump for a missing field, so a completed export, including one
        ' of zero rows, returns True.
        Return IIf(intNo = -1, False, True)
    End Function

End Module
