Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.Carto
Imports System.IO
Imports System.Text

Public Module mdlHed_R
    ''' <summary>
    ''' Writes one text line per table row, with the named fields in fixed order. Returns False when
    ''' the table does not exist or any expected field is missing. An empty table returns True,
    ''' because inti keeps its initial 0 when the loop never runs.
    ''' </summary>
    Public Function GetHEDAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        Dim sr As StreamWriter
        Dim inti As Integer
        Dim intCount As Integer
        Dim pFeatureWorkspace As IFeatureWorkspace
        Dim pCursor As ICursor
        Dim pRow As IRow
        Dim pTable As ITable
        Dim pWorkspace2 As IWorkspace2
        Dim str As String
        pFeatureWorkspace = GDBWorkspace
        pWorkspace2 = GDBWorkspace
        ' The table is checked before the output file is created, so a missing table returns False
        ' and leaves any existing file untouched.
        If pWorkspace2.NameExists(esriDatasetType.esriDTTable, strFC) = False Then Return False
        pTable = pFeatureWorkspace.OpenTable(strFC)
        intCount = pTable.RowCount(Nothing)
        pCursor = pTable.Search(Nothing, False)
        pRow = pCursor.NextRow()
        ' Append is False, so an existing file at strPath is overwritten.
        sr = New StreamWriter(strPath, False, Encoding.GetEncoding("shift_jis"))
        Do Until pRow Is Nothing
            str = ""
            inti = pRow.Fields.FindField("CITYCODE")
            ' A missing field leaves the loop at once and makes the return value False. All rows
            ' share one field set, so this happens on the first row, and the file is left empty.
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("CITYNAME")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("COORDSYS")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("CONVINFO")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("SAKUSEISHA")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("SAKUSEIYM")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("CHIKUMEI")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("SAKUAREA")
            If inti = -1 Then GoTo SetHEDAttribute_End
            ' The SAKUAREA value is handed to AddScaleForArea together with the row, the field
            ' index and the line built so far. Unlike the other fields, no separator is appended
            ' here.
            AddScaleForArea(pRow, inti, str)
            inti = pRow.Fields.FindField("SOKUCHI")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            str = str & ","
            inti = pRow.Fields.FindField("VERSION")
            If inti = -1 Then GoTo SetHEDAttribute_End
            If IsDBNull(pRow.Value(inti)) = False Then str = str & Trim(CStr(pRow.Value(inti)))
            ' VERSION is the last column and gets no trailing comma.
            sr.WriteLine(str)
            pRow = pCursor.NextRow
        Loop
SetHEDAttribute_End:
        sr.Close()
        sr.Dispose()
        sr = Nothing
        ' The search cursor is a COM object, so its reference is released at once rather than
        ' waiting for garbage collection.
        If System.Runtime.InteropServices.Marshal.IsComObject(pCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursor)
        pCursor = Nothing
        ' inti is -1 only when the loop was left through one of the GoTo jumps.
        Return CBool(IIf(inti = -1, False, True))
    End Function
End Module
Public Module mdlLin
    ''' <summary>
    ''' Number of header lines (lines containing a comma) across all .LIN files read.
    ''' </summary>
    Private mlngRecCount As Integer
    ''' <summary>
    ''' Header records: row 0 is the header's first value, row 1 its point count, and row 2 the
    ''' record's own index, which serves as its key. GetLINDataFromTxtFile replaces this array with
    ''' ReDim.
    ''' </summary>
    Private mstrLINField(,) As String = New String(2, 0) {}
    ''' <summary>
    ''' Number of point-name lines, meaning every line that is not a header.
    ''' </summary>
    Private mlngRecCountN As Integer
    ''' <summary>
    ''' Point-name records: row 0 is the name and row 1 the key of the header that precedes it.
    ''' </summary>
    Private mstrLINNField(,) As String = New String(1, 0) {}
    ''' <summary>
    ''' Example: a file with lines "12,3", "A", "B", "C" gives one header (values "12", "3", key
    ''' "0") and three names A, B, C, each with key "0". Returns False when no header line exists in
    ''' any of the files.
    ''' </summary>
    Public Function GetLINDataFromTxtFile(ByVal inputFolder As String, ByVal AreaName() As String) As Boolean
        Dim sr As StreamReader
        Dim strFile As String = ""
        Dim strIn As String = ""
        Dim strArry() As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim int1 As Integer
        Dim int2 As Integer
        Dim alintRecCount As Integer
        sr = Nothing
        mlngRecCount = 0

        ' This counting pass sits outside the Try block, so a read error here is not wrapped with
        ' the file and line.
        For j = 0 To UBound(AreaName)
            strFile = inputFolder & "\" & AreaName(j) & ".LIN"
            ' Files that do not exist are skipped without error.
            If Dir(strFile) <> "" Then
                sr = New StreamReader(strFile, Encoding.GetEncoding("shift_jis"))
                k = 0
                int1 = 0
                int2 = 0
                Do Until sr.EndOfStream
                    strIn = sr.ReadLine()
                    strArry = Split(strIn, ",")
                    ' A blank line also splits to a single element, so it counts as a point name.
                    If UBound(strArry) > 0 Then
                        mlngRecCount += 1
                    End If
                    alintRecCount += 1
                Loop
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        Next
        If mlngRecCount < 1 Then Return False
        mlngRecCountN = alintRecCount - mlngRecCount
        Try
            ' ReDim takes upper bounds, so each array gets one spare column beyond its count.
            ReDim mstrLINField(2, mlngRecCount)
            ReDim mstrLINNField(1, mlngRecCountN)
            j = 0
            For j = 0 To UBound(AreaName)
                strFile = inputFolder & "\" & AreaName(j) & ".LIN"
                If Dir(strFile) <> "" Then
                    sr = New StreamReader(strFile, Encoding.GetEncoding("shift_jis"))
                    i = 0
                    Do Until sr.EndOfStream
                        strIn = sr.ReadLine()
                        strArry = Split(strIn, ",")
                        If UBound(strArry) > 0 Then
                            For k = 0 To 1
                                mstrLINField(k, int2) = strArry(k)
                            Next
                            ' The key equals the header's position across all files, which keeps
                            ' it unique even when several areas are read.
                            mstrLINField(2, int2) = int2
                            int2 += 1
                        Else
                            ' Names from the second and later areas get the area index as a
                            ' prefix, so "P1" in AreaName(2) becomes "2_P1". Equal names from
                            ' different files therefore stay distinct, while the first area's
                            ' names are kept as they are.
                            mstrLINNField(0, int1) = IIf(j > 0, j.ToString & "_" & strArry(0), strArry(0))
                            ' int2 - 1 is the key of the latest header. A point-name line before
                            ' any header in the first file indexes -1, throws, and lands in the
                            ' Catch.
                            mstrLINNField(1, int1) = mstrLINField(2, int2 - 1)
                            int1 += 1
                        End If
                        k = 0
                        i += 1
                    Loop
                    sr.Close()
                    sr.Dispose()
                    sr = Nothing
                End If
            Next
        Catch ex As Exception
            ' i is incremented only after a line is processed, so at failure it holds the
            ' zero-based index of the failing line in the current file.
            Dim msg As String = "エラー：" & strFile & " (" & i.ToString & "行)" & vbCrLf
            msg = msg & """" & strIn & """"
            Throw New Exception(msg & vbCrLf & ex.Message)
        Finally
            If sr IsNot Nothing Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Adds the three integer fields that LineFeature_LIN and LineFeature_LIN_GDB look up with
    ''' FindField. Renaming one here without renaming it there makes FindField return -1.
    ''' </summary>
    Public Sub SetFields_LIN(ByVal pFieldsEdit As IFieldsEdit)
        Dim pfld As IField
        Dim pfldE As IFieldEdit
        pfld = New Field
        pfldE = pfld
        With pfldE
            .Precision = 1
            .Name = "GYOSEILINE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pfld)
        pfld = New Field
        pfldE = pfld
        With pfldE
            .Precision = 5
            .Name = "NUMPNTS"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pfld)
        pfld = New Field
        pfldE = pfld
        With pfldE
            .Precision = 5
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pfld)
    End Sub
    ''' <summary>
    ''' Defines the point-name table with an explicit OID field. The names match the FindField
    ''' lookups in dBASE_LIN2 and dBASE_LIN2_GDB. PNTNAME's length of 30 must also hold any area
    ''' prefix.
    ''' </summary>
    Public Sub SetFields_LIN2(ByVal pFieldsEdit As IFieldsEdit)
        Dim pfld As IField
        Dim pfldE As IFieldEdit
        pfld = New Field
        pfldE = pfld
        pfldE.Name = "OBJECTID"
        pfldE.AliasName = "OBJECTID"
        pfldE.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.AddField(pfld)
        pfld = New Field
        pfldE = pfld
        With pfldE
            .Length = 30
            .Name = "PNTNAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pfld)
        pfld = New Field
        pfldE = pfld
        With pfldE
            .Precision = 5
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pfld)
        pfld = New Field
        pfldE = pfld
        With pfldE
            .Precision = 9
            .Name = "SORTID"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pfld)
    End Sub
    ''' <summary>
    ''' Builds one polyline per header record, taking its vertices from the point names in order and
    ''' writing the header's values into the attributes.
    ''' </summary>
    Public Sub LineFeature_LIN(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        Dim pFeatureBuff As IFeatureBuffer
        Dim i As Integer
        Dim j As Integer
        Dim key As Integer
        Dim linepnt As Integer
        Dim aintNumPnts As Integer
        Dim intField As Integer
        Dim pt() As IPoint
        Dim plc As IPointCollection
        Dim tpop As ITopologicalOperator2
        Dim pPoint As IPoint

        pFeatureBuff = pFeatureClass.CreateFeatureBuffer
        i = 0
        key = 0
        j = 0
        aintNumPnts = 0
        linepnt = 0
        ' i is a running index into the point names that is not reset per header. This relies on
        ' each header's names directly following it. For example, with headers of 3 and 2 points,
        ' the second line starts at name index 3.
        For key = 0 To mlngRecCount - 1
            ' An upper bound equal to the point count gives count + 1 slots, of which only the
            ' first count are added below. A header with 0 points yields an empty polyline.
            ReDim pt(CInt(mstrLINField(1, key)))
            For j = 0 To CInt(mstrLINField(1, key))
                pt(j) = New PointClass()
            Next j
            plc = New PolylineClass()
            For j = 0 To CInt(mstrLINField(1, key)) - 1
                If j = 0 Then
                    linepnt = 0
                End If
                If linepnt > CInt(mstrLINField(1, key)) Then
                    Exit For
                End If
                ' i and linepnt advance only when the lookup returns a point. When it returns
                ' Nothing, the next j looks up the same name again, and any slot left unfilled
                ' stays a new point with no coordinates.
                pPoint = gPNTField(mstrLINNField(0, i))
                If pPoint IsNot Nothing Then
                    ' The coordinates are swapped: the shape's X receives the looked-up point's Y,
                    ' and its Y receives X.
                    pt(linepnt).PutCoords(pPoint.Y, pPoint.X)
                    i += 1
                    aintNumPnts += CInt(mstrLINField(1, key))
                    linepnt += 1
                End If
            Next j
            For j = 0 To CInt(mstrLINField(1, key)) - 1
                plc.AddPoint(pt(j))
            Next j
            ' One buffer is reused for every insert. Each pass reassigns the shape and all three
            ' fields, so no value carries over from the previous line.
            pFeatureBuff.Shape = plc
            intField = pFeatureBuff.Fields.FindField("GYOSEILINE")
            If mstrLINField(0, key) <> "" Then
                ' CInt throws on a non-numeric first value, which aborts the remaining inserts.
                pFeatureBuff.Value(intField) = CInt(mstrLINField(0, key))
            Else
                pFeatureBuff.Value(intField) = 0
            End If
            intField = pFeatureBuff.Fields.FindField("NUMPNTS")
            If mstrLINField(1, key) <> "" Then
                pFeatureBuff.Value(intField) = CLng(mstrLINField(1, key))
            Else
                pFeatureBuff.Value(intField) = 0
            End If
            intField = pFeatureBuff.Fields.FindField("KEYFLD")
            pFeatureBuff.Value(intField) = CLng(mstrLINField(2, key))

            pFeatureBuff.Shape = plc
            tpop = pFeatureBuff.Shape
            ' The shape is simplified just before insertion, so the stored geometry is the
            ' normalized form of the vertex list.
            tpop.Simplify()

            j = pFeatureCur.InsertFeature(pFeatureBuff)
        Next key
    End Sub
    ''' <summary>
    ''' Writes one row per point name in read order. SORTID counts up from 0, so the file order can
    ''' be recovered. KEYFLD links each row to the line feature with the same key.
    ''' </summary>
    Public Sub dBASE_LIN2(ByVal pTable As ITable, ByVal pCursor As ICursor)
        Dim pRowBuffer As IRowBuffer
        Dim aintIDX As Integer
        Dim i As Integer
        Dim intField As Integer
        Dim j As Integer
        pRowBuffer = pTable.CreateRowBuffer()
        For j = 0 To mlngRecCountN - 1
            intField = pRowBuffer.Fields.FindField("PNTNAME")
            If mstrLINNField(0, j) <> "" Then
                pRowBuffer.Value(intField) = mstrLINNField(0, j)
            Else
                ' Empty values are written as "" and 0, where the _GDB variant writes DBNull for
                ' an empty key.
                pRowBuffer.Value(intField) = ""
            End If

            intField = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrLINNField(1, j) <> "" Then
                pRowBuffer.Value(intField) = CLng(mstrLINNField(1, j))
            Else
                pRowBuffer.Value(intField) = 0
            End If

            intField = pRowBuffer.Fields.FindField("SORTID")
            pRowBuffer.Value(intField) = aintIDX

            i = pCursor.InsertRow(pRowBuffer)
            aintIDX += 1
        Next
    End Sub
    ''' <summary>
    ''' Same rows as dBASE_LIN2, except that an empty key is stored as DBNull rather than 0.
    ''' </summary>
    Public Sub dBASE_LIN2_GDB(ByVal pTable As ITable, ByVal pCursor As ICursor)
        Dim pRowBuffer As IRowBuffer
        Dim aintIDX As Integer
        Dim i As Integer
        Dim intField As Integer
        Dim j As Integer
        pRowBuffer = pTable.CreateRowBuffer()
        For j = 0 To mlngRecCountN - 1
            intField = pRowBuffer.Fields.FindField("PNTNAME")
            If mstrLINNField(0, j) <> "" Then
                pRowBuffer.Value(intField) = mstrLINNField(0, j)
            Else
                pRowBuffer.Value(intField) = ""
            End If

            intField = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrLINNField(1, j) <> "" Then
                pRowBuffer.Value(intField) = CLng(mstrLINNField(1, j))
            Else
                pRowBuffer.Value(intField) = DBNull.Value
            End If

            intField = pRowBuffer.Fields.FindField("SORTID")
            pRowBuffer.Value(intField) = aintIDX

            i = pCursor.InsertRow(pRowBuffer)
            aintIDX += 1
        Next
    End Sub
    ''' <summary>
    ''' Same geometry and key as LineFeature_LIN, but an empty GYOSEILINE or NUMPNTS is stored as
    ''' DBNull rather than 0.
    ''' </summary>
    Public Sub LineFeature_LIN_GDB(ByVal pFeatureClass As IFeatureClass, ByVal pFeatureCur As IFeatureCursor)
        Dim pFeatureBuff As IFeatureBuffer
        Dim i As Integer
        Dim j As Integer
        Dim key As Integer
        Dim linepnt As Integer
        Dim aintNumPnts As Integer
        Dim intField As Integer
        Dim pt() As IPoint
        Dim plc As IPointCollection
        Dim tpop As ITopologicalOperator2
        Dim pPoint As IPoint

        pFeatureBuff = pFeatureClass.CreateFeatureBuffer
        i = 0
        key = 0
        j = 0
        aintNumPnts = 0
        linepnt = 0
        For key = 0 To mlngRecCount - 1
            ReDim pt(CInt(mstrLINField(1, key)))
            For j = 0 To CInt(mstrLINField(1, key))
                pt(j) = New PointClass()
            Next j
            plc = New PolylineClass()
            For j = 0 To CInt(mstrLINField(1, key)) - 1
                If j = 0 Then
                    linepnt = 0
                End If
                ' linepnt never exceeds j, which stays below the point count, so the Else branch
                ' runs on every pass.
                If linepnt > CInt(mstrLINField(1, key)) Then
                Else
                    pPoint = gPNTField(mstrLINNField(0, i))
                    If pPoint IsNot Nothing Then
                        pt(linepnt).PutCoords(pPoint.Y, pPoint.X)
                        i += 1
                        aintNumPnts += CInt(mstrLINField(1, key))
                        linepnt += 1
                    End If
                End If
            Next j
            For j = 0 To CInt(mstrLINField(1, key)) - 1
                plc.AddPoint(pt(j))
            Next j
            pFeatureBuff.Shape = plc
            intField = pFeatureBuff.Fields.FindField("GYOSEILINE")
            If mstrLINField(0, key) <> "" Then
                pFeatureBuff.Value(intField) = (CInt(mstrLINField(0, key)))
            Else
                pFeatureBuff.Value(intField) = DBNull.Value
            End If
            intField = pFeatureBuff.Fields.FindField("NUMPNTS")
            If mstrLINField(1, key) <> "" Then
                pFeatureBuff.Value(intField) = CLng(mstrLINField(1, key))
            Else
                pFeatureBuff.Value(intField) = DBNull.Value
            End If
            intField = pFeatureBuff.Fields.FindField("KEYFLD")
            ' The key is always filled, since GetLINDataFromTxtFile sets it for every header.
            pFeatureBuff.Value(intField) = CLng(mstrLINField(2, key))

            pFeatureBuff.Shape = plc
            tpop = pFeatureBuff.Shape
            ' As in LineFeature_LIN, the shape is simplified just before InsertFeature.
            tpop.Simplify()

            j = pFeatureCur.InsertFeature(pFeatureBuff)
        Next key
    End Sub
End Module
