' Reads one header (.HED) text file per area into a shared module-level table and writes those
' values into geodatabase rows. SetFields_HED defines the target schema: an object ID plus ten
' columns in the same order as the comma-separated header values. GetHEDDataFromTxtFile must run
' first. It fills mstrHEDField with one column per area and checks that all areas share one
' coordinate system and one geodetic setting. dBASE_HED and dBASE_HED_GDB then read that table and
' insert one row per area; they differ only in what an empty numeric value becomes.
Imports ESRI.ArcGIS.Geodatabase

Public Module mdlHed
    ''' <summary>
    ''' Indexed as (field 0 to 9, area index). The first index follows the ten HED values and the
    ''' second the area's position in the name array given to GetHEDDataFromTxtFile, which resizes
    ''' it; both insert routines read it.
    ''' </summary>
    Dim mstrHEDField(9, 0) As String

    ''' <summary>
    ''' Fields are appended in HED column order, so value i of a header line matches the i-th field
    ''' added after OBJECTID. Integer fields set only a precision, string fields only a length, and
    ''' SAKUAREA is a double with precision 10 and scale 2.
    ''' </summary>
    Public Sub SetFields_HED(ByVal pFieldsEdit As IFieldsEdit)
        Dim pField As IField
        Dim pFieldEdit As IFieldEdit

        'OBJECTID field
        pField = New Field
        pFieldEdit = pField
        pFieldEdit.Name = "OBJECTID"
        pFieldEdit.AliasName = "OBJECTID"
        pFieldEdit.Type = esriFieldType.esriFieldTypeOID
        pFieldsEdit.AddField(pField)

        '"CITYCODE",5,0,"Number"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 5
            .Name = "CITYCODE"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        '"CITYNAME",50,0,"String"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 50
            .Name = "CITYNAME"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        '"COORDSYS",2,0,"Number"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 2
            .Name = "COORDSYS"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        '"CONVINFO",1,0,"Number"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "CONVINFO"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        '"SAKUSEISHA",50,0,"String"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 50
            .Name = "SAKUSEISHA"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        '"SAKUSEIYM",20,0,"String"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "SAKUSEIYM"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        '"CHIKUMEI",20,0,"String"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "CHIKUMEI"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)

        '"SAKUAREA",10,2,"Number"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 10
            .Scale = 2
            .Name = "SAKUAREA"
            .Type = esriFieldType.esriFieldTypeDouble
        End With
        pFieldsEdit.AddField(pField)

        '"SOKUCHI",1,0,"Number"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Precision = 1
            .Name = "SOKUCHI"
            .Type = esriFieldType.esriFieldTypeInteger
        End With
        pFieldsEdit.AddField(pField)

        '"VERSION",20,0,"String"
        pField = New Field
        pFieldEdit = pField
        With pFieldEdit
            .Length = 20
            .Name = "VERSION"
            .Type = esriFieldType.esriFieldTypeString
        End With
        pFieldsEdit.AddField(pField)
    End Sub

    ''' <summary>
    ''' Fills mstrHEDField from inputFolder\&lt;area&gt;.HED for every entry of AreaName and then
    ''' returns True; problems are raised as exceptions, never as a False result. intCoordSys and
    ''' intSokuchi are in/out: 0 means not yet known, so the first file sets them, while a nonzero
    ''' value passed in must match every file.
    ''' </summary>
    Public Function GetHEDDataFromTxtFile(ByVal inputFolder As String, ByVal AreaName() As String, ByRef intSokuchi As Integer, ByRef intCoordSys As Integer) As Boolean
        Dim strHEDReadValue As String
        Dim strReadValue() As String
        Dim i As Integer, j As Integer
        Dim strFile As String
        Dim FSread As System.IO.StreamReader '一行読込みの為のファイル読込オブジェクト

        ' ReDim without Preserve discards values from any earlier call; three area names give a 10
        ' by 3 array.
        ReDim mstrHEDField(9, UBound(AreaName))

        For j = 0 To UBound(AreaName)
            strFile = inputFolder & "\" & AreaName(j) & ".HED"
            ' When Dir finds no such file, the whole read stops with an exception naming the path.
            If Dir(strFile) = "" Then
                Throw New System.Exception("ファイル: " & strFile & "が見つかりません。")
            End If

            FSread = New System.IO.StreamReader(strFile, System.Text.Encoding.GetEncoding("shift_jis"))
            Try
            i = 0
            ' Every line overwrites the same column, so only the file's last line is kept. A line
            ' with fewer than ten values throws an index error, and extra values are ignored.
            Do While Not FSread.EndOfStream
                strHEDReadValue = FSread.ReadLine()
                strReadValue = Split(strHEDReadValue, ",")
                For i = 0 To 9
                    mstrHEDField(i, j) = strReadValue(i)
                Next
            Loop

            ' Column 2 holds the coordinate system. If the first file gives 9 and the second 10,
            ' the second file raises an exception saying the selected inputs differ.
            If intCoordSys <> 0 Then
                If intCoordSys <> CInt(mstrHEDField(2, j)) Then
                    Throw New System.Exception("複数選択した入力ファイルの座標系が異なっています。")
                End If
            Else
                intCoordSys = CInt(mstrHEDField(2, j))
            End If
            ' Column 8 holds the geodetic setting and is checked the same way; its message asks
            ' for separate conversion. A non-numeric value in either column makes CInt throw.
            If intSokuchi <> 0 Then
                If intSokuchi <> CInt(mstrHEDField(8, j)) Then
                    Throw New System.Exception("複数選択した入力ファイルの測地成果が異なっています。" & vbNewLine & _
                                                "個別に変換を行ってください。")
                End If
            Else
                intSokuchi = CInt(mstrHEDField(8, j))
            End If
            Finally
            ' Each file's reader is released even when one of the checks above throws.
            FSread.Close()
            FSread.Dispose()
            FSread = Nothing
            End Try
        Next
        GetHEDDataFromTxtFile = True
    End Function

    ''' <summary>
    ''' Inserts one row per area through pCursor, reading columns 0 to NumArea, so NumArea is the
    ''' last area index (count minus one), not the count. Empty numeric values are stored as 0 and
    ''' empty strings as an empty string. The cursor is neither flushed nor released here.
    ''' </summary>
    Public Sub dBASE_HED(ByVal pTable As ITable, ByVal pCursor As ICursor, ByVal NumArea As Integer)
        Dim pRowBuffer As IRowBuffer
        Dim intRet As Integer, intFID As Integer, i As Integer, j As Integer
        Dim pCompositeVertex As Integer

        ' One buffer is reused for every area; all ten fields are assigned on every pass, so no
        ' value carries over from the previous area.
        pRowBuffer = pTable.CreateRowBuffer

        For i = 0 To NumArea

            'フィールドが存在しないエラーを回避するためkeyFieldでフィールド検索
            pCompositeVertex = pRowBuffer.Fields.FindField("CITYCODE")
            ' A non-empty but non-numeric value makes the conversion throw and leaves the sub,
            ' after earlier areas have already been passed to InsertRow.
            If mstrHEDField(0, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CLng(mstrHEDField(0, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = 0
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("CITYNAME")
            If mstrHEDField(1, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(1, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("COORDSYS")
            If mstrHEDField(2, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CInt(mstrHEDField(2, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = 0
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("CONVINFO")
            If mstrHEDField(3, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CInt(mstrHEDField(3, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = 0
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SAKUSEISHA")
            If mstrHEDField(4, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(4, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SAKUSEIYM")
            If mstrHEDField(5, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(5, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("CHIKUMEI")
            If mstrHEDField(6, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(6, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SAKUAREA")
            If mstrHEDField(7, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CDbl(mstrHEDField(7, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = 0
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SOKUCHI")
            If mstrHEDField(8, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CInt(mstrHEDField(8, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = 0
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("VERSION")
            If mstrHEDField(9, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(9, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            ' Each call adds a row from the buffer's current values; the returned ID is not used.
            intRet = pCursor.InsertRow(pRowBuffer)
        Next i
    End Sub

    ''' <summary>
    ''' Same loop as dBASE_HED, except that the empty numeric columns CITYCODE, COORDSYS, CONVINFO,
    ''' SAKUAREA and SOKUCHI receive DBNull, so the table holds a null instead of 0. Empty string
    ''' columns still receive an empty string, and NumAreas is again the last area index.
    ''' </summary>
    Public Sub dBASE_HED_GDB(ByVal pTable As ITable, ByVal pCursor As ICursor, ByVal NumAreas As Integer)
        Dim pRowBuffer As IRowBuffer
        Dim intRet As Integer, FID As Integer, i As Integer, j As Integer
        Dim pCompositeVertex As Integer

        pRowBuffer = pTable.CreateRowBuffer

        For i = 0 To NumAreas

            'フィールドが空の場合はそのセルにnullをセット
            'フィールドが存在しないエラーを回避するためkeyFieldでフィールド検索
            pCompositeVertex = pRowBuffer.Fields.FindField("CITYCODE")
            If mstrHEDField(0, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CLng(mstrHEDField(0, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = System.DBNull.Value
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("CITYNAME")
            If mstrHEDField(1, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(1, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("COORDSYS")
            If mstrHEDField(2, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CInt(mstrHEDField(2, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = System.DBNull.Value
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("CONVINFO")
            If mstrHEDField(3, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CInt(mstrHEDField(3, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = System.DBNull.Value
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SAKUSEISHA")
            If mstrHEDField(4, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(4, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SAKUSEIYM")
            If mstrHEDField(5, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(5, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("CHIKUMEI")
            If mstrHEDField(6, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(6, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SAKUAREA")
            ' An empty SAKUAREA becomes null here but 0 in dBASE_HED.
            If mstrHEDField(7, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CDbl(mstrHEDField(7, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = System.DBNull.Value
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("SOKUCHI")
            If mstrHEDField(8, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CInt(mstrHEDField(8, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = System.DBNull.Value
            End If

            pCompositeVertex = pRowBuffer.Fields.FindField("VERSION")
            If mstrHEDField(9, i) <> "" Then
                pRowBuffer.Value(pCompositeVertex) = CStr(mstrHEDField(9, i))
            Else
                pRowBuffer.Value(pCompositeVertex) = ""
            End If

            intRet = pCursor.InsertRow(pRowBuffer)
        Next i
    End Sub
End Module
