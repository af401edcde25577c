' Loads comma-separated .COS text files, one per area name, into two module-level string tables,
' then writes those tables as rows to ArcGIS tables. GetCOSDataFromTxtFile reads every file twice.
' The first pass counts parcel lines (fewer than seven fields) and owner lines (seven or more).
' The second pass sizes and fills mstrCOSField and mstrCOSNField, and links each owner row to the
' parcel line above it through a shared key. SetFields_COS and SetFields_COS2 build the matching
' field sets. The dBASE_ writers copy the stored rows into a table through a cursor, and the _GDB
' variants write DBNull instead of 0 for empty numbers, so GetCOSDataFromTxtFile must run before
' any writer.
Option Strict Off
Option Explicit On
Imports ESRI.ArcGIS.Geodatabase

Public Module mdlCos
	
	''' <summary>
	''' Number of parcel lines (at most six fields) found by the last load; it is the column count
	''' of mstrCOSField and the number of rows dBASE_COS and dBASE_COS_GDB write.
	''' </summary>
	Private mlngRecCount As Integer '地図空間جЖِݒ
	''' <summary>
	''' Number of owner lines found by the last load, worked out as all lines minus parcel lines; it
	''' is the number of rows dBASE_COS2 and dBASE_COS2_GDB write.
	''' </summary>
	Dim mlngRecCountN As Integer '所有者لݒ 	valueݒ
	''' <summary>
	''' Parcel table with the field index first and the record index second: rows 0 to 5 hold the
	''' six fields of a line and row 6 holds the built key. It has a single column until a load
	''' resizes it.
	''' </summary>
	Dim mstrCOSField(6, 0) As String '地図空間جЖُ֒وi6التj
	''' <summary>
	''' Owner table in the same layout: rows 0 to 7 hold the line's fields in order, and row 8 holds
	''' the key of the parcel the owner belongs to, which is written to KEYFLD.
	''' </summary>
	Dim mstrCOSNField(8, 0) As String ''所有者لX֒ (8التj
	
    '''=========================================================================
    '''<sammary>
    ''' 地図空間جЖُ֒COSJ
    ''' </sammary>
    ''' <param name="inputFolder">ƂXtHf["\"pX̂</param>
    ''' <param name="AreaName">CɎ擾ش둯̔z</param>
    ''' <returns>Trueӂ֒擾ɂꍇ
    ''' Falseӂ֒擾ł΂ꍇ</returns>
    ''' <remarks></remarks>
    Public Function GetCOSDataFromTxtFile(inputFolder As String, AreaName() As String) As Boolean
		' Returns False when no file has a parcel line. A failure in the second pass throws an
		' exception whose message names the file, the number of lines already read from it and the
		' raw failing line. Area files that don't exist are skipped, so a list with some missing
		' files still loads.
		Dim StrReader As System.IO.StreamReader
		Dim MyTextFile As String
		Dim CosData As String
		Dim RecCount As Integer
		Dim RecCountN As Integer
		Dim WKCOS() As String
		' cosCnt counts the lines read from the current file, is reset for each file and only
		' feeds the error message.
		Dim cosCnt As Integer
		' cosIdx and cosNIdx start at 0 on each call and carry on across files, so the records
		' from every area sit in one table in file order.
		Dim cosIdx As Integer
		Dim cosNIdx As Integer
		Dim i As Integer
		Dim n As Integer

		MyTextFile = ""
		CosData = ""
		StrReader = Nothing
		' Both counts are reset at the start of a call, so a call that returns False leaves every
		' writer loop with nothing to write.
		mlngRecCount = 0
		RecCountN = 0
		mlngRecCountN = 0
		' The first pass only counts lines, so the arrays can be sized once before they are
		' filled.
		For RecCount = 0 To UBound(AreaName)
            MyTextFile = inputFolder & "\" & AreaName(RecCount) & ".COS"
            ' Dir returns an empty string when no file matches, so a missing area file is skipped
            ' in both passes.
            If Dir(MyTextFile) <> "" Then
                StrReader = New System.IO.StreamReader(MyTextFile, System.Text.Encoding.GetEncoding("shift_jis"))

                Do While Not StrReader.EndOfStream
                    CosData = StrReader.ReadLine
                    WKCOS = Split(CosData, ",")
                    ' A line with at most six comma fields (UBound below 6) is a parcel line and a
                    ' longer one is an owner line. The second pass uses the same test, so the
                    ' counts and the fill agree as long as the files don't change between passes.
                    If UBound(WKCOS) < 6 Then
                        mlngRecCount = mlngRecCount + 1
                    End If
                    RecCountN = RecCountN + 1
                Loop
                StrReader.Close()
                StrReader.Dispose()
                StrReader = Nothing
            End If
        Next

        If mlngRecCount < 1 Then GetCOSDataFromTxtFile = False : Exit Function
        ' For example, 10 lines in all with 3 parcel lines gives 7 owner lines.
        mlngRecCountN = RecCountN - mlngRecCount

        Dim nByte As String

        Try
            ' The parcel columns are sized exactly to the count, so indices run from 0 to
            ' mlngRecCount - 1.
            ReDim mstrCOSField(6, mlngRecCount - 1)
            ReDim mstrCOSNField(8, mlngRecCountN)
            RecCount = 0
            ' The second pass reads the same files in the same order as the counting pass.
            For RecCount = 0 To UBound(AreaName)
                MyTextFile = inputFolder & "\" & AreaName(RecCount) & ".COS"
                If Dir(MyTextFile) <> "" Then
                    StrReader = New System.IO.StreamReader(MyTextFile, System.Text.Encoding.GetEncoding("shift_jis"))
                    cosCnt = 0
                    Do While Not StrReader.EndOfStream
                        CosData = StrReader.ReadLine()
                        WKCOS = Split(CosData, ",")
                        If UBound(WKCOS) < 6 Then
                            ' A parcel line must have exactly six fields because indices 0 to 5
                            ' are read; a shorter line raises an index error, which the Catch
                            ' wraps.
                            For i = 0 To 6 '˗ސ͕6
                                If i = 6 Then
                                    ' The key is field 0, field 1 and field 4 joined with no
                                    ' separator. For example, "12,3,a,b,45-1,2" gives "12345-1",
                                    ' and the same line in the area at index 1 gives "1_12345-1".
                                    ' The prefix uses the position in AreaName rather than the
                                    ' number of files found, so a missing first file doesn't shift
                                    ' it.
                                    mstrCOSField(i, cosIdx) = WKCOS(0) & WKCOS(1) & WKCOS(4)
                                    ' For every area after the first, the key gets the area index
                                    ' and an underscore in front, as in ATR. Keys from the first
                                    ' area stay bare.
                                    mstrCOSField(i, cosIdx) = IIf((RecCount > 0), RecCount.ToString + "_" + mstrCOSField(i, cosIdx), mstrCOSField(i, cosIdx))
                                Else
                                    mstrCOSField(i, cosIdx) = WKCOS(i)
                                End If
                            Next
                            ' cosIdx moves on only after a parcel row is complete, so cosIdx - 1
                            ' in the owner branch points at the most recently stored parcel.
                            cosIdx = cosIdx + 1
                        Else
                            ' The owner's fields go into rows 0 up to its last index, and the
                            ' parcel key goes into row 8 (KEYFLD), or the next row when that is
                            ' later. With seven fields REMARKS stays empty. With more than eight,
                            ' the index runs past row 8 and the wrapped error is raised.
                            For n = 0 To UBound(WKCOS) + 1
                                If n = UBound(WKCOS) + 1 Then
                                    ' The key comes from the last parcel row stored, so an owner
                                    ' line belongs to the nearest parcel line above it, which may
                                    ' be in an earlier file. An owner line that comes before any
                                    ' parcel line gives index -1 and raises the wrapped error.
                                    mstrCOSNField(Math.Max(n, 8), cosNIdx) = mstrCOSField(6, cosIdx - 1)
                                Else
                                    mstrCOSNField(n, cosNIdx) = WKCOS(n)
                                End If
                            Next
                            cosNIdx = cosNIdx + 1
                        End If
                        i = 0
                        cosCnt = cosCnt + 1
                    Loop
                    StrReader.Close()
                    StrReader.Dispose()
                    StrReader = Nothing
                End If
            Next
        Catch ex As Exception
            ' cosCnt holds the number of lines finished in the current file, which is the
            ' zero-based position of the failing line. The new exception keeps only the message of
            ' the original one.
            nByte = "エラー：" & MyTextFile & " (" & cosCnt.ToString & "行)" & vbCrLf
            nByte &= """" & CosData & """"
            Throw New Exception(nByte & vbCrLf & ex.Message)
        Finally
            ' Closes the reader when an exception left it open; on the normal path it is already
            ' Nothing by this point.
            If Not (StrReader Is Nothing) Then
                StrReader.Close()
                StrReader.Dispose()
                StrReader = Nothing
            End If
        End Try
        ' This is reached only when every file was read without an exception.
        GetCOSDataFromTxtFile = True
    End Function
    '''=========================================================================
    ''' <summary>
    ''' COSǍّ̏```````````^OӂɍsĂA^Oӂ͖{
    ''' </summary>
    ''' <param name="pFieldsEdit"></param>
    ''' <remarks></remarks>
    Public Sub SetFields_COS(ByVal pFieldsEdit As IFieldsEdit)
		' Adds the parcel table's fields: an OID, one field for each parcel row that dBASE_COS
		' reads, and KEYFLD last with 40 characters for the built key. The writers look up fields
		' by name, so the names here must match theirs.
		Dim pField As IField
		Dim pFieldEdit As IFieldEdit
		
        '`OID
        pField = New Field
        pFieldEdit = pField ''''
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
		pFieldsEdit.AddField(pField)

        'ӌ_Bԁدٻ̐̍ߎ_R[h
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            ' Integer fields set Precision, while text fields set Length instead.
            .Precision = 5
            .Name = "OCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        'ُ̕ZLܰޏZiINTEGERj
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Precision = 5
            .Name = "KCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
		pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 20
            .Name = "ONAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)

        pField = New Field
        pFieldEdit = pField  ''''
        With pFieldEdit
            .Length = 20
            .Name = "KNAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'n
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 20
            .Name = "CHIBAN"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'R[h
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Precision = 3
            .Name = "NUMRECORDS"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
		pFieldsEdit.AddField(pField)
		
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 40
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
		
	End Sub
	'''=========================================================================
	''' <summary>
	''' جЖ[h̑ (ؑްOŪݏσt@CìĞʂɑΉ)
	''' </summary>
	''' <param name="pFieldsEdit"></param>
	''' <remarks></remarks>
	Public Sub SetFields_COS2(ByVal pFieldsEdit As IFieldsEdit)
		' Adds the owner table's fields. KEYFLD has the same name and length as in SetFields_COS,
		' so owner rows can be matched to parcel rows by key.
		Dim pField As IField
		Dim pFieldEdit As IFieldEdit
		
		'`OID
        pField = New Field
        pFieldEdit = pField ''''
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
		pFieldsEdit.AddField(pField)
		
		'L҂L̐ߎ_R[h
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 20
            .Name = "SHOYUCODE"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'L҃Ji
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 50
            .Name = "SHOYUKANA"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'L@l/
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 50
            .Name = "SHOYUSHA"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'ZbgR[h
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 20
            .Name = "ZIP"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'L҂̏Z
        pField = New Field
        pFieldEdit = pField  ''''
        With pFieldEdit
            .Length = 80
            .Name = "SHOYUADD"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
		
		'q() ̂qSHORT
        pField = New Field
        pFieldEdit = pField  ''''
        With pFieldEdit
            ' BUNSHI and BUNBO are integer fields, and the writers convert their text with CType
            ' to Long.
            .Precision = 3
            .Name = "BUNSHI"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
		pFieldsEdit.AddField(pField)
		
		'() ̂SHORT
        pField = New Field
        pFieldEdit = pField   ''''
        With pFieldEdit
            .Precision = 3
            .Name = "BUNBO"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
		pFieldsEdit.AddField(pField)

        ' REMARKS takes row 7, which is filled only from owner lines with eight fields.
        pField = New Field
        pFieldEdit = pField ''''
        With pFieldEdit
            .Length = 50
            .Name = "REMARKS"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        'ᔻʂ̃L[t
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 40
            .Name = "KEYFLD"
            .Type = esriFieldType.esriFieldTypeString
        End With
		pFieldsEdit.AddField(pField)
	End Sub
	'''=========================================================================
	''' <summary>
	''' COS^Ώۂւ̃CŜݒ
	''' </summary>
	''' <param name="pTable">COS^Ώۂ̃eʐM^</param>
	''' <param name="pCursor">COS^Ώۂւ̃[ăJ</param>
    ''' <remarks></remarks>
    Public Sub dBASE_COS(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Writes one row for each stored parcel line into a table built with SetFields_COS. The
        ' loop's i is this same I, since VB names ignore case. One row buffer is reused for every
        ' insert, and each pass sets every field, so no value from the previous row carries over.
        Dim I As Integer
        Dim lId As Integer
        Dim pRowBuffer As IRowBuffer
        Dim FldIndex As Integer = 0
        pRowBuffer = pTable.CreateRowBuffer
        For i = 0 To mlngRecCount - 1
            FldIndex = pRowBuffer.Fields.FindField("OCODE")
            ' Empty numeric text is written as 0 here, while non-numeric text makes CType throw.
            If mstrCOSField(0, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSField(0, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = 0
            End If
            FldIndex = pRowBuffer.Fields.FindField("KCODE")
            If mstrCOSField(1, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSField(1, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = 0
            End If
            FldIndex = pRowBuffer.Fields.FindField("ONAME")
            If mstrCOSField(2, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(2, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("KNAME")
            If mstrCOSField(3, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(3, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("CHIBAN")
            If mstrCOSField(4, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(4, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("NUMRECORDS")
            If mstrCOSField(5, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSField(5, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = 0
            End If
            FldIndex = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrCOSField(6, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(6, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            ' Each call inserts a row holding the buffer's current values, so the buffer can be
            ' refilled for the next record.
            lId = pCursor.InsertRow(pRowBuffer)
        Next
	End Sub
    '''=========================================================================
    ''' <summary>
    ''' COSGDB^Ώۂւ̃CŜݒ
    ''' </summary>
    ''' <param name="pTable">COS^Ώۂ̃eʐM^</param>
    ''' <param name="pCursor">COS^Ώۂւ̃[ăJ</param>
    ''' <remarks></remarks>
    Public Sub dBASE_COS_GDB(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Works the same way as dBASE_COS, except that empty OCODE, KCODE and NUMRECORDS become
        ' DBNull rather than 0; empty text still becomes an empty string.
        Dim I As Integer
        Dim lId As Integer
        Dim pRowBuffer As IRowBuffer
        Dim FldIndex As Integer = 0
        pRowBuffer = pTable.CreateRowBuffer

        For i = 0 To mlngRecCount - 1
            FldIndex = pRowBuffer.Fields.FindField("OCODE")
            If mstrCOSField(0, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSField(0, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = System.DBNull.Value
            End If
            FldIndex = pRowBuffer.Fields.FindField("KCODE")
            If mstrCOSField(1, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSField(1, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = System.DBNull.Value
            End If
            FldIndex = pRowBuffer.Fields.FindField("ONAME")
            If mstrCOSField(2, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(2, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("KNAME")
            If mstrCOSField(3, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(3, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("CHIBAN")
            If mstrCOSField(4, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(4, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("NUMRECORDS")
            If mstrCOSField(5, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSField(5, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = System.DBNull.Value
            End If
            FldIndex = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrCOSField(6, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSField(6, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            lId = pCursor.InsertRow(pRowBuffer)
        Next
    End Sub

    '''=========================================================================
    ''' <summary>
    ''' COSZbg (ؑްOŪݏσt@CìĞʂɑΉ)
    ''' </summary>
    ''' <param name="pTable">COS^Ώۂ̃eʐM^</param>
    ''' <param name="pCursor">COS^Ώۂւ̃[ăJ</param>
    ''' <remarks></remarks>
    Public Sub dBASE_COS2(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Writes one row for each owner line into a table built with SetFields_COS2, reusing one
        ' row buffer as dBASE_COS does, and writes 0 for empty BUNSHI and BUNBO.
        Dim I As Integer
        Dim lId As Integer
        Dim pRowBuffer As IRowBuffer
        Dim FldIndex As Integer = 0
        pRowBuffer = pTable.CreateRowBuffer
        For i = 0 To mlngRecCountN - 1
            FldIndex = pRowBuffer.Fields.FindField("SHOYUCODE")
            If mstrCOSNField(0, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(0, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("SHOYUKANA")
            If mstrCOSNField(1, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(1, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("SHOYUSHA")
            If mstrCOSNField(2, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(2, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("ZIP")
            If mstrCOSNField(3, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(3, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("SHOYUADD")
            If mstrCOSNField(4, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(4, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("BUNSHI")
            If mstrCOSNField(5, i) <> "" Then
                ' Non-numeric text in the fraction fields makes CType throw, which stops the loop
                ' partway through the rows.
                pRowBuffer.Value(FldIndex) = CType(mstrCOSNField(5, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = 0
            End If
            FldIndex = pRowBuffer.Fields.FindField("BUNBO")
            If mstrCOSNField(6, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSNField(6, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = 0
            End If
            FldIndex = pRowBuffer.Fields.FindField("REMARKS")
            If mstrCOSNField(7, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(7, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If

            FldIndex = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrCOSNField(8, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(8, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            lId = pCursor.InsertRow(pRowBuffer)
        Next
    End Sub

    '''=========================================================================
    ''' <summary>
    ''' COSZbg (ؑްOŪݏσt@CìĞʂɑΉ)
    ''' </summary>
    ''' <param name="pTable">COS^Ώۂ̃eʐM^</param>
    ''' <param name="pCursor">COS^Ώۂւ̃[ăJ</param>
    ''' <remarks></remarks>
    Public Sub dBASE_COS2_GDB(ByVal pTable As ITable, ByVal pCursor As ICursor)
        ' Works the same way as dBASE_COS2, except that empty BUNSHI and BUNBO become DBNull
        ' rather than 0.
        Dim I As Integer
        Dim lId As Integer
        Dim pRowBuffer As IRowBuffer
        Dim FldIndex As Integer = 0
        pRowBuffer = pTable.CreateRowBuffer

        For i = 0 To mlngRecCountN - 1
            FldIndex = pRowBuffer.Fields.FindField("SHOYUCODE")
            If mstrCOSNField(0, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(0, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("SHOYUKANA")
            If mstrCOSNField(1, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(1, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("SHOYUSHA")
            If mstrCOSNField(2, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(2, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("ZIP")
            If mstrCOSNField(3, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(3, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("SHOYUADD")
            If mstrCOSNField(4, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(4, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            FldIndex = pRowBuffer.Fields.FindField("BUNSHI")
            If mstrCOSNField(5, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSNField(5, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = System.DBNull.Value
            End If
            FldIndex = pRowBuffer.Fields.FindField("BUNBO")
            If mstrCOSNField(6, i) <> "" Then
                pRowBuffer.Value(FldIndex) = CType(mstrCOSNField(6, i), Long)
            Else
                pRowBuffer.Value(FldIndex) = System.DBNull.Value
            End If
            FldIndex = pRowBuffer.Fields.FindField("REMARKS")
            If mstrCOSNField(7, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(7, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If

            FldIndex = pRowBuffer.Fields.FindField("KEYFLD")
            If mstrCOSNField(8, i) <> "" Then
                pRowBuffer.Value(FldIndex) = mstrCOSNField(8, i)
            Else
                pRowBuffer.Value(FldIndex) = ""
            End If
            lId = pCursor.InsertRow(pRowBuffer)
        Next
    End Sub

End Module
