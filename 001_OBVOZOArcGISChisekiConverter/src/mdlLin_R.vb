' Exports a geodatabase feature class and its companion table (the feature class name plus "_N")
' to a Shift_JIS text file in LIN format. For each feature row, it writes a header line of
' GYOSEILINE and NUMPNTS. It then finds the "_N" rows with the same KEYFLD, sorted by SORTID, and
' writes their PNTNAME values one per line, stopping once NUMPNTS names are written. The Boolean
' result is False when a dataset or required field is missing. The file is created only after both
' datasets and the KEYFLD and SORTID fields are found, and COM cursors are released explicitly.
Imports System.IO
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry

Public Module mdlLin_R
    ''' <summary>
    ''' gdbのフィーチャクラスと注記テーブルをLINファイルに変換
    ''' </summary>
    ''' <param name="strPath">LINファイルの移し先</param>
    ''' <param name="strFC">フィーチャクラス名</param>
    ''' <param name="GDBWorkspace">作業空間</param>
    Public Function GetLINAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        Dim objStreamWriter As StreamWriter

        Dim intNumPntsCnt As Integer
        ' This is the only result reported to the caller. It starts True and is set False by any
        ' missing dataset or field.
        Dim boolRet As Boolean = True
        Dim intGyoseiLineField As Integer
        Dim intNumPntsField As Integer
        Dim intPntName As Integer
        Dim intSortId As Integer
        Dim intKeyFld As Integer
        Dim intKeyFld_N As Integer
        ' A single filter is reused for every feature row, and its WhereClause is overwritten each
        ' time.
        Dim IQueryFilter As IQueryFilter = New QueryFilter
        Dim strVal As String
        Dim pFeatureWorkspace As IFeatureWorkspace = DirectCast(GDBWorkspace, IFeatureWorkspace)
        Dim pCursor As ICursor
        Dim pCursor_N As ICursor
        Dim pRow As IRow
        Dim pRow_N As IRow
        Dim pTable As ITable
        Dim pTable_N As ITable
        Dim intAtbLine As Integer
        Dim intAtbLine_N As Integer

        ' This interface view of the same workspace gives NameExists, so both datasets can be
        ' checked before anything is opened.
        Dim pWorkspace2 As IWorkspace2 = DirectCast(GDBWorkspace, IWorkspace2)

        Dim pTableSort As ITableSort

        '******************************************************************************
        'フィーチャクラスと注記のフィーチャクラス取得できなかった時、戻り値にfalseを設定
        '******************************************************************************
        If pWorkspace2.NameExists(esriDatasetType.esriDTFeatureClass, strFC) = False _
        Or pWorkspace2.NameExists(esriDatasetType.esriDTTable, strFC & "_N") = False Then
            boolRet = False
        Else

            pTable = pFeatureWorkspace.OpenTable(strFC)
            pTable_N = pFeatureWorkspace.OpenTable(strFC & "_N")

            'フィーチャクラス、レコードの個数
            intAtbLine = pTable.RowCount(Nothing)
            '注記クラス、レコードの個数
            intAtbLine_N = pTable_N.RowCount(Nothing)

            pCursor = Nothing
            pCursor_N = Nothing

            'カーソルをセットする
            pCursor = pTable.Search(Nothing, False)
            ' The first row is fetched before the field checks, so the main loop can test it
            ' directly.
            pRow = pCursor.NextRow

            intKeyFld = pTable.Fields.FindField("KEYFLD")

            If intKeyFld = -1 Then
                boolRet = False
                ' On these early exits no file has been created yet, so only the main cursor needs
                ' releasing.
                If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
            Else

                intSortId = pTable_N.Fields.FindField("SORTID")
                If intSortId = -1 Then
                    boolRet = False
                    If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                Else
                    '並べ替える条件の指定
                    pTableSort = New TableSort
                    ' The sort order is set once here, while its table and filter are assigned per
                    ' feature row inside the loop.
                    With pTableSort
                        .Fields = "SORTID"
                    End With

                    '書き込みストリームの作成
                    objStreamWriter = New StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))

                    Dim strOutput As String
                    Dim intCount As Integer
                    Dim intPntNameCnt As Integer

                    ' Each pass handles one feature row: a header line followed by its point
                    ' names.
                    Do While Not pRow Is Nothing

                        strOutput = ""
                        intCount = 0
                        intNumPntsCnt = 0

                        intGyoseiLineField = pRow.Fields.FindField("GYOSEILINE")
                        If intGyoseiLineField = -1 Then
                            boolRet = False
                            GoTo lblExit2
                        End If

                        ' A null GYOSEILINE still writes the comma, so with NUMPNTS 3 the header
                        ' is ",3".
                        If Not IsDBNull(pRow.Value(intGyoseiLineField)) Then
                            strOutput += Trim(pRow.Value(intGyoseiLineField))
                        End If
                        strOutput += ","

                        intNumPntsField = pRow.Fields.FindField("NUMPNTS")
                        If intNumPntsField = -1 Then
                            boolRet = False
                            GoTo lblExit2
                        End If

                        If Not IsDBNull(pRow.Value(intNumPntsField)) Then
                            strOutput += Trim(pRow.Value(intNumPntsField))
                            ' A null NUMPNTS leaves the target count at 0.
                            intNumPntsCnt = Trim(pRow.Value(intNumPntsField))
                        End If
                        ' The header line is written before any point names for this row.
                        objStreamWriter.WriteLine(strOutput)

                        strOutput = ""
                        ' A KEYFLD value of 12 gives the clause "KEYFLD = 12", so only that
                        ' feature's companion rows are returned.
                        IQueryFilter.WhereClause = "KEYFLD = " & CInt(pRow.Value(intKeyFld))

                        pTableSort.QueryFilter = IQueryFilter
                        pTableSort.Table = pTable_N
                        ' After sorting, Rows yields the filtered companion rows in ascending
                        ' SORTID order.
                        Call pTableSort.Sort(Nothing)
                        pCursor_N = pTableSort.Rows

                        pRow_N = pCursor_N.NextRow

                        intKeyFld_N = pTable_N.Fields.FindField("KEYFLD")

                        If intKeyFld_N = -1 Then
                            boolRet = False
                            GoTo lblExit2
                        End If

                        Do While Not pRow_N Is Nothing '注記レコードを検索してする
                            '間違えない事を確定するため、最初はレコードのキーとあう事を確定
                            If CStr(pRow.Value(intKeyFld)) = CStr(pRow_N.Value(intKeyFld_N)) Then

                                intPntName = pRow_N.Fields.FindField("PNTNAME")
                                If intPntName = -1 Then
                                    boolRet = False
                                    GoTo lblExit
                                End If

                                strVal = Trim(pRow_N.Value(intPntName))

                                objStreamWriter.WriteLine((strVal))
                                strOutput = ""
                                intCount += 1

                            End If

                            ' For example, with NUMPNTS 3 and five matching rows, three names are
                            ' written. With a count of 0 the test never matches after the first
                            ' increment, so every matching name is written.
                            If intCount = intNumPntsCnt Then
                                intCount = 0
                                ' Clearing the row ends the inner loop at once; the jump then
                                ' skips the NextRow call.
                                pRow_N = Nothing
                                GoTo lblExit
                            End If
                            pRow_N = pCursor_N.NextRow
                        Loop

lblExit:
                        ' A missing PNTNAME field ends the whole export, not just the current
                        ' feature.
                        If intPntName = -1 Then GoTo lblExit2
                        intPntNameCnt += 1
                        ' Each feature row gets a fresh sorted cursor, so the previous one is
                        ' released first.
                        If Not pCursor_N Is Nothing Then
                            If Marshal.IsComObject(pCursor_N) Then Marshal.ReleaseComObject(pCursor_N)
                            pCursor_N = Nothing
                        End If

                        pRow = pCursor.NextRow
                    Loop
lblExit2:
                    ' This point is reached after the last row or after a missing field mid-run.
                    ' In the second case the lines already written remain in the file and the
                    ' result is False.
                    objStreamWriter.Close()
                    objStreamWriter.Dispose()
                    objStreamWriter = Nothing

                    ' The main cursor is released last, after the writer is closed.
                    If Not pCursor Is Nothing Then
                        If Marshal.IsComObject(pCursor) Then Marshal.ReleaseComObject(pCursor)
                        pCursor = Nothing
                    End If
                End If
            End If
        End If
        Return boolRet
    End Function
End Module
