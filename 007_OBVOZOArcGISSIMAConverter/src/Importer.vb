Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
''' <summary>
''' SIMAインポートの入口
''' </summary>
''' <remarks>インスタンスごとに SIMAImporter をひとつ ContextImporter で包む</remarks>
Public Class Importer
    ''' <summary>
    ''' Created with the instance and never replaced, so each Importer drives one SIMAImporter for
    ''' its whole life and every call, Finalize included, goes to it.
    ''' </summary>
    Dim context As New ContextImporter(New SIMAImporter)

    ''' <summary>
    ''' Z属性を含めるかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property WithZ() As Boolean
        Get
            Return context.WithZ
        End Get
        Set(ByVal Value As Boolean)
            context.WithZ = Value
        End Set
    End Property

    ''' <summary>
    ''' フィーチャーの節点を削減するかどうか
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Simplify() As Boolean
        Get
            Return context.Simplify
        End Get
        Set(ByVal Value As Boolean)
            context.Simplify = Value
        End Set
    End Property

    ''' <summary>
    ''' 処理中断
    ''' </summary>
    ''' <value></value>
    ''' <remarks></remarks>
    Public WriteOnly Property TrackCancel() As ITrackCancel
        Set(ByVal Value As ITrackCancel)
            context.TrackCancel = Value
        End Set
    End Property

    ''' <summary>
    ''' 値のリセット
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Reset() As Boolean
        Try
            ' The Boolean from the context is dropped; this returns True whenever no exception
            ' escapes, and an exception goes to the caller unchanged.
            context.Reset()

            Return True
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 処理の実行
    ''' </summary>
    ''' <param name="strIn">SIMAファイル</param>
    ''' <param name="strOut">OutType に応じたインポート先ワークスペースのパス</param>
    ''' <param name="OutType">出力タイプ</param>
    ''' <param name="pSR">座標系（Nothing の場合は座標から範囲を計算）</param>
    ''' <param name="strFc">フィーチャクラス名・テーブル名（接頭語）</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Execute(ByVal strIn As String, ByVal strOut As String, ByVal OutType As OutTypeEnum, ByVal pSR As ISpatialReference, ByVal strFc As String) As Boolean
        Dim blnExecute As Boolean = True
        Try
            ' This overload takes OutType from the caller and never writes OutWSP; the
            ' property-set overload fixes OutType to OUT_SDE and never writes OutWS, so on a
            ' reused instance the value not written keeps its earlier setting.
            context.InFile = strIn
            context.OutWS = strOut
            context.OutType = OutType
            ' pSR is passed on even when it is Nothing; that case is left to the strategy.
            context.OutPrj = pSR
            context.OutFC = strFc

            ' The result comes back from the strategy untouched; exceptions are rethrown as they
            ' are.
            blnExecute = context.Execute()
        Catch ex As Exception
            Throw
        End Try
        Return blnExecute
    End Function

    ''' <summary>
    ''' 処理の実行（接続先情報）
    ''' </summary>
    ''' <remarks>接続先情報は SDE にだけ使うので、OutType はここで決める</remarks>
    Public Function Execute(ByVal strIn As String, ByVal OutProps As IPropertySet, ByVal pSR As ISpatialReference, ByVal strFc As String) As Boolean
        Dim blnExecute As Boolean = True
        Try
            context.InFile = strIn
            context.OutWSP = OutProps
            context.OutType = OutTypeEnum.OUT_SDE
            context.OutPrj = pSR
            context.OutFC = strFc

            blnExecute = context.Execute()
        Catch ex As Exception
            Throw
        End Try
        Return blnExecute
    End Function

    ''' <summary>
    ''' Execute の例外などで開いたままのワークスペースを閉じる
    ''' </summary>
    Protected Overrides Sub Finalize()
        ' Runs only when the garbage collector finalizes the object, so an open workspace is
        ' released at no predictable time unless Reset is called explicitly; after an explicit
        ' Reset the strategy's Reset runs once more here.
        Call Reset()
        MyBase.Finalize()
    End Sub
End Class
