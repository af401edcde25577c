' Reads comma-separated .UND text files, one per area name, into two module-level string tables,
' then writes those tables out as rows of two attribute tables. GetUNDDataFromTxtFile scans each
' named file twice: once to size the tables, then again to sort every line. Lines with at most
' four fields go to mstrUNDField; lines with five or more go to mstrUNDNField, and each of those
' is tagged with the key of the short line read before it. SetFields_UND and SetFields_UND2 build
' the matching field sets, and the four dBASE_ writers copy the stored rows through a
' caller-supplied cursor, so GetUNDDataFromTxtFile has to succeed before any writer runs. The _GDB
' writers differ only in storing DBNull instead of 0 for empty numeric values.
Option Strict Off
Option Explicit On

Public Module mdlUnd

	''' <summary>
	''' Number of short lines (four fields or fewer) across all area files; it is the row count that
	''' dBASE_UND and dBASE_UND_GDB loop over.
	''' </summary>
	Dim mlngRecCount As Integer
    ''' <summary>
    ''' Number of long lines (five or more fields), derived as total lines minus short lines;
    ''' dBASE_UND2 and dBASE_UND2_GDB loop over this many rows.
    ''' </summary>
    Dim mlngRecCountN As Integer
    ''' <summary>
    ''' One column per short line. Rows 0 to 3 hold the raw fields and row 4 holds the built key
    ''' that ends up in KEYFLD, so the first index matches the field order of SetFields_UND after
    ''' OBJECTID.
    ''' </summary>
    Dim mstrUNDField(4, 0) As String
    ''' <summary>
    ''' One column per long line. Rows 0 to 14 hold raw fields and row 15 is read as KEYFLD by the
    ''' writers, matching the 16 data fields of SetFields_UND2.
    ''' </summary>
    Dim mstrUNDNField(15, 0) As String

    ''' <summary>
    ''' Returns False when no short line is found in any existing file, leaving both counts at 0 so
    ''' the writers insert nothing. Otherwise it fills both tables and returns True. Any parse error
    ''' is rethrown with the file name and the offending line. Area files that do not exist are
    ''' skipped silently in both passes.
    ''' </summary>
    Public Function GetUNDDataFromTxtFile(ByVal inputFolder As String, ByVal AreaName() As String) As Boolean
        Dim FileName As String = ""
        Dim strLine As String = ""
        Dim strData() As String
        Dim m As Integer
        Dim i As Integer
        Dim intColCount As Integer
        Dim intFieldName As Integer
        Dim sr As System.IO.StreamReader = Nothing
        Dim lngLineCounter As Integer
        Dim inta As Integer

        ' The counters are reset on each call, so a second call replaces the earlier data instead
        ' of appending to it.
        mlngRecCount = 0
        lngLineCounter = 0
        mlngRecCountN = 0

        ' First pass: count only. For example, 10 lines with 3 short ones give mlngRecCount = 3
        ' and, after the loop, mlngRecCountN = 7. Here lngLineCounter runs across all files, not
        ' per file.
        For inta = 0 To UBound(AreaName)
            FileName = inputFolder & "\" & AreaName(inta) & ".UND"
            ' Dir returns an empty string when the path does not exist, which is how missing area
            ' files are skipped.
            If Dir(FileName) <> "" Then
                ' The files are decoded as Shift_JIS, so text fields such as names and addresses
                ' keep their Japanese characters.
                sr = New System.IO.StreamReader(FileName, System.Text.Encoding.GetEncoding("shift_jis"))
                While Not sr.EndOfStream
                    strLine = sr.ReadLine()
                    strData = Split(strLine, ",")
                    ' UBound of the split array is the field count minus one, so this test selects
                    ' lines with four or fewer comma-separated values. An empty line splits into
                    ' one element and also counts as short.
                    If UBound(strData) < 4 Then
                        mlngRecCount = mlngRecCount + 1
                    End If
                    lngLineCounter = lngLineCounter + 1
                End While
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        Next
        ' Without at least one short line, the ReDim below would get an upper bound of -1, and
        ' long lines would have no key to inherit.
        If mlngRecCount < 1 Then
            Return False
        End If
        ' Long-line count is whatever is not short. The second pass places lines with the same
        ' UBound test, so the two counts agree with the number of lines stored.
        mlngRecCountN = lngLineCounter - mlngRecCount

        Try
            ' Sized exactly to the short-line count, with column indices 0 to mlngRecCount - 1.
            ReDim mstrUNDField(4, mlngRecCount - 1)
            ' The upper bound is mlngRecCountN, one column more than the long lines need. The
            ' writers stop at mlngRecCountN - 1, so that last column stays empty.
            ReDim mstrUNDNField(15, mlngRecCountN)
            inta = 0
            For inta = 0 To UBound(AreaName)
                FileName = inputFolder & "\" & AreaName(inta) & ".UND"
                If Dir(FileName) <> "" Then
                    sr = New System.IO.StreamReader(FileName, System.Text.Encoding.GetEncoding("shift_jis"))
                    ' Reset per file and, in this pass, raised only for short lines, so the line
                    ' number reported in the error message counts the short lines read so far in
                    ' the current file.
                    lngLineCounter = 0
                    While Not sr.EndOfStream
                        strLine = sr.ReadLine()
                        strData = Split(strLine, ",")
                        ' Second pass: the same short/long test as the counting pass. The indices
                        ' i (short) and m (long) are not reset between files, so rows from every
                        ' area are appended into one continuous table.
                        If UBound(strData) < 4 Then
                            ' Columns 0 to 3 are copied directly from the split fields. A short
                            ' line with fewer than four fields makes strData(3) throw, which the
                            ' Catch turns into the file-and-line error.
                            For intColCount = 0 To 4
                                If intColCount = 4 Then
                                    ' The key joins the first three fields with no separator; for
                                    ' example, "12,3,45,2" gives "12345".
                                    mstrUNDField(intColCount, i) = strData(0) & strData(1) & strData(2)
                                    ' Rows from the first area keep the plain key, while later
                                    ' areas get their index and an underscore as a prefix, for
                                    ' example "1_12345" for the second area. This keeps keys
                                    ' distinct when areas repeat the same codes. IIf evaluates
                                    ' both branches, which is harmless here.
                                    mstrUNDField(intColCount, i) = IIf(inta > 0, inta.ToString() & "_" & mstrUNDField(intColCount, i), mstrUNDField(intColCount, i))
                                Else
                                    mstrUNDField(intColCount, i) = strData(intColCount)
                                End If
                            Next intColCount
                            ' Advanced only after the key is stored, so i - 1 in the long-line
                            ' branch points at the most recent short line.
                            i = i + 1
                            lngLineCounter = lngLineCounter + 1
                        Else
                            ' Walks one slot past the last field so the inherited key can be
                            ' placed right after the line's own values.
                            For intFieldName = 0 To UBound(strData) + 1
                                ' The key goes into slot UBound + 1. That is slot 15, the one read
                                ' as KEYFLD, only when the line has exactly 15 fields. A line with
                                ' more than 15 fields overruns the 16 rows and throws.
                                If intFieldName = (UBound(strData) + 1) Then
                                    ' Links this long line to the short line read most recently,
                                    ' even across a file boundary. If a long line comes before any
                                    ' short line, i - 1 is -1 and the access throws.
                                    mstrUNDNField(intFieldName, m) = mstrUNDField(4, i - 1)
                                Else
                                    mstrUNDNField(intFieldName, m) = strData(intFieldName)
                                End If
                            Next intFieldName
                            m = m + 1
                        End If
                        intColCount = 0
                    End While
                    sr.Close()
                    sr.Dispose()
                    sr = Nothing
                End If
            Next inta

        Catch ex As Exception
            ' Builds the message from the current file name, the short-line count and the quoted
            ' raw line, then appends the original error text. The Finally block still closes the
            ' reader after this throw.
            Dim strMsg As String = "エラー：" & FileName & " (" & lngLineCounter.ToString() & "行)" & vbCrLf
            strMsg = strMsg & """" & strLine & """"
            Throw New System.Exception(strMsg + vbCrLf + ex.Message)
        Finally
            ' Releases the reader when an error leaves a file open. On the normal path each reader
            ' is already set to Nothing, so this does nothing.
            If Not sr Is Nothing Then
                sr.Close()
                sr.Dispose()
                sr = Nothing
            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Adds the schema for the short-line table: OBJECTID, then the four coded fields and KEYFLD,
    ''' in the same order as rows 0 to 4 of mstrUNDField. The writers look fields up by name, so
    ''' these names must match theirs exactly.
    ''' </summary>
    Public Sub SetFields_UND(ByVal pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit)

        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Name = "OBJECTID"
            .AliasName = "OBJECTID"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID
        End With
        pFieldsEdit.AddField(pField)


        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 5
            .Name = "MITEIOCODE"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 5
            .Name = "MITEIKCODE"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            ' KARICHIBAN is stored as text, so values are copied unchanged; longer values depend
            ' on how the table handles its 20-character limit.
            .Length = 20
            .Name = "KARICHIBAN"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 2
            .Name = "NUMCHIBAN"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            ' At 30 characters, KEYFLD has to hold the joined first three fields plus any area
            ' prefix such as "1_".
            .Length = 30
            .Name = "KEYFLD"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

    End Sub

    ''' <summary>
    ''' Adds the schema for the long-line table: OBJECTID, then 15 data fields and KEYFLD, in the
    ''' same order as rows 0 to 15 of mstrUNDNField. The names here are the ones that dBASE_UND2 and
    ''' dBASE_UND2_GDB look up.
    ''' </summary>
    Public Sub SetFields_UND2(ByVal pFieldsEdit As ESRI.ArcGIS.Geodatabase.IFieldsEdit)

        Dim pField As ESRI.ArcGIS.Geodatabase.IField
        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Name = "OBJECTID"
            .AliasName = "OBJECTID"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeOID
        End With
        pFieldsEdit.AddField(pField)


        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 5
            .Name = "OCODE"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 5
            .Name = "KCODE"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "ONAME"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "KNAME"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "CHIBAN"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 1
            .Name = "CONDITION"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "CHOUSAYM"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 2
            .Name = "CHIMOKU"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            ' CHISEKI is the only floating-point column, with precision 10 and scale 2. The
            ' writers fill it through CDbl.
            .Precision = 10
            .Scale = 2
            .Name = "CHISEKI"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "SHOYUCODE"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 50
            .Name = "SHOYUKANA"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 50
            .Name = "SHOYUSHA"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 20
            .Name = "ZIP"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Length = 80
            .Name = "ADDRESS"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            .Precision = 1
            .Name = "KYOUYUUSHA"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        pField = New ESRI.ArcGIS.Geodatabase.Field
        With CType(pField, ESRI.ArcGIS.Geodatabase.IFieldEdit)
            ' Same name and width as the KEYFLD of the short-line table, so rows of the two tables
            ' can be matched on this value.
            .Length = 30
            .Name = "KEYFLD"
            .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

    End Sub

    ''' <summary>
    ''' Writes one row per stored short line into a table built with SetFields_UND, using the cursor
    ''' the caller supplies. Empty numeric values become 0 and empty text becomes "". Insertion goes
    ''' through pCursor.InsertRow, and this routine does not call Flush.
    ''' </summary>
    Public Sub dBASE_UND(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal pCursor As ESRI.ArcGIS.Geodatabase.ICursor)

        Dim iID As Integer
        Dim i As Integer
        Dim intFieldF As Integer
        Dim pRowBuf As ESRI.ArcGIS.Geodatabase.IRowBuffer

        ' A single row buffer is reused for every insert. Each of the five fields is assigned on
        ' every pass, so no value carries over from the previous row.
        pRowBuf = pTable.CreateRowBuffer   ' 行オブジェクトの作成
        For i = 0 To mlngRecCount - 1

            ' Field indices are looked up by name on each pass, so the table's column order does
            ' not have to match the array rows.
            intFieldF = pRowBuf.Fields.FindField("MITEIOCODE")
            If mstrUNDField(0, i) <> "" Then
                ' The code is passed as a string; with Option Strict Off, the conversion to the
                ' integer field is left to the field's Value setter.
                pRowBuf.Value(intFieldF) = mstrUNDField(0, i)
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("MITEIKCODE")
            If mstrUNDField(1, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(1, i)
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("KARICHIBAN")
            If mstrUNDField(2, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(2, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("NUMCHIBAN")
            If mstrUNDField(3, i) <> "" Then
                ' CInt throws on a value that is not numeric. Because this runs outside any Try,
                ' the error goes straight to the caller after the rows already inserted.
                pRowBuf.Value(intFieldF) = CInt(mstrUNDField(3, i))
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("KEYFLD")
            If mstrUNDField(4, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(4, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            'フィーチャを挿入
            iID = pCursor.InsertRow(pRowBuf)

        Next i
    End Sub
    ''' <summary>
    ''' Same as dBASE_UND except that empty numeric fields are stored as DBNull rather than 0, so a
    ''' missing code stays distinguishable from a real zero. Text fields still receive "".
    ''' </summary>
    Public Sub dBASE_UND_GDB(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal pCursor As ESRI.ArcGIS.Geodatabase.ICursor)

        Dim iID As Integer
        Dim i As Integer
        Dim intFieldF As Integer
        Dim pRowBuf As ESRI.ArcGIS.Geodatabase.IRowBuffer

        pRowBuf = pTable.CreateRowBuffer   ' 行オブジェクトの作成
        For i = 0 To mlngRecCount - 1

            intFieldF = pRowBuf.Fields.FindField("MITEIOCODE")
            If mstrUNDField(0, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(0, i)
            Else
                ' DBNull is accepted here only if the target field allows nulls.
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("MITEIKCODE")
            If mstrUNDField(1, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(1, i)
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("KARICHIBAN")
            If mstrUNDField(2, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(2, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("NUMCHIBAN")
            If mstrUNDField(3, i) <> "" Then
                pRowBuf.Value(intFieldF) = CInt(mstrUNDField(3, i))
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("KEYFLD")
            If mstrUNDField(4, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDField(4, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            'フィーチャを挿入
            iID = pCursor.InsertRow(pRowBuf)

        Next i
    End Sub
    ''' <summary>
    ''' Writes one row per stored long line into a table built with SetFields_UND2, copying rows 0
    ''' to 15 of mstrUNDNField by field name. Empty numeric values become 0 and empty text becomes
    ''' "". The loop stops at mlngRecCountN - 1, so the extra column allocated by the reader is not
    ''' written.
    ''' </summary>
    Public Sub dBASE_UND2(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal pCursor As ESRI.ArcGIS.Geodatabase.ICursor)

        Dim iID As Integer
        Dim i As Integer
        Dim intFieldF As Integer
        Dim pRowBuf As ESRI.ArcGIS.Geodatabase.IRowBuffer

        ' As in dBASE_UND, one buffer is reused for every insert, and all 16 fields are set on
        ' every pass.
        pRowBuf = pTable.CreateRowBuffer   ' 行オブジェクトの作成
        For i = 0 To mlngRecCountN - 1

            intFieldF = pRowBuf.Fields.FindField("OCODE")
            If mstrUNDNField(0, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(0, i)
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("KCODE")
            If mstrUNDNField(1, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(1, i)
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("ONAME")
            If mstrUNDNField(2, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(2, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("KNAME")
            If mstrUNDNField(3, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(3, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("CHIBAN")
            If mstrUNDNField(4, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(4, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("CONDITION")
            If mstrUNDNField(5, i) <> "" Then
                ' CONDITION, CHIMOKU and KYOUYUUSHA go through CInt, which throws on text that is
                ' not numeric; CHISEKI below uses CDbl instead.
                pRowBuf.Value(intFieldF) = CInt(mstrUNDNField(5, i))
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("CHOUSAYM")
            If mstrUNDNField(6, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(6, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("CHIMOKU")
            If mstrUNDNField(7, i) <> "" Then
                pRowBuf.Value(intFieldF) = CInt(mstrUNDNField(7, i))
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("CHISEKI")
            If mstrUNDNField(8, i) <> "" Then
                ' CDbl parses with the current culture, so the decimal separator in the file has
                ' to match the machine's settings.
                pRowBuf.Value(intFieldF) = CDbl(mstrUNDNField(8, i))
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("SHOYUCODE")
            If mstrUNDNField(9, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(9, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("SHOYUKANA")
            If mstrUNDNField(10, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(10, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("SHOYUSHA")
            If mstrUNDNField(11, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(11, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("ZIP")
            If mstrUNDNField(12, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(12, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("ADDRESS")
            If mstrUNDNField(13, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(13, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("KYOUYUUSHA")
            If mstrUNDNField(14, i) <> "" Then
                pRowBuf.Value(intFieldF) = CInt(mstrUNDNField(14, i))
            Else
                pRowBuf.Value(intFieldF) = 0
            End If

            intFieldF = pRowBuf.Fields.FindField("KEYFLD")
            ' Row 15 carries the key inherited from the preceding short line, which lets each
            ' long-line row be joined to its short-line row through KEYFLD.
            If mstrUNDNField(15, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(15, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            'フィーチャを挿入
            iID = pCursor.InsertRow(pRowBuf)

        Next i
    End Sub

    ''' <summary>
    ''' Same as dBASE_UND2 except that the six numeric fields store DBNull when empty. Text fields
    ''' still store "", so only the numeric columns can end up null.
    ''' </summary>
    Public Sub dBASE_UND2_GDB(ByVal pTable As ESRI.ArcGIS.Geodatabase.ITable, ByVal pCursor As ESRI.ArcGIS.Geodatabase.ICursor)

        Dim iID As Integer
        Dim i As Integer
        Dim intFieldF As Integer
        Dim pRowBuf As ESRI.ArcGIS.Geodatabase.IRowBuffer

        pRowBuf = pTable.CreateRowBuffer   ' 行オブジェクトの作成
        For i = 0 To mlngRecCountN - 1

            intFieldF = pRowBuf.Fields.FindField("OCODE")
            If mstrUNDNField(0, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(0, i)
            Else
                ' Unlike the 0 written by dBASE_UND2, DBNull keeps "no code" apart from a code of
                ' zero in the output table.
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("KCODE")
            If mstrUNDNField(1, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(1, i)
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("ONAME")
            If mstrUNDNField(2, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(2, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("KNAME")
            If mstrUNDNField(3, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(3, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("CHIBAN")
            If mstrUNDNField(4, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(4, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("CONDITION")
            If mstrUNDNField(5, i) <> "" Then
                pRowBuf.Value(intFieldF) = CInt(mstrUNDNField(5, i))
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("CHOUSAYM")
            If mstrUNDNField(6, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(6, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("CHIMOKU")
            If mstrUNDNField(7, i) <> "" Then
                pRowBuf.Value(intFieldF) = CInt(mstrUNDNField(7, i))
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("CHISEKI")
            If mstrUNDNField(8, i) <> "" Then
                pRowBuf.Value(intFieldF) = CDbl(mstrUNDNField(8, i))
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("SHOYUCODE")
            If mstrUNDNField(9, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(9, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("SHOYUKANA")
            If mstrUNDNField(10, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(10, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("SHOYUSHA")
            If mstrUNDNField(11, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(11, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("ZIP")
            If mstrUNDNField(12, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(12, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("ADDRESS")
            If mstrUNDNField(13, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(13, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            intFieldF = pRowBuf.Fields.FindField("KYOUYUUSHA")
            If mstrUNDNField(14, i) <> "" Then
                pRowBuf.Value(intFieldF) = CInt(mstrUNDNField(14, i))
            Else
                pRowBuf.Value(intFieldF) = System.DBNull.Value
            End If

            intFieldF = pRowBuf.Fields.FindField("KEYFLD")
            If mstrUNDNField(15, i) <> "" Then
                pRowBuf.Value(intFieldF) = mstrUNDNField(15, i)
            Else
                pRowBuf.Value(intFieldF) = ""
            End If

            'フィーチャを挿入
            iID = pCursor.InsertRow(pRowBuf)

        Next i
    End Sub

End Module
