Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Geodatabase
Imports OBVOZO.ArcGIS.GPTool

''' <summary>
''' RunTool と同じ道筋でツールを動かし、テストのデータと出力先を用意する
''' </summary>
Module ToolRun

    ''' <summary>
    ''' ツールを RunTool と同じく動かす。表示されたメッセージを output に返す
    ''' </summary>
    Public Function Run(ByRef output As String, ByVal ParamArray args() As String) As Integer
        ' The tool writes its messages into this StringWriter instead of the console. Its text
        ' becomes output, and the exit code becomes the return value.
        Dim w As New StringWriter()
        Run = Global.RunTool.Program.Run(New GPFunctionFactory(), args, w)
        output = w.ToString()
    End Function

    ''' <summary>
    ''' tests/data の下のファイル
    ''' </summary>
    Public Function Data(ByVal relative As String) As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        ' The loop walks up from the test binaries' folder, one parent at a time, until it finds a
        ' folder that contains tests/data.
        Do While Not Directory.Exists(Path.Combine(dir, "tests", "data"))
            dir = Path.GetDirectoryName(dir)
        Loop
        Return Path.Combine(dir, "tests", "data", relative)
    End Function

    ''' <summary>
    ''' テストごとの新しい作業フォルダ
    ''' </summary>
    Public Function NewDir() As String
        ' A new GUID in "N" form (32 hex digits) gives each call its own folder under the system
        ' temp path.
        Dim d As String = Path.Combine(Path.GetTempPath(), "obvozo-vbtests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Return d
    End Function

    ''' <summary>
    ''' フォルダ dir に空のジオデータベース name を作り、そのパスを返す。.gdb は README と同じく空のフォルダ、.mdb はファクトリで作る
    ''' </summary>
    Public Function NewWorkspace(ByVal dir As String, ByVal name As String) As String
        ' The extension check ignores case, so ".GDB" also counts as a file geodatabase.
        If name.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then
            Directory.CreateDirectory(Path.Combine(dir, name))
        Else
            ' Any other name gets the factory chosen by Factory, with no connection properties and
            ' window handle 0.
            Factory(name).Create(dir, name, Nothing, 0)
        End If
        Return Path.Combine(dir, name)
    End Function

    ''' <summary>
    ''' ジオデータベースのテーブルまたはフィーチャクラスの全行
    ''' </summary>
    Public Function Rows(ByVal wsPath As String, ByVal name As String) As List(Of IRow)
        ' Each call opens the workspace anew; Factory picks the factory from the path's extension.
        Dim pWS As IFeatureWorkspace = Factory(wsPath).OpenFromFile(wsPath, 0)
        ' No filter is used, so every row is read. With recycling off, each NextRow returns a
        ' separate row object, which is needed because all rows are kept in the list and may be
        ' edited later.
        Dim pCursor As ICursor = pWS.OpenTable(name).Search(Nothing, False)
        Rows = New List(Of IRow)
        Dim pRow As IRow = pCursor.NextRow()
        Do While pRow IsNot Nothing
            Rows.Add(pRow)
            pRow = pCursor.NextRow()
        Loop
    End Function

    ''' <summary>
    ''' 行のフィールド値
    ''' </summary>
    Public Function Value(ByVal pRow As IRow, ByVal field As String) As Object
        Return pRow.Value(pRow.Fields.FindField(field))
    End Function

    ''' <summary>
    ''' ワークスペースにあるデータセットの名前
    ''' </summary>
    Public Function Names(ByVal wsPath As String) As List(Of String)
        Dim pWS As IWorkspace = Factory(wsPath).OpenFromFile(wsPath, 0)
        ' esriDTAny asks for data sets of every type, so tables and feature classes are both
        ' listed.
        Dim pEnum As IEnumDataset = pWS.Datasets(esriDatasetType.esriDTAny)
        Names = New List(Of String)
        Dim pDS As IDataset = pEnum.Next()
        Do While pDS IsNot Nothing
            Names.Add(pDS.Name)
            pDS = pEnum.Next()
        Loop
    End Function

    Private Function Factory(ByVal name As String) As IWorkspaceFactory
        ' Only a name ending in ".mdb" gets the Access factory; every other name is opened as a
        ' file geodatabase.
        If name.EndsWith(".mdb", StringComparison.OrdinalIgnoreCase) Then Return New AccessWorkspaceFactoryClass()
        Return New FileGDBWorkspaceFactoryClass()
    End Function
End Module
