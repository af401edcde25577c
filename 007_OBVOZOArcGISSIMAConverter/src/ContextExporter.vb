Imports ESRI.ArcGIS.esriSystem
''' <summary>
''' エクスポート処理のコンテキスト
''' </summary>
''' <remarks>プロパティと呼び出しをすべて生成時に渡したストラタジーへ渡す。自身は状態を持たない</remarks>
Class ContextExporter
    ''' <summary>
    ''' The only field, set once in New and never replaced, so every property and call of this
    ''' context reaches the same strategy object.
    ''' </summary>
    Private strategy As IStrategyExporter

    ''' <summary>
    ''' ストラタジーはそのまま保持する。各メンバーが参照するので Nothing は不可
    ''' </summary>
    Public Sub New(ByVal strategy As IStrategyExporter)
        Me.strategy = strategy
    End Sub

    ''' <summary>
    ''' Nothing is cached here: a read returns what the strategy holds at that moment, so a value
    ''' set on the strategy by any other holder of it shows through as well.
    ''' </summary>
    Public Property InType() As InTypeEnum
        Get
            Return strategy.InType
        End Get
        Set(ByVal value As InTypeEnum)
            strategy.InType = value
        End Set
    End Property

    Public Property InWS() As String
        Get
            Return strategy.InWS
        End Get
        Set(ByVal value As String)
            strategy.InWS = value
        End Set
    End Property

    Public Property InWSP() As IPropertySet
        Get
            Return strategy.InWSP
        End Get
        Set(ByVal value As IPropertySet)
            strategy.InWSP = value
        End Set
    End Property

    Public Property InFCs() As Hashtable
        Get
            Return strategy.InFCs
        End Get
        Set(ByVal value As Hashtable)
            strategy.InFCs = value
        End Set
    End Property

    Public Property OutFile() As String
        Get
            Return strategy.OutFile
        End Get
        Set(ByVal value As String)
            strategy.OutFile = value
        End Set
    End Property

    ''' <summary>
    ''' Write-only like the strategy member it feeds: a tracker can be handed on through the context
    ''' but not read back.
    ''' </summary>
    Public WriteOnly Property TrackCancel() As ITrackCancel
        Set(ByVal value As ITrackCancel)
            strategy.TrackCancel = value
        End Set
    End Property

    Public Property SigDecimal() As Integer
        Get
            Return strategy.SigDecimal
        End Get
        Set(ByVal value As Integer)
            strategy.SigDecimal = value
        End Set
    End Property

    ''' <summary>
    ''' ストラタジーの結果をそのまま返す
    ''' </summary>
    Public Function Reset() As Boolean
        Reset = strategy.Reset()
    End Function

    ''' <summary>
    ''' 失敗を False で返すか例外にするかはストラタジーが決める
    ''' </summary>
    Public Function Execute() As Boolean
        ' Exporter writes InWS or InWSP, InType, InFCs and OutFile through this context just
        ' before calling here, so those are the values the strategy runs with.
        Execute = strategy.Execute()
    End Function
End Class
