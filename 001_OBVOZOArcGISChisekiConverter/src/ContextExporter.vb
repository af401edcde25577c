' Forwards every property, and the Reset and Execute calls, to the IStrategyExporter passed to its
' constructor, so callers drive an exporter without knowing its concrete type. It keeps no state
' besides that strategy, so any value read back comes from the strategy. OverWrite, Abort and
' TrackCancel have setters only.
Imports ESRI.ArcGIS.esriSystem      'ArcGIS COM コンポーネント支援 ライブラリ

Class ContextExporter
	Private strategy As IStrategyExporter

	''' <summary>
	''' A Nothing strategy is not checked here; the first member access then throws
	''' NullReferenceException.
	''' </summary>
	Public Sub New(ByVal strategy As IStrategyExporter)
		Me.strategy = strategy
	End Sub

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

	Public WriteOnly Property OverWrite() As Boolean
		Set(ByVal value As Boolean)
			strategy.OverWrite = value
		End Set
	End Property

	Public WriteOnly Property Abort() As Boolean
		Set(ByVal value As Boolean)
			strategy.Abort = value
		End Set
	End Property

	Public WriteOnly Property TrackCancel() As ITrackCancel
		Set(ByVal value As ITrackCancel)
			strategy.TrackCancel = value
		End Set
	End Property

	Public Function Reset() As Boolean
		Reset = strategy.Reset()
	End Function

	Public Function Execute() As Boolean
		Execute = strategy.Execute()
	End Function
End Class
