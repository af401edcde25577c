' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.DataSourcesFile のインターフェース (このプロジェクトのコードが呼ぶものだけ)
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.DataSourcesFile

    Public Interface ITinWorkspace
        Function OpenTin(ByVal name As String) As ITin
    End Interface

End Namespace
