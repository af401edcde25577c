' Forwards the output settings, the input file list, and the Reset and Execute calls to the
' IStrategyImporter given to its constructor, keeping no state of its own. Importer builds one
' around a ChisekiImporter, sets InFile, OutWS or OutWSP, OutType and OutFC, and then calls
' Execute. Because every read goes straight to the strategy, a value read back shows what the
' strategy holds now, including changes made by its own Reset.
Imports ESRI.ArcGIS.esriSystem      'ArcGIS COM コンポーネント支援 ライブラリ
Imports ESRI.ArcGIS.Geometry        'ArcGIS 図形 ライブラリ

Class ContextImporter
	Private strategy As IStrategyImporter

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

	Public Property InFile() As ArrayList
		Get
			Return strategy.InFile
		End Get
		Set(ByVal Value As ArrayList)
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

	Public Property OutWSP() As IPropertySet
		Get
			Return strategy.OutWSP
		End Get
		Set(ByVal Value As IPropertySet)
			strategy.OutWSP = Value
		End Set
	End Property

	Public Property OutDS() As String
		Get
			Return strategy.OutDS
		End Get
		Set(ByVal Value As String)
			strategy.OutDS = Value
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
	''' With ChisekiImporter behind it, this reads Nothing after Reset, because that Reset clears
	''' the spatial reference.
	''' </summary>
	Public Property OutPrj() As ISpatialReference
		Get
			Return strategy.OutPrj
		End Get
		Set(ByVal Value As ISpatialReference)
			strategy.OutPrj = Value
		End Set
	End Property

	Public WriteOnly Property OverWrite() As Boolean
		Set(ByVal Value As Boolean)
			strategy.OverWrite = Value
		End Set
	End Property

	Public WriteOnly Property Abort() As Boolean
		Set(ByVal Value As Boolean)
			strategy.Abort = Value
		End Set
	End Property

	Public WriteOnly Property TrackCancel() As ITrackCancel
		Set(ByVal Value As ITrackCancel)
			strategy.TrackCancel = Value
		End Set
	End Property

	Public Function Reset() As Boolean
		Reset = strategy.Reset()
	End Function

	Public Function Execute() As Boolean
		' Returns the strategy's result unchanged and lets its exceptions, such as the cancel
		' exception, pass up.
		Execute = strategy.Execute()
	End Function
End Class
