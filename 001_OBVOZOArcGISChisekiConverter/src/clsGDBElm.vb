' Wraps one feature class, one table, one raster dataset and one TIN at a time, so callers can
' read, insert, update, delete and annotate through held cursors and buffers. SetFC or SetTbl must
' run first: each stores its target, releases any earlier cursor, and creates a fresh buffer and a
' cursor of the requested kind, which the get, add and update methods then use. The Select and
' Sort methods replace the feature cursor with a filtered or ordered one. The Clear methods delete
' every row and then rebuild the cursor through the matching Set method. Callers fill the public
' buffer fields before adding.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Display
Imports ESRI.ArcGIS.DataSourcesRaster
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.Marshal
Imports System.Text

''' <summary>
''' フィーチャクラス、ラスタデータセットを操作するクラス。
''' </summary>
''' <remarks></remarks>
Friend Class clsGDBElm

#Region "メンバ変数"
    'フィーチャクラス用
    Dim m_pFC As IFeatureClass              'フィーチャクラス
    ''' <summary>
    ''' Opened by SetFC, the Select methods or SortFC, and released and replaced each time one of
    ''' them or Reset runs, so callers should not keep their own reference across those calls.
    ''' </summary>
    Public m_pFCursor As IFeatureCursor      'フィーチャカーソル
    ''' <summary>
    ''' Created by SetFC and reused for every new feature: callers set its field values and shape,
    ''' then AddFeature or AddAnnotation inserts it through the cursor.
    ''' </summary>
    Public m_pFBuffer As IFeatureBuffer      'フィーチャバッファ
    ''' <summary>
    ''' Last feature fetched by GetFeature, or Nothing once the cursor is exhausted.
    ''' </summary>
    Public m_pFeature As IFeature            '新規作成フィーチャ

    'テーブル用
    Dim m_pTbl As ITable                    'テーブル
    ''' <summary>
    ''' Table cursor opened by SetTbl and released when SetTbl or Reset runs again.
    ''' </summary>
    Public m_pCursor As ICursor              'カーソル
    ''' <summary>
    ''' Row buffer from SetTbl that callers fill before AddRow inserts it.
    ''' </summary>
    Public m_pBuffer As IRowBuffer           'バッファ
    Public m_pRow As IRow                    '新規作成行

    'グリッド用
    Dim m_pRD As IRasterDataset             'ラスタデータセット
    ''' <summary>
    ''' First band of the raster given to SetRaster; WriteRaster creates pixel blocks from it and
    ''' writes into it.
    ''' </summary>
    Public m_pRawPxl As IRawPixels           'IRawPixels

    'TIN用
    Dim m_pTD As ITin                       'TIN
    ''' <summary>
    ''' The TIN given to SetTin, viewed through its edit interface for AddTriangle.
    ''' </summary>
    Public m_pTEdit As ITinEdit              'ITinEdit

    '共通クラス変数
    Dim m_pCursorType As CursorType         'カーソルタイプ
    ''' <summary>
    ''' Both filters are reused: each Select call overwrites their settings instead of creating new
    ''' ones.
    ''' </summary>
    Dim m_pSFilter As ISpatialFilter        'フィーチャを空間検索するためのフィルタ
    Dim m_pQFilter As IQueryFilter          '属性検索フィルタ

    'カーソルタイプ列挙
    Public Enum CursorType
        SEARCH = 0
        ''' <summary>
        ''' INSERT opens a buffered insert cursor; the Select methods refuse it and return False.
        ''' </summary>
        INSERT = 1
        UPDATE = 2
    End Enum

    '注記追加用構造体
    Public Structure PrmAnnotation
        Dim strText As String                       'テキスト
        ''' <summary>
        ''' Used both to place the text element and as the origin about which it is rotated.
        ''' </summary>
        Dim pGeom As IGeometry                      'ジオメトリ
        Dim strFontName As String                   'フォント名
        Dim blItalic As Boolean                     'イタリック
        Dim blBold As Boolean                       '太字
        Dim dblFontSize As Double                   'フォントサイズ
        Dim pColor As IColor                        'カラー
        ''' <summary>
        ''' Applied only when greater than zero; font size follows the same rule, so zero leaves the
        ''' element's default.
        ''' </summary>
        Dim dblFontSpace As Double                  '文字距離
        ''' <summary>
        ''' Chooses between the two fixed symbol and alignment setups in AddAnnotation.
        ''' </summary>
        Dim blHolizontal As Boolean                 '水平フラグ
        ''' <summary>
        ''' Degrees, converted to radians before rotating; zero skips rotation.
        ''' </summary>
        Dim dblAngle As Double                      '回転角（0-360)
    End Structure

