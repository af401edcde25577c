' Offers one entry point for importing. It wraps a new ChisekiImporter in a ContextImporter, and
' each Execute call copies the input file list, output target and output name onto it, then runs
' it and passes exceptions through. The first overload names the workspace by string and type; the
' second forces OUT_SDE with connection properties. Finalize calls Reset when the object is
' collected.
Imports ESRI.ArcGIS.esriSystem          'ArcGIS COM コンポーネント支援 ライブラリ

Public Class Importer
	Dim context As New ContextImporter(New ChisekiImporter)

	Public WriteOnly Property TrackCancel() As ITrackCancel
		Set(ByVal Value As ITrackCancel)
			context.TrackCancel = Value
		End Set
	End Property

	Public Function Reset() As Boolean
		Try
			context.Reset()

			Return True
		Catch ex As Exception
			Throw
		End Try
	End Function

	Public Function Execute(ByVal strIn As ArrayList, ByVal strOut As String, ByVal OutType As OutTypeEnum, ByVal strFc As String) As Boolean
		Dim blnExecute As Boolean = True
		Try
			context.InFile = strIn
			context.OutWS = strOut
			context.OutType = OutType
			context.OutFC = strFc

			blnExecute = context.Execute()
		Catch ex As Exception
			Throw
		End Try
		Return blnExecute
	End Function

	''' <summary>
	''' OutWS is not set here; ChisekiImporter reads OutWSP only while OutWS is an empty string.
	''' </summary>
	Public Function Execute(ByVal strIn As ArrayList, ByVal OutProps As IPropertySet, ByVal strFc As String) As Boolean
		Dim blnExecute As Boolean = True
		Try
			context.InFile = strIn
			context.OutWSP = OutProps
			context.OutType = OutTypeEnum.OUT_SDE
			context.OutFC = strFc

			blnExecute = context.Execute()
		Catch ex As Exception
			Throw
		End Try
		Return blnExecute
	End Function

	Protected Overrides Sub Finalize()
		Call Reset()
		MyBase.Finalize()
	End Sub
End Class
