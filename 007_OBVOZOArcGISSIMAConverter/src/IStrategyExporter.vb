Imports ESRI.ArcGIS.esriSystem
''' <summary>
''' 変換元データストラタジー
''' </summary>
''' <remarks></remarks>
Friend Interface IStrategyExporter

    ''' <summary>
    ''' データソース
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property InType As InTypeEnum

    ''' <summary>
    ''' ワークスペース
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property InWS As String

    ''' <summary>
    ''' ワークスペースの接続先情報
    ''' </summary>
    Property InWSP As IPropertySet

    ''' <summary>
    ''' 変換するフィーチャークラス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property InFCs As Hashtable

    ''' <summary>
    ''' 変換先ファイル
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property OutFile As String

    ''' <summary>
    ''' 上書き
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    WriteOnly Property OverWrite As Boolean

    ''' <summary>
    ''' 中止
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
    ''' 桁数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Property SigDecimal As Integer

    ''' <summary>
    ''' リセット
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Reset() As Boolean

    ''' <summary>
    ''' 実行
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function Execute() As Boolean
End Interface
