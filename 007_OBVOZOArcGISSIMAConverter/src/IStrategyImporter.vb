Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
''' <summary>
''' インポート処理を実装するインターフェース
''' </summary>
''' <remarks></remarks>
Friend Interface IStrategyImporter

    ''' <summary>
    ''' 出力タイプ
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutType As OutTypeEnum

    ''' <summary>
    ''' CSVファイル
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property InFile As String

    ''' <summary>
    ''' インポート先のワークスペース
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutWS As String

    ''' <summary>
    ''' ワークスペースの接続先情報
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutWSP As IPropertySet

    ''' <summary>
    ''' インポート先フィーチャーデータセット
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutDS As String

    ''' <summary>
    ''' インポート先のフィーチャークラス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutFC As String

    ''' <summary>
    ''' 座標系
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutPrj As ISpatialReference

    ''' <summary>
    ''' 上書きするかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    WriteOnly Property OverWrite As Boolean

    ''' <summary>
    ''' 処理を中止するかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    WriteOnly Property Abort As Boolean

    ''' <summary>
    ''' 処理中断
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    WriteOnly Property TrackCancel As ITrackCancel

    ''' <summary>
    ''' Z属性を含めるかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property WithZ As Boolean

    ''' <summary>
    ''' フィーチャーの節点を削減するかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property Simplify As Boolean

    ''' <summary>
    ''' 値のリセット
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Reset() As Boolean

    ''' <summary>
    ''' 処理の実行
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Execute() As Boolean
End Interface
