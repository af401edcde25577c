Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geometry
''' <summary>
''' インポート処理のコンテキスト
''' </summary>
''' <remarks>プロパティと呼び出しをすべて生成時に渡したストラタジーへ渡す。自身は状態を持たない</remarks>
Class ContextImporter
    ''' <summary>
    ''' The only field, set once in New and never replaced, so every property and call of this
    ''' context reaches the same strategy object.
    ''' </summary>
    Private strategy As IStrategyImporter

    ''' <summary>
    ''' ストラタジーはそのまま保持する。各メンバーが参照するので Nothing は不可
    ''' </summary>
    Public Sub New(ByVal strategy As IStrategyImporter)
        Me.strategy = strategy
    End Sub

    Public Property OutType() As OutTypeEnum
        Get
            Return strategy.OutType
        End Get
        Set(ByVal Value As OutTypeEnum)
            strategy.OutType = Value
        End Set
    End Property

    Public Property InFile() As String
        Get
            Return strategy.InFile
        End Get
        Set(ByVal Value As String)
            strategy.InFile = Value
        End Set
    End Property

    Public Property OutWS() As String
        Get
            Return strategy.OutWS
        End Get
        Set(ByVal Value As String)
            strategy.OutWS = Value
        End Set
    End Property

    ''' <summary>
    ''' Importer's property-set overload writes this together with OutType OUT_SDE; its path
    ''' overload writes OutWS instead and never touches this one.
    ''' </summary>
    Public Property OutWSP() As IPropertySet
        Get
            Return strategy.OutWSP
        End Get
        Set(ByVal Value As IPropertySet)
            strategy.OutWSP = Value
        End Set
    End Property

    Public Property OutFC() As String
        Get
            Return strategy.OutFC
        End Get
        Set(ByVal Value As String)
            strategy.OutFC = Value
        End Set
    End Property

    ''' <summary>
    ''' Nothing is passed on unchanged; per Importer's parameter note, the strategy then works out
    ''' the extent from the coordinates.
    ''' </summary>
    Public Property OutPrj() As ISpatialReference
        Get
            Return strategy.OutPrj
        End Get
        Set(ByVal Value As ISpatialReference)
            strategy.OutPrj = Value
        End Set
    End Property

    ''' <summary>
    ''' Write-only like the strategy member it feeds: a tracker can be handed on through the context
    ''' but not read back.
    ''' </summary>
    Public WriteOnly Property TrackCancel() As ITrackCancel
        Set(ByVal Value As ITrackCancel)
            strategy.TrackCancel = Value
        End Set
    End Property

    ''' <summary>
    ''' Neither Importer.Execute overload writes WithZ or Simplify, so these change only through
    ''' Importer's properties of the same names and are not reset by a run.
    ''' </summary>
    Public Property WithZ() As Boolean
        Get
            Return strategy.WithZ
        End Get
        Set(ByVal Value As Boolean)
            strategy.WithZ = Value
        End Set
    End Property

    Public Property Simplify() As Boolean
        Get
            Return strategy.Simplify
        End Get
        Set(ByVal Value As Boolean)
            strategy.Simplify = Value
        End Set
    End Property

    ''' <summary>
    ''' SIMAImporter では出力ワークスペースを閉じて解放する
    ''' </summary>
    Public Function Reset() As Boolean
        Reset = strategy.Reset()
    End Function

    ''' <summary>
    ''' SIMAImporter ではキャンセルは例外、ワークスペースに接続できない場合は False
    ''' </summary>
    Public Function Execute() As Boolean
        Execute = strategy.Execute()
    End Function
End Class
