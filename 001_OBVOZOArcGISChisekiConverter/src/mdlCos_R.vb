' Exports parcel records and their owner records from a geodatabase table pair into a Shift_JIS
' comma-separated text file. GetCOSAttributes walks the parcel table strFC row by row and writes
' one six-value line per parcel. Right after each parcel line it queries the companion table strFC
' & "_N" by KEYFLD and writes one eight-value line per matching owner. The workspace passed in
' must also implement IFeatureWorkspace and IWorkspace2, because both casts happen on entry.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Public Module mdlCos_R

    ''' <summary>
    ''' Returns False when either table is absent, when KEYFLD is missing from either table, or when
    ''' an exported column is missing from a row. In that last case the lines already written stay
    ''' in the file, because the writer is closed, not discarded. Conversion errors, such as a
    ''' non-numeric NUMRECORDS, propagate as exceptions.
    ''' </summary>
    Function GetCOSAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        Dim i As Integer, j As Integer
        Dim intKID As Integer, intRecord As Integer, intC As Integer, intK As Integer, intNum As Integer
        Dim FS As System.IO.StreamWriter
        Dim FC_D As ITable, FC_N As ITable
        Dim cuD As ICursor, cuN As ICursor
        Dim pRowD As IRow, pRowN As IRow
        Dim pIFWS As IFeatureWorkspace = GDBWorkspace
        Dim pIWS As IWorkspace2 = GDBWorkspace
        Dim readValue As String
        Dim qFilter As IQueryFilter = New QueryFilterClass

        ' Both tables are checked before anything is opened, so no output file is created when the
        ' pair is incomplete.
        If (pIWS.NameExists(esriDatasetType.esriDTTable, strFC) = False) Or (pIWS.NameExists(esriDatasetType.esriDTTable, strFC & "_N") = False) Then
            GetCOSAttributes = False
            Exit Function
        End If

        FC_D = pIFWS.OpenTable(strFC)
        FC_N = pIFWS.OpenTable(strFC & "_N")
        i = FC_D.RowCount(Nothing)
        j = FC_N.RowCount(Nothing)

        cuD = FC_D.Search(Nothing, False)
        cuN = FC_N.Search(Nothing, False)

        ' The first parcel row is also the first record written. KEYFLD is located from the table
        ' fields, so either table may be empty.
        pRowD = cuD.NextRow
        pRowN = cuN.NextRow
        intKID = FC_D.FindField("KEYFLD")
        Dim intKIDN As Integer = FC_N.FindField("KEYFLD")
        ' The cursors are released here by hand because this exit comes before the Try whose
        ' Finally would otherwise release them.
        If intKID = -1 Or intKIDN = -1 Then
            GetCOSAttributes = False
            If System.Runtime.InteropServices.Marshal.IsComObject(cuD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cuD)
            If System.Runtime.InteropServices.Marshal.IsComObject(cuN) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cuN)
            Exit Function
        End If
        ' The full-table owner cursor is freed because each parcel opens its own filtered cursor
        ' below.
        If System.Runtime.InteropServices.Marshal.IsComObject(cuN) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cuN)
        cuN = Nothing
        ' Append is False, so an existing file at strPath is overwritten; the file is only created
        ' once both key fields have been found.
        FS = New System.IO.StreamWriter(strPath, False, System.Text.Encoding.GetEncoding("shift_jis"))
        Try

        While Not pRowD Is Nothing
            readValue = ""
            ' Fields are looked up by name on every row; a missing one leaves intC at -1, which
            ' ends the export and makes the function return False.
            intC = pRowD.Fields.FindField("OCODE")
            If intC = -1 Then
                Exit While
            End If
            If Not IsDBNull(pRowD.Value(intC)) Then
                readValue = readValue + Trim(CStr(pRowD.Value(intC)))
            End If
            readValue = readValue + ","

            intC = pRowD.Fields.FindField("KCODE")
            If intC = -1 Then
                Exit While
            End If
            If Not IsDBNull(pRowD.Value(intC)) Then
                readValue = readValue + Trim(CStr(pRowD.Value(intC)))
            End If
            readValue = readValue + ","

            intC = pRowD.Fields.FindField("ONAME")
            If intC = -1 Then
                Exit While
            End If
            If Not IsDBNull(pRowD.Value(intC)) Then
                readValue = readValue + Trim(CStr(pRowD.Value(intC)))
            End If
            readValue = readValue + ","

            intC = pRowD.Fields.FindField("KNAME")
            If intC = -1 Then
                Exit While
            End If
            If Not IsDBNull(pRowD.Value(intC)) Then
                readValue = readValue + Trim(CStr(pRowD.Value(intC)))
            End If
            readValue = readValue + ","

            intC = pRowD.Fields.FindField("CHIBAN")
            If intC = -1 Then
                Exit While
            End If
            If Not IsDBNull(pRowD.Value(intC)) Then
                readValue = readValue + Trim(CStr(pRowD.Value(intC)))
            End If
            readValue = readValue + ","

            ' NUMRECORDS is written with no trailing comma, so a parcel line holds six values. Its
            ' value also caps how many owner lines follow, and a null leaves intNum at 0.
            intC = pRowD.Fields.FindField("NUMRECORDS")
            If intC = -1 Then
                Exit While
            End If
            intNum = 0
            If Not IsDBNull(pRowD.Value(intC)) Then
                readValue = readValue + Trim(CStr(pRowD.Value(intC)))
                intNum = CInt(Trim(CStr(pRowD.Value(intC))))
            End If

            FS.WriteLine(readValue)
            readValue = ""
            '必要なフィールドを読んで書き出し処理
            qFilter.WhereClause = "KEYFLD = '" & Replace(CStr(pRowD.Value(intKID)), "'", "''") & "'"
            cuN = FC_N.Search(qFilter, False)
            pRowN = cuN.NextRow
            intK = 0
            Do While Not pRowN Is Nothing
                readValue = ""
                ' Rows from the filter are compared again as strings; a differing row is skipped
                ' without counting toward intK.
                If CStr(pRowD.Value(intKID)) = CStr(pRowN.Value(intKIDN)) Then
                    intC = pRowN.Fields.FindField("SHOYUCODE")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    intC = pRowN.Fields.FindField("SHOYUKANA")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    intC = pRowN.Fields.FindField("SHOYUSHA")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    intC = pRowN.Fields.FindField("ZIP")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    intC = pRowN.Fields.FindField("SHOYUADD")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    intC = pRowN.Fields.FindField("BUNSHI")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    intC = pRowN.Fields.FindField("BUNBO")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If
                    readValue = readValue + ","

                    ' REMARKS is last and gets no trailing comma, which gives eight values per
                    ' owner line.
                    intC = pRowN.Fields.FindField("REMARKS")
                    If intC = -1 Then
                        Exit Do
                    End If
                    If Not IsDBNull(pRowN.Value(intC)) Then
                        readValue = readValue + Trim(CStr(pRowN.Value(intC)))
                    End If

                    FS.WriteLine(readValue)
                    readValue = ""
                    intK = intK + 1
                End If
                ' The check only runs after a row has been handled, so intNum 0 never matches and
                ' every matching owner row is written. With intNum 2 and three matching rows, intK
                ' reaches 2 after the second line and the third row is never read.
                If intK = intNum Then
                    intK = 0
                    pRowN = Nothing
                Else
                    pRowN = cuN.NextRow
                End If
            Loop
            '書きだし処理終了
            If intC = -1 Then
                Exit While
            End If
            If intRecord > i - 1 Then
                pRowD = Nothing
            End If
            ' Each per-parcel cursor is released before the next parcel opens a new one.
            If Not cuN Is Nothing Then
                If System.Runtime.InteropServices.Marshal.IsComObject(cuN) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cuN)
                cuN = Nothing
            End If
            pRowD = cuD.NextRow
            intRecord = intRecord + 1
        End While

        Finally
        ' Runs on both normal exit and exceptions, closing the file and releasing the parcel
        ' cursor and any owner cursor still held.
        FS.Close()
        FS.Dispose()
        FS = Nothing

        If Not cuD Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(cuD) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cuD)
            cuD = Nothing
        End If
        If Not cuN Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(cuN) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(cuN)
            cuN = Nothing
        End If
        End Try

        ' intC becomes -1 only through a failed name lookup. A complete pass therefore yields
        ' True, and so does an empty parcel table, since intC then keeps its initial 0 and the
        ' file is left empty.
        GetCOSAttributes = IIf(intC = -1, False, True)

    End Function
End Module
