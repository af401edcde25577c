Imports ESRI.ArcGIS.esriSystem
''' <summary>
''' SIMAエクスポートの入口
''' </summary>
''' <remarks>インスタンスごとに SIMAExporter をひとつ ContextExporter で包む</remarks>
Public Class Exporter
    ''' <summary>
    ''' Created with the instance and never replaced, so each Exporter drives one SIMAExporter for
    ''' its whole life and every call, Finalize included, goes to it.
    ''' </summary>
    Dim context As New ContextExporter(New SIMAExporter)

    ''' <summary>
    ''' 桁数
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property SigDecimal() As Integer
        Get
            Return context.SigDecimal
        End Get
        Set(ByVal Value As Integer)
            context.SigDecimal = Value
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
    ''' リセット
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
    ''' 実行
    ''' </summary>
    ''' <param name="strIn">入力ワークスペースのパス</param>
    ''' <param name="InType">データソース</param>
    ''' <param name="InFCs">変換するフィーチャークラス（同じ Hashtable をストラタジーに渡す）</param>
    ''' <param name="strOut">変換先ファイル</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Execute(ByVal strIn As String, ByVal InType As InTypeEnum, ByRef InFCs As Hashtable, ByVal strOut As String) As Boolean
        ' The starting True is never returned on its own: context.Execute either overwrites it or
        ' throws, and the exception is rethrown.
        Dim blnExecute As Boolean = True
        Try
            ' This overload never writes InWSP and the property-set overload never writes InWS, so
            ' on a reused instance the one not written keeps whatever was set before.
            context.InWS = strIn
            context.InType = InType
            ' The caller's Hashtable reference goes straight on and InFCs is never reassigned
            ' here, so ByRef has no effect on the caller's variable.
            context.InFCs = InFCs
            context.OutFile = strOut

            blnExecute = context.Execute()
        Catch ex As Exception
            Throw
        End Try
        Return blnExecute
    End Function

    ''' <summary>
    ''' 実行（接続先情報）
    ''' </summary>
    ''' <remarks>入力ワークスペースをパスではなく接続先情報で渡す</remarks>
    Public Function Execute(ByVal InProps As IPropertySet, ByVal InType As InTypeEnum, ByRef InFCs As Hashtable, ByVal strOut As String) As Boolean
        Dim blnExecute As Boolean = True
        Try
            context.InWSP = InProps
            context.InType = InType
            context.InFCs = InFCs
            context.OutFile = strOut

            blnExecute = context.Execute()
        Catch ex As Exception
            Throw
        End Try
        Return blnExecute
    End Function

    ''' <summary>
    ''' Reset が呼ばれなかった場合もストラタジーの資源を解放する
    ''' </summary>
    Protected Overrides Sub Finalize()
        ' Runs only when the garbage collector finalizes the object, so without an explicit Reset
        ' the release comes at no predictable time; after an explicit Reset the strategy's Reset
        ' is called once more here.
        Call Reset()
        MyBase.Finalize()
    End Sub
End Class
