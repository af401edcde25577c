' Offers one entry point for exporting. It builds a ContextExporter over a new ChisekiExporter,
' and each Execute overload copies the input workspace, input type, feature class table and output
' file onto it before running. One overload takes the input workspace as a path string, the other
' as an IPropertySet. Finalize calls Reset when the object is collected.
Imports ESRI.ArcGIS.esriSystem      'ArcGIS COM コンポーネント支援 ライブラリ

Public Class Exporter
Dim context As New ContextExporter(New ChisekiExporter)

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

Public Function Execute(ByVal strIn As String, ByVal InType As InTypeEnum, ByRef InFCs As Hashtable, ByVal strOut As String) As Boolean
Dim blnExecute As Boolean = True
Try
context.InWS = strIn
context.InType = InType
context.InFCs = InFCs
context.OutFile = strOut

blnExecute = context.Execute()
Catch ex As Exception
Throw
End Try
Return blnExecute
End Function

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

Protected Overrides Sub Finalize()
Call Reset()
MyBase.Finalize()
End Sub
End Class
