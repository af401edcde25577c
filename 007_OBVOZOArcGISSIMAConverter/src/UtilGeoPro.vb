' Rewrites every feature's shape in one feature class, using a workspace factory chosen by the
' output type, and writes each simplified copy back through an update cursor. The loop takes a
' shape copy, simplifies it as a feature, assigns it back and queues the update, flushing every
' 1000 rows and once more at the end. The Finally block releases the feature, cursor and factory
' COM objects whether or not an exception occurred.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
''' <summary>
''' ジオメトリ処理のユーティリティ
''' </summary>
''' <remarks></remarks>
Public Class UtilGeoPro
    Public Shared Sub RepairGeometry(strWS As String, strFC As String, outType As OutTypeEnum)
        Dim pWSF As IWorkspaceFactory = Nothing
        Dim pFC As IFeatureClass
        Dim pFeatureCursor As IFeatureCursor = Nothing
        Dim pFeat As IFeature = Nothing
        Try
            Dim strProg As String = Nothing
            ' OUT_SDE matches none of these branches, so strProg stays Nothing and the Substring
            ' call below throws before any workspace is opened.
            If outType = OutTypeEnum.OUT_SHP Then
                strProg = "esriDataSourcesFile.ShapefileWorkspaceFactory"
            ElseIf outType = OutTypeEnum.OUT_GDB Then
                strProg = "esriDataSourcesGDB.AccessWorkspaceFactory"
            ElseIf outType = OutTypeEnum.OUT_FGDB Then
                strProg = "esriDataSourcesGDB.FileGDBWorkspaceFactory"
            End If
            ' Substring(4) removes the leading "esri" from the ProgID. For example,
            ' "esriDataSourcesGDB.FileGDBWorkspaceFactory" becomes the type name
            ' "ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactoryClass", which is then looked up
            ' in the assembly that holds ShapefileWorkspaceFactoryClass.
            pWSF = CType(Activator.CreateInstance(GetType(ESRI.ArcGIS.DataSourcesFile.ShapefileWorkspaceFactoryClass).Assembly.GetType("ESRI.ArcGIS." & strProg.Substring(4) & "Class")), IWorkspaceFactory)
            Dim pFWS As IFeatureWorkspace = CType(pWSF.OpenFromFile(strWS, 0), IFeatureWorkspace)
            pFC = pFWS.OpenFeatureClass(strFC)
            ' Passing Nothing as the filter selects all rows. Passing False for recycling makes
            ' each NextFeature return a separate feature object, so the shape assigned to the
            ' current feature is not reused by the next row.
            pFeatureCursor = pFC.Update(Nothing, False)
            pFeat = pFeatureCursor.NextFeature()
            Dim i As Integer = 0
            Do Until pFeat Is Nothing
                Dim pGeom As IGeometry = pFeat.ShapeCopy
                Dim pTopoOp As ITopologicalOperator6 = CType(pGeom, ITopologicalOperator6)
                pTopoOp.SimplifyAsFeature()
                pFeat.Shape = pGeom
                pFeatureCursor.UpdateFeature(pFeat)
                i = i + 1
                ' Writes pending updates in batches of 1000 rather than holding them all until the
                ' final Flush.
                If i Mod 1000 = 0 Then
                    pFeatureCursor.Flush()
                End If
                pFeat = pFeatureCursor.NextFeature
            Loop
            pFeatureCursor.Flush()
        Finally
            If pFeat IsNot Nothing Then
                If Marshal.IsComObject(pFeat) Then Marshal.ReleaseComObject(pFeat)
                pFeat = Nothing
            End If
            If pFeatureCursor IsNot Nothing Then
                If Marshal.IsComObject(pFeatureCursor) Then Marshal.ReleaseComObject(pFeatureCursor)
                pFeatureCursor = Nothing
            End If
            If pWSF IsNot Nothing Then
                If Marshal.IsComObject(pWSF) Then Marshal.ReleaseComObject(pWSF)
                pWSF = Nothing
            End If
        End Try
    End Sub
End Class