#End Region

#Region "コンストラクタ"
    ''' <summary>
    ''' The filters are created once here and reused by every Select call.
    ''' </summary>
    Public Sub New()
        m_pSFilter = New SpatialFilterClass
        m_pQFilter = New QueryFilterClass
    End Sub

#End Region

#Region "プロパティ"
    ''' <summary>
    ''' 基本フィーチャクラス
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property FeatureClass() As IFeatureClass
        Get
            ' Whatever SetFC last stored; Nothing before any call or after Reset.
            Return m_pFC
        End Get
    End Property

#End Region

#Region "general"
    ''' <summary>
    ''' インスタンス初期化
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Reset() As Boolean
        ' Releases the feature and table cursors and drops the buffers and targets so that a new
        ' class or table can be set; the raster and TIN references are left as they are.
        Try
            If Not m_pFBuffer Is Nothing Then m_pFBuffer = Nothing
            If Not m_pFCursor Is Nothing Then
                ' ReleaseComObject frees the cursor's COM object at once instead of at garbage
                ' collection.
                ReleaseComObject(m_pFCursor)
                m_pFCursor = Nothing
                m_pCursorType = CursorType.SEARCH
            End If
            If Not m_pFC Is Nothing Then m_pFC = Nothing

            If Not m_pBuffer Is Nothing Then m_pBuffer = Nothing
            If Not m_pCursor Is Nothing Then
                ReleaseComObject(m_pCursor)
                m_pCursor = Nothing
                m_pCursorType = CursorType.SEARCH
            End If
            If Not m_pTbl Is Nothing Then m_pTbl = Nothing
            Return True

        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

#Region "feature"
    ''' <summary>
    ''' フィーチャクラスセット
    ''' </summary>
    ''' <param name="pFC"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetFC(ByVal pFC As IFeatureClass, ByVal enmCursorType As CursorType) As Boolean
        Try
            ' The new class is stored before the old cursor is released, so a Nothing argument
            ' just clears the cursor and buffer and still returns True.
            m_pFC = pFC
            If Not m_pFBuffer Is Nothing Then m_pFBuffer = Nothing
            If Not m_pFCursor Is Nothing Then
                ReleaseComObject(m_pFCursor)
                m_pFCursor = Nothing
                m_pCursorType = CursorType.SEARCH
            End If

            If Not m_pFC Is Nothing Then
                '新規フィーチャバッファ生成
                m_pFBuffer = m_pFC.CreateFeatureBuffer
                'フィーチャカーソル生成
                If enmCursorType = CursorType.INSERT Then
                    ' True requests a buffered insert cursor, so inserted features may be held
                    ' until the cursor is flushed or released.
                    m_pFCursor = m_pFC.Insert(True)
                ElseIf enmCursorType = CursorType.UPDATE Then
                    ' With no filter the update cursor walks every feature; False requests a
                    ' non-recycling cursor, so each fetched feature is its own object.
                    m_pFCursor = m_pFC.Update(Nothing, False)
                Else
                    m_pFCursor = m_pFC.Search(Nothing, False)
                End If
                ' Any value other than INSERT or UPDATE opens a search cursor but is still
                ' recorded as given.
                m_pCursorType = enmCursorType
            End If
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 1フィーチャ取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetFeature() As IFeature
        Try
            ' Advances whichever cursor SetFC, a Select method or SortFC last opened; without one,
            ' m_pFCursor is Nothing and the call throws.
            m_pFeature = m_pFCursor.NextFeature

            ' Nothing marks the end of the cursor, which callers use to end their loop.
            If m_pFeature Is Nothing Then
                Return Nothing
            Else
                Return m_pFeature
            End If

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' フィーチャ追加
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddFeature() As Boolean
        Try
            ' Creates a new feature from the buffer's current values, so the buffer can be
            ' refilled for the next one; the cursor must come from SetFC with INSERT.
            m_pFCursor.InsertFeature(m_pFBuffer)
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' フィーチャ更新
    ''' </summary>
    ''' <param name="pFeat"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateFeature(ByVal pFeat As IFeature) As Boolean
        Try
            ' Writes back a feature fetched from this same cursor, which must be an update cursor
            ' from SetFC or a Select method.
            m_pFCursor.UpdateFeature(pFeat)
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 基本フィーチャクラス内容削除
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ClearFC() As Boolean
        Try
            '基本データ中身削除
            Dim pTmpFCursor As IFeatureCursor
            ' A separate unfiltered update cursor visits every feature, so the held cursor is not
            ' used while deleting.
            pTmpFCursor = m_pFC.Update(Nothing, False)
            Dim pTmpFeat As IFeature
            pTmpFeat = pTmpFCursor.NextFeature
            If Not pTmpFeat Is Nothing Then
                Do Until pTmpFeat Is Nothing
                    ' DeleteFeature removes the feature the cursor last returned, so each delete
                    ' is followed by fetching the next one; an empty class skips the loop.
                    pTmpFCursor.DeleteFeature()
                    pTmpFeat = pTmpFCursor.NextFeature
                Loop
            End If
            ReleaseComObject(pTmpFCursor)
            pTmpFCursor = Nothing
            ' Reopens the held cursor and buffer with the previous cursor kind, so the emptied
            ' class is ready for inserting or reading again.
            Return SetFC(m_pFC, m_pCursorType)

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 注記追加
    ''' </summary>
    ''' <param name="stPrm"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddAnnotation(ByVal stPrm As PrmAnnotation) As Boolean
        Try
            Dim pTxtElm As ITextElement
            pTxtElm = New TextElementClass()
            pTxtElm.ScaleText = True
            Dim pEnc As Encoding = Encoding.GetEncoding("shift_jis")
            ' Text longer than 254 Shift_JIS bytes is cut to at most its first 254 bytes without
            ' splitting a character; for example a 300-byte label keeps 254 or 253.
            Dim int As Integer = pEnc.GetByteCount(stPrm.strText)
            If int > 254 Then
                Dim strBytes As Byte() = pEnc.GetBytes(stPrm.strText)
                Dim intCut As Integer = 254
                ' Both the full byte array and its first 254 bytes are decoded. If the shorter
                ' text is not a prefix of the full text, byte 254 fell inside a two-byte
                ' character, so one byte fewer is kept.
                If Not pEnc.GetString(strBytes).StartsWith(pEnc.GetString(strBytes, 0, intCut), StringComparison.Ordinal) Then intCut = 253
                stPrm.strText = pEnc.GetString(strBytes, 0, intCut)
            End If

            pTxtElm.Text = stPrm.strText
            Dim pElm As IElement
            pElm = pTxtElm
            ' The geometry places the element; the same geometry is later the origin for rotation.
            pElm.Geometry = stPrm.pGeom

            Dim pSymElm As ISymbolCollectionElement
            pSymElm = pTxtElm
            ' Font name, color, spacing and size are applied only when given, so unset structure
            ' fields keep the element's defaults.
            If Not IsNothing(stPrm.strFontName) Then
                pSymElm.FontName = stPrm.strFontName
            End If
            pSymElm.Italic = stPrm.blItalic
            pSymElm.Bold = stPrm.blBold
            If stPrm.dblFontSpace > 0 Then
                pSymElm.CharacterSpacing = stPrm.dblFontSpace
            End If

            Dim pGrpSym As IGroupSymbolElement
            pGrpSym = pTxtElm
            If stPrm.dblFontSize > 0 Then
                pGrpSym.Size = stPrm.dblFontSize
            End If
            If Not IsNothing(stPrm.pColor) Then
                pGrpSym.Color = stPrm.pColor
            End If

            '注記位置（特殊なパターンのみ対応）
            If stPrm.blHolizontal Then
                ' The two cases differ only in symbol id and vertical anchor; horizontal alignment
                ' is full in both.
                pGrpSym.SymbolID = 2
                pGrpSym.HorizontalAlignment = esriTextHorizontalAlignment.esriTHAFull
                pGrpSym.VerticalAlignment = esriTextVerticalAlignment.esriTVABottom
            Else
                pGrpSym.SymbolID = 1
                pGrpSym.HorizontalAlignment = esriTextHorizontalAlignment.esriTHAFull
                pGrpSym.VerticalAlignment = esriTextVerticalAlignment.esriTVATop
            End If

            'ラベル回転処理
            Dim pTrans2D As ITransform2D
            pTrans2D = pTxtElm
            If Not stPrm.dblAngle = 0 Then
                ' Degrees become radians about the element's own geometry; for example, 90 gives
                ' 90 / 180 × 3.14159264 ≈ 1.5708.
                pTrans2D.Rotate(stPrm.pGeom, stPrm.dblAngle / 180 * 3.14159264)
            End If

            Dim pFtr As IFeature
            ' The buffer is cast to a feature and then to an annotation feature, so SetFC must
            ' have been given an annotation class opened with INSERT.
            pFtr = m_pFBuffer
            Dim pAnnoFtr As IAnnotationFeature
            pAnnoFtr = pFtr

            pAnnoFtr.Annotation = pTxtElm

            ' Inserts through the held insert cursor; the same buffer is reused for the next
            ' label.
            m_pFCursor.InsertFeature(m_pFBuffer)
            Return True
        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' ジオメトリによるフィーチャクラス取得
    ''' </summary>
    ''' <param name="pGeometry">ジオメトリ</param>
    ''' <param name="strSql">WHERE句</param>
    ''' <param name="enmSpaType">条件</param>
    ''' <param name="enmCursorType">カーソルタイプ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectFCByGeometry(ByVal pGeometry As IGeometry, ByVal strSql As String, _
                                       ByVal enmSpaType As esriSpatialRelEnum, ByVal enmCursorType As CursorType) As Boolean
        Try
            ' Returns False without touching the cursor when no class is set or an insert cursor
            ' is requested.
            If m_pFC Is Nothing Then Return False
            If enmCursorType = CursorType.INSERT Then Return False

            m_pSFilter.Geometry = pGeometry
            m_pSFilter.GeometryField = "Shape"
            m_pSFilter.SpatialRel = enmSpaType
            ' The spatial test on the Shape field and this where clause both have to hold for a
            ' feature to be returned.
            m_pSFilter.WhereClause = strSql

            ' The old cursor is released before the filtered one is opened in its place.
            If Not m_pFCursor Is Nothing Then
                ReleaseComObject(m_pFCursor)
                m_pFCursor = Nothing
            End If
            If enmCursorType = CursorType.UPDATE Then
                m_pFCursor = m_pFC.Update(m_pSFilter, False)
            Else
                m_pFCursor = m_pFC.Search(m_pSFilter, False)
            End If
            m_pCursorType = enmCursorType
            Return True

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' SQLによるフィーチャクラス取得
    ''' </summary>
    ''' <param name="strSql">WHERE句</param>
    ''' <param name="enmCursorType">カーソルタイプ</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SelectFCBySql(ByVal strSql As String, ByVal enmCursorType As CursorType) As Boolean
        Try
            If m_pFC Is Nothing Then Return False
            If enmCursorType = CursorType.INSERT Then Return False

            ' Only the where clause is set on the shared query filter; an empty clause selects
            ' every feature.
            m_pQFilter.WhereClause = strSql
            If Not m_pFCursor Is Nothing Then
                ReleaseComObject(m_pFCursor)
                m_pFCursor = Nothing
            End If
            If enmCursorType = CursorType.UPDATE Then
                m_pFCursor = m_pFC.Update(m_pQFilter, False)
            Else
                m_pFCursor = m_pFC.Search(m_pQFilter, False)
            End If
            m_pCursorType = enmCursorType
            Return True

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 基本フィーチャクラスソート
    ''' </summary>
    ''' <param name="strFld1"></param>
    ''' <param name="blAscend1"></param>
    ''' <param name="strFld2"></param>
    ''' <param name="blAscend2"></param>
    ''' <param name="strSql"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SortFC(ByVal strFld1 As String, ByVal blAscend1 As Boolean, _
                              ByVal strFld2 As String, ByVal blAscend2 As Boolean, ByVal strSql As String) As Boolean
        Try
            If m_pFC Is Nothing Then Return False
            Dim pTmpQFilter As IQueryFilter = Nothing

            ' An empty strSql leaves the filter Nothing, so every feature is sorted. strSql and
            ' strFld2 must not be Nothing, because their Length is read.
            If strSql.Length > 0 Then
                pTmpQFilter = New QueryFilterClass
                pTmpQFilter.WhereClause = strSql
            End If
            Dim strTmpFlds As String
            strTmpFlds = strFld1

            If strFld2.Length > 0 Then
                ' Fields are joined with a comma: strFld1 "CODE" and strFld2 "NAME" give
                ' "CODE,NAME", sorted by CODE and then by NAME within equal codes.
                strTmpFlds = strTmpFlds & "," & strFld2
            End If

            Dim pTmpTS As ITableSort = New TableSortClass
            With pTmpTS
                .Fields = strTmpFlds
                ' Ascending is set per field name, which is why Fields is assigned first.
                pTmpTS.Ascending_2(strFld1) = blAscend1
                If strFld2.Length > 0 Then pTmpTS.Ascending_2(strFld2) = blAscend2
                .QueryFilter = pTmpQFilter
                .Table = m_pFC
            End With

            ' Sort runs with no progress or cancel tracker; its sorted rows then replace the held
            ' cursor.
            pTmpTS.Sort(Nothing)
            If Not m_pFCursor Is Nothing Then
                ReleaseComObject(m_pFCursor)
                m_pFCursor = Nothing
            End If
            ' The new cursor's kind is not recorded, so m_pCursorType keeps whatever the previous
            ' call set.
            m_pFCursor = pTmpTS.Rows

            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "table"
    ''' <summary>
    ''' テーブルセット
    ''' </summary>
    ''' <param name="pTbl"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetTbl(ByVal pTbl As ITable, ByVal enmCursorType As CursorType) As Boolean
        Try
            ' Same sequence as SetFC, applied to a table: store it, release the old cursor, then
            ' create a fresh buffer and a cursor of the requested kind; a Nothing table only
            ' clears them.
            m_pTbl = pTbl
            If Not m_pBuffer Is Nothing Then m_pBuffer = Nothing
            If Not m_pCursor Is Nothing Then
                ReleaseComObject(m_pCursor)
                m_pCursor = Nothing
                m_pCursorType = CursorType.SEARCH
            End If

            If Not m_pTbl Is Nothing Then
                '新規バッファ生成
                m_pBuffer = m_pTbl.CreateRowBuffer
                'カーソル生成
                If enmCursorType = CursorType.INSERT Then
                    m_pCursor = m_pTbl.Insert(True)
                ElseIf enmCursorType = CursorType.UPDATE Then
                    m_pCursor = m_pTbl.Update(Nothing, False)
                Else
                    m_pCursor = m_pTbl.Search(Nothing, False)
                End If
                m_pCursorType = enmCursorType
            End If
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 1行取得
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetRow() As IRow
        Try
            ' Needs the cursor from SetTbl; returns Nothing once the rows run out.
            m_pRow = m_pCursor.NextRow

            If m_pRow Is Nothing Then
                Return Nothing
            Else
                Return m_pRow
            End If

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' 行追加
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddRow() As Boolean
        Try
            ' Needs an insert cursor from SetTbl with INSERT; the buffer's current values become a
            ' new row.
            m_pCursor.InsertRow(m_pBuffer)
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' テーブル内容削除
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function ClearTbl() As Boolean
        Try
            '基本データ中身削除
            Dim pTmpCursor As ICursor
            ' A temporary update cursor visits every row, and each DeleteRow removes the row it
            ' last returned.
            pTmpCursor = m_pTbl.Update(Nothing, False)
            Dim pRow As IRow = pTmpCursor.NextRow
            Do Until pRow Is Nothing
                pTmpCursor.DeleteRow()
                pRow = pTmpCursor.NextRow
            Loop

            pTmpCursor.Flush()

            ReleaseComObject(pTmpCursor)
            pTmpCursor = Nothing
            ' Rebuilds the held cursor and buffer with the previous kind; the result is not
            ' checked, so ClearTbl returns True once deletion finishes.
            SetTbl(m_pTbl, m_pCursorType)

            Return True

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "GRID"
    ''' <summary>
    ''' ラスタデータセットセット
    ''' </summary>
    ''' <param name="pRD"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetRaster(ByVal pRD As IRasterDataset) As Boolean
        Try
            ' Band 0 supplies the raw pixel access that WriteRaster needs, so data with several
            ' bands is written only to its first band.
            m_pRD = pRD
            If Not m_pRD Is Nothing Then
                Dim pRBC As IRasterBandCollection
                pRBC = m_pRD
                m_pRawPxl = pRBC.Item(0)
            End If
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' ラスタデータ書き込み
    ''' </summary>
    ''' <param name="lngCntX"></param>
    ''' <param name="lngCntY"></param>
    ''' <param name="aryVal"></param>
    ''' <param name="lngOffsetX"></param>
    ''' <param name="lngOffsetY"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function WriteRaster(ByVal lngCntX As Long, ByVal lngCntY As Long, ByVal aryVal(,) As Double, ByVal lngOffsetX As Long, ByVal lngOffsetY As Long, ByVal objDef As Object) As Boolean
        Try
            ' A given no-data value is set on the band before writing; Nothing leaves the current
            ' value.
            If Not objDef Is Nothing Then
                Dim pRProps As IRasterProps
                pRProps = m_pRawPxl
                pRProps.NoDataValue = objDef
            End If

            Dim pTmpPnt As IPnt
            pTmpPnt = New DblPnt
            ' The offset is the pixel column and row where the block's top-left corner lands; for
            ' example, (100, 50) starts writing at column 100, row 50. The size is the block's
            ' width and height in pixels.
            pTmpPnt.SetCoords(lngOffsetX, lngOffsetY)

            Dim pTmpSize As IPnt
            pTmpSize = New DblPnt
            pTmpSize.SetCoords(lngCntX, lngCntY)

            Dim pPB As IPixelBlock3
            pPB = m_pRawPxl.CreatePixelBlock(pTmpSize)
            ' The single plane of the block takes the whole array, laid out to the block size
            ' given above.
            pPB.PixelData(0) = aryVal

            m_pRawPxl.Write(pTmpPnt, pPB)

            Return True

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function
#End Region

#Region "TIN"
    ''' <summary>
    ''' セットTIN
    ''' </summary>
    ''' <param name="pTD"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SetTin(ByVal pTD As ITin) As Boolean
        Try
            m_pTD = pTD
            ' The TIN is cast to its edit interface; AddTriangle fails if SetTin has not run.
            m_pTEdit = m_pTD
            Return True
        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Triangle追加
    ''' </summary>
    ''' <param name="pShape"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddTriangle(ByVal pShape As IGeometry) As Boolean
        Try
            Dim nullValue As Object = True
            ' Each shape is added as the erase surface type with tag value 0, together with the
            ' boxed True object.
            m_pTEdit.AddShapeZ(pShape, ESRI.ArcGIS.Geodatabase.esriTinSurfaceType.esriTinHardErase, 0, nullValue)
            Return True

        Catch ex As COMException
            Throw
        Catch ex As Exception
            Throw
        End Try
    End Function

#End Region

End Class
