' ArcGIS (ArcObjects) の代用: ESRI.ArcGIS.Catalog のインターフェース (このプロジェクトのコードが呼ぶものだけ)
Imports ESRI.ArcGIS.Geodatabase

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxDataset
        ReadOnly Property Dataset As IDataset
    End Interface

End Namespace
