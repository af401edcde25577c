' Exports a geodatabase point feature class to a Shift_JIS comma-separated text file, one line per
' row. GetTCPAttributes checks that the class exists, then opens it twice: as a table for
' attributes and as a feature class for point shapes. It advances both cursors together, pairing
' each row's attributes with the point from the same position in the feature cursor. Each line
' holds a point-name field, then the Y, X and Z coordinates, then six attribute fields.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Imports System.IO
Imports System.Text

Public Module mdlTcp_R

    ''' <summary>
    ''' Returns False if the class is absent or any expected field is missing from a row. In the
    ''' missing-field case, the file is still written and holds only the lines finished before the
    ''' missing field was found.
    ''' </summary>
    Function GetTCPAttributes(ByVal strPath As String, ByVal strFC As String, ByRef GDBWorkspace As IWorkspace) As Boolean
        Dim fWorkspace As IFeatureWorkspace
        Dim wWorkspace As IWorkspace2
        Dim Pnt As IPoint
        Dim FC As IFeatureClass
        Dim FCL As IFeatureLayer
        Dim TCPTable As ITable
        Dim RowCount As Integer
        Dim Count As Integer
        Dim TCPFields As IFields
        Dim TCPRows As ICursor
        Dim TCPRow As IRow
        Dim TCPFeatureCursor As IFeatureCursor
        Dim TCPFeature As IFeature
        Dim FieldIndex As Integer
        Dim FieldCount As Integer
        Dim objSW As StreamWriter
        Dim strLine As String
        Dim strWork As String

        '「TCP」クラスが存在するか調べる
        wWorkspace = CType(GDBWorkspace, IWorkspace2)
        ' Checking with NameExists first means a missing class returns False before anything is
        ' opened, so no output file is created or truncated.
        If Not wWorkspace.NameExists(esriDatasetType.esriDTFeatureClass, strFC) Then
            Return False
        End If
        'フィーチャーワークスペースを開く
        fWorkspace = CType(GDBWorkspace, IFeatureWorkspace)

        '属性テーブルのオープン
        TCPTable = CType(fWorkspace.OpenTable(strFC), ITable)
        RowCount = TCPTable.RowCount(Nothing)
        ' Two independent cursors scan the same class. The attribute-to-shape pairing relies on
        ' both yielding rows in the same order.
        TCPRows = TCPTable.Search(Nothing, False)

        '新しいレイヤーの作成
        FCL = New FeatureLayer
        ' The layer serves only as a holder for the opened feature class.
        FCL.FeatureClass = CType(fWorkspace.OpenFeatureClass(strFC), IFeatureClass)
        FC = FCL.FeatureClass
        TCPFeatureCursor = FC.Search(Nothing, False)
        TCPFeature = TCPFeatureCursor.NextFeature

        TCPFields = TCPTable.Fields
        FieldCount = TCPFields.FieldCount

        '行をまわす
        TCPRow = TCPRows.NextRow
        ' Passing False for append overwrites any existing file at strPath.
        objSW = New StreamWriter(strPath, False, Encoding.GetEncoding("shift_jis"))

        Do While (Not (TCPRow Is Nothing))
            strLine = ""
            Pnt = CType(TCPFeature.Shape, IPoint)
            '===================================
            ' 図根点
            '===================================
            FieldIndex = TCPRow.Fields.FindField("ZUKONTEN")
            ' Field positions are looked up again for every row. A missing field ends the loop
            ' with the current line unwritten, and leaves FieldIndex at -1 for the return value.
            If FieldIndex = -1 Then
                Exit Do
            End If
            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                ' Null values become empty fields, and Trim strips surrounding blanks from
                ' non-null ones.
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            strLine = strLine & ","
            ' Coordinates are written in Y, X, Z order. A feature with no shape leaves all three
            ' empty.
            If Pnt Is Nothing Then
                strLine = strLine & ",,,"
            Else
            strWork = CStr(Pnt.Y)
            ' Each coordinate is converted with CStr and handed to AddScaleForCoords together with
            ' the line being built. The coordinates are taken in the order Y, X, Z.
            Call AddScaleForCoords(strWork, strLine)
            strWork = CStr(Pnt.X)
            Call AddScaleForCoords(strWork, strLine)
            strWork = CStr(Pnt.Z)
            Call AddScaleForCoords(strWork, strLine)
            End If

            '===================================
            ' 種別
            '===================================
            FieldIndex = TCPRow.Fields.FindField("SHUBETSU")
            If FieldIndex = -1 Then
                Exit Do
            End If

            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            strLine = strLine & ","

            '===================================
            ' 等級次数
            '===================================
            FieldIndex = TCPRow.Fields.FindField("TOUKYUJISU")
            If FieldIndex = -1 Then
                Exit Do
            End If
            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            strLine = strLine & ","

            '===================================
            ' 標識記号
            '===================================
            FieldIndex = TCPRow.Fields.FindField("HYOUSHIKIK")
            If FieldIndex = -1 Then
                Exit Do
            End If
            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            strLine = strLine & ","

            '===================================
            ' 材質構造
            '===================================
            FieldIndex = TCPRow.Fields.FindField("ZAISHITSUK")
            If FieldIndex = -1 Then
                Exit Do
            End If
            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            strLine = strLine & ","

            '===================================
            ' 測量年月
            '===================================
            FieldIndex = TCPRow.Fields.FindField("SOKURYOUYM")
            If FieldIndex = -1 Then
                Exit Do
            End If
            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            strLine = strLine & ","
            '===================================
            ' 測定方法
            '===================================
            FieldIndex = TCPRow.Fields.FindField("SOKUTEIHOU")
            If FieldIndex = -1 Then
                Exit Do
            End If
            If IsDBNull(TCPRow.Value(FieldIndex)) = False Then
                ' The last field gets no trailing comma. For example, a row with every attribute
                ' null after the name "P1" produces "P1," followed by the coordinate text and then
                ' five commas.
                strLine = strLine & Trim(CStr(TCPRow.Value(FieldIndex)))
            End If
            objSW.WriteLine(strLine)
            Count = Count + 1
            ' For example, with RowCount 3, the third written line makes Count 3, which is greater
            ' than 2. The loop then exits without advancing either cursor again.
            If Count > RowCount - 1 Then
                Exit Do
            End If
            TCPRow = TCPRows.NextRow
            TCPFeature = TCPFeatureCursor.NextFeature
        Loop
        ' Closing the writer flushes the buffered Shift_JIS text to disk.
        objSW.Close()
        objSW.Dispose()
        objSW = Nothing

        If Not TCPRows Is Nothing Then
            ' The COM cursors are released explicitly rather than left for garbage collection.
            If System.Runtime.InteropServices.Marshal.IsComObject(TCPRows) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TCPRows)
            TCPRows = Nothing
        End If

        If Not TCPFeatureCursor Is Nothing Then
            If System.Runtime.InteropServices.Marshal.IsComObject(TCPFeatureCursor) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(TCPFeatureCursor)
            TCPFeatureCursor = Nothing
        End If

        ' After a normal finish, FieldIndex holds the last field's position, so the function
        ' returns True. With zero rows the loop never runs and FieldIndex keeps its default of 0,
        ' so an empty file is written and True is returned.
        Return IIf(FieldIndex = -1, False, True)
    End Function

End Module
