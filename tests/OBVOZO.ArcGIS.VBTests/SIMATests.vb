Imports System.Globalization
Imports System.Text
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Xunit

''' <summary>
''' SIMAtoGeodatabase と GeodatabasetoSIMA (007)。入力は tests/data/sima/sample.sim:
''' 画地 1 (途中に C01 の小円弧)、画地 2 (三斜 E00…E99)、路線 F00…F99、画地 3 (閉じる C01 の大円弧)、画地 4、構成点のない画地 5。
''' adjacent.sim: 辺と角を共有する画地 11・12 (三斜つき)、13、地番が空で A01 の点のない点番号 16 (座標なし)・99 を持つ 14、
''' 路線、閉じる C01 でファイルが終わる画地 15
''' </summary>
Public Class SIMATests

    ''' <summary>
    ''' tests/data/sima の simName (またはフルパスの SIMA ファイル) を新しいジオデータベース (接頭語 SIMA、Z あり) へ取り込み、そのパスを返す
    ''' </summary>
    Private Shared Function Import(ByVal wsName As String, Optional ByVal simName As String = "sample.sim") As String
        ' A fresh folder per call, so the prefix "SIMA" never collides with earlier output.
        Dim ws As String = NewWorkspace(NewDir(), wsName)
        Dim output As String = Nothing
        ' The arguments are the input file, the workspace, the prefix "SIMA", a default ("#"), and
        ' "true". Every class and table is named with the prefix.
        Assert.Equal(0, Run(output, "SIMAtoGeodatabase", Path.Combine(Data("sima"), simName), ws, "SIMA", "#", "true"))
        Assert.Equal("", output)
        Return ws
    End Function

    ''' <summary>
    ''' ファイル ジオデータベースへ取り込んで SIMA ファイルへ書き出し (画地は d00、三角形は e01 のクラスから)、その行を返す
    ''' </summary>
    Private Shared Function Export(Optional ByVal simName As String = "sample.sim", Optional ByVal d00 As String = "#", Optional ByVal e01 As String = "#") As String()
        ' The export always starts from a file geodatabase, whatever the test imports.
        Dim ws As String = Import("out.gdb", simName)
        Dim sim As String = Path.Combine(NewDir(), "out.sim")
        Dim output As String = Nothing
        ' The point class SIMA_A01 is the main input. "#" for d00 or e01 keeps the tool's default
        ' classes.
        Assert.Equal(0, Run(output, "GeodatabasetoSIMA", ws & "/SIMA_A01", d00, e01, "#", "#", "#", sim))
        Assert.Equal("", output)
        ' The result is read back with the same Shift_JIS encoding the tool writes.
        Return File.ReadAllLines(sim, Encoding.GetEncoding("shift_jis"))
    End Function

    ''' <summary>
    ''' sample.sim の行を edit で書き換えた SIMA ファイルを作り、そのパスを返す
    ''' </summary>
    Private Shared Function EditedSample(ByVal edit As Func(Of String(), IEnumerable(Of String))) As String
        Dim sim As String = Path.Combine(NewDir(), "edited.sim")
        ' edit gets every input line and returns the new sequence. The result is saved in
        ' Shift_JIS, like the input.
        File.WriteAllLines(sim, edit(File.ReadAllLines(Data("sima/sample.sim"), Encoding.GetEncoding("shift_jis"))), Encoding.GetEncoding("shift_jis"))
        Return sim
    End Function

    ''' <summary>
    ''' 比べるための形: 末尾の空の項目を除き、数値は 1040.000 も 1040 も同じ書き方にする
    ''' </summary>
    Private Shared Function Norm(ByVal line As String) As String
        Dim fields As List(Of String) = line.Split(","c).ToList()
        ' The loop removes trailing empty fields but keeps at least one, so a line like "B04,"
        ' becomes "B04".
        Do While fields.Count > 1 AndAlso fields(fields.Count - 1) = ""
            fields.RemoveAt(fields.Count - 1)
        Loop
        ' The loop starts at 1, so the record kind in field 0 is never parsed as a number.
        For i As Integer = 1 To fields.Count - 1
            Dim d As Double
            ' Only fields that parse as numbers are rewritten. "1040.000" and "1040" both become
            ' "1040", "-25" stays "-25", and names are kept as they are.
            If Double.TryParse(fields(i), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then fields(i) = d.ToString("R", CultureInfo.InvariantCulture)
        Next
        Return String.Join(",", fields)
    End Function

    ''' <summary>
    ''' head (D00 / F00) で始まり tail (D99 / F99) で終わるブロックを、出てきた順に返す
    ''' </summary>
    Private Shared Function Blocks(ByVal lines() As String, ByVal head As String, ByVal tail As String) As List(Of String)
        Blocks = New List(Of String)
        Dim cur As StringBuilder = Nothing
        For Each line As String In lines.Select(AddressOf Norm)
            ' A head line starts a new block. A block that is still open is dropped.
            If line.StartsWith(head & ",") Then cur = New StringBuilder()
            If cur IsNot Nothing Then cur.AppendLine(line)
            ' tail is compared with the whole normalized line, so only a bare "D99" or "F99"
            ' closes a block. Lines outside blocks are ignored.
            If line = tail AndAlso cur IsNot Nothing Then
                Blocks.Add(cur.ToString())
                cur = Nothing
            End If
        Next
    End Function

    ''' <summary>
    ''' 画地 KAKUCHINO の D00 ポリゴン
    ''' </summary>
    Private Shared Function Parcel(ByVal ws As String, ByVal kakuchiNo As Integer) As IGeometry
        ' Single throws unless exactly one D00 feature has that parcel number.
        Return CType(Rows(ws, "SIMA_D00").Single(Function(r) CInt(Value(r, "KAKUCHINO")) = kakuchiNo), IFeature).Shape
    End Function

    Private Shared Function Block(ByVal lines() As String, ByVal head As String) As String()
        ' The comma added to head keeps "D00,1" from matching "D00,11,…". The block is split back
        ' into its normalized lines.
        Return Blocks(lines, "D00", "D99").Single(Function(b) b.StartsWith(head & ",")).Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    <Theory>
    <InlineData("out.gdb")>
    <InlineData("out.mdb")>
    Public Sub ImportWritesEachRecordKindWithInputValues(ByVal wsName As String)
        Dim ws As String = Import(wsName)
        ' An ordinal sort makes the order independent of culture. Exactly these nine data sets
        ' must exist.
        Assert.Equal({"SIMA_A01", "SIMA_B01", "SIMA_B04", "SIMA_C01", "SIMA_D00", "SIMA_D00_Line", "SIMA_D00_T", "SIMA_E01", "SIMA_F00"}, Names(ws).OrderBy(Function(n) n, StringComparer.Ordinal).ToArray())

        ' A01: SIMA の X (北) は地図の Y
        Dim a01 As List(Of IRow) = Rows(ws, "SIMA_A01")
        Assert.Equal(19, a01.Count)
        Assert.Equal("境界１", Value(a01(0), "PNTNAME"))
        Assert.Equal(36.5, CDbl(Value(a01(0), "GEOIDHGT")))
        Dim p As IPoint = CType(a01(0), IFeature).Shape
        ' As in A01, the SIMA X (north) goes to map Y and Y to map X; Z keeps the height.
        Assert.Equal({2000.0, 1040.0, 10.1}, {p.X, p.Y, p.Z})

        ' D00: 画地 1 の 2 番目の区間は半径 25 の時計回りの小円弧
        Assert.Equal({"100-1", "１０１番", "102", "103"}, Rows(ws, "SIMA_D00").Select(Function(r) CStr(Value(r, "CHIBAN"))).ToArray())
        Dim arc As ICircularArc = CType(Parcel(ws, 1), ISegmentCollection).Segment(1)
        ' Segment(1) is the parcel's second segment. The arc's center and radius are computed from
        ' its end points and the C01 record.
        Assert.Equal({2015.0, 1020.0, 25.0}, {arc.CenterPoint.X, arc.CenterPoint.Y, arc.Radius})
        Assert.False(arc.IsCounterClockwise)
        Assert.Equal(4, Rows(ws, "SIMA_D00_Line").Count)
        Assert.Equal("104", Value(Rows(ws, "SIMA_D00_T").Single(), "CHIBAN"))
        ' The RADIUS field keeps the signed -25 from the file, while the geometry has radius 25
        ' and runs clockwise.
        Assert.Equal({-25.0, 2.0, 3.0}, Rows(ws, "SIMA_C01").Take(1).Select(Function(r) {CDbl(Value(r, "RADIUS")), CDbl(Value(r, "FRMPNTNO")), CDbl(Value(r, "TOPNTNO"))}).Single())

        ' E01: 三角形 5-6-7 と 5-7-8
        Dim e01 As List(Of IRow) = Rows(ws, "SIMA_E01")
        ' The three point numbers of each triangle, joined in field order.
        Assert.Equal({"5-6-7", "5-7-8"}, e01.Select(Function(r) Value(r, "APNTNO") & "-" & Value(r, "BPNTNO") & "-" & Value(r, "CPNTNO")).ToArray())
        Assert.Equal(24.0, CDbl(Value(e01(1), "HEIGHT")))

        ' F00: 路線と幅杭
        Dim f00 As IRow = Rows(ws, "SIMA_F00").Single()
        Assert.Equal("市道１号線", Value(f00, "ROSENNAME"))
        Dim route As IPointCollection = CType(f00, IFeature).Shape
        ' Points 0 and 2 of the route line: its start and its third vertex.
        Assert.Equal({2100.0, 1000.0, 2130.0, 1080.0}, {route.Point(0).X, route.Point(0).Y, route.Point(2).X, route.Point(2).Y})
        Dim b04 As IRow = Rows(ws, "SIMA_B04").Single()
        ' The single width stake: point 30, measured from B01 point 20, at distance 10 and width
        ' 5.
        Assert.Equal({30.0, 20.0, 10.0, 5.0}, {CDbl(Value(b04, "PNTNO")), CDbl(Value(b04, "PNTNOB01")), CDbl(Value(b04, "DISTANCE")), CDbl(Value(b04, "WIDTH"))})
        Assert.Equal(18, Rows(ws, "SIMA_B01").Count)
    End Sub

    <Fact>
    Public Sub ExportWritesBackThePointsParcelsArcsTrianglesAndRoute()
        Dim input() As String = File.ReadAllLines(Data("sima/sample.sim"), Encoding.GetEncoding("shift_jis"))
        Dim lines() As String = Export()

        ' Only A01 lines are compared, after Norm, so "1040.000" in the input matches "1040" in
        ' the output.
        Assert.Equal(input.Where(Function(l) l.StartsWith("A01,")).Select(AddressOf Norm).ToArray(), lines.Where(Function(l) l.StartsWith("A01,")).Select(AddressOf Norm).ToArray())
        ' Each parcel block must come back whole and in the same order; this includes its B01, C01
        ' and E lines.
        Assert.Equal(Blocks(input, "D00", "D99"), Blocks(lines, "D00", "D99"))
        Assert.Equal(Blocks(input, "F00", "F99"), Blocks(lines, "F00", "F99"))
    End Sub

    <Fact>
    Public Sub ImportRefusesSymbolPrefixExistingA01AndFolder()
        Dim ws As String = Import("out.gdb")
        Dim output As String = Nothing

        ' The prefix "S-1" is refused before any class is created.
        Assert.Equal(1, Run(output, "SIMAtoGeodatabase", Data("sima/sample.sim"), ws, "S-1", "#", "true"))
        Assert.Contains("ERROR: パラメータ 2 (output_pfx): 「出力データ名」に使用できない文字が含まれています", output)

        ' The same prefix again is refused, because SIMA_A01 already exists from the first import.
        Assert.Equal(1, Run(output, "SIMAtoGeodatabase", Data("sima/sample.sim"), ws, "SIMA", "#", "true"))
        Assert.Contains("ERROR: パラメータ 2 (output_pfx): 出力フィーチャクラスが既に存在しています", output)

        Dim folder As String = NewDir()
        Assert.Equal(1, Run(output, "SIMAtoGeodatabase", Data("sima/sample.sim"), folder, "SIMA", "#", "true"))
        Assert.Contains("ERROR: パラメータ 1 (output_ws): フォルダーには出力できません", output)
        ' The refusal happens before anything is written, so the folder stays empty.
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Sub

    <Fact>
    Public Sub ImportKeepsParcelsAfterAnArcParcel()
        ' 円弧のある画地の後も、構成点の数が画地数 - 1 (4) の画地で読み込みを打ち切らない
        Dim ws As String = Import("out.gdb")
        ' Parcels 1 to 4 become polygons. Parcel 5, which has no points, goes only to the D00_T
        ' table.
        Assert.Equal({1, 2, 3, 4}, Rows(ws, "SIMA_D00").Select(Function(r) CInt(Value(r, "KAKUCHINO"))).ToArray())
        Assert.Equal(5, CInt(Value(Rows(ws, "SIMA_D00_T").Single(), "KAKUCHINO")))
    End Sub

    <Fact>
    Public Sub ImportDoesNotJoinRoutePointsToTheNextParcel()
        ' D99 と次の D00 の間の路線の B01 は画地 3 の構成点にならない: 画地 3 は K9, K10, K11 と閉じる円弧
        Dim ring As IPointCollection = Parcel(Import("out.gdb"), 3)
        ' Four points: K9, K10, K11, and the start point again, reached by the closing arc.
        Assert.Equal(4, ring.PointCount)
        Assert.Equal({2000.0, 940.0}, {ring.Point(0).X, ring.Point(0).Y})
        Dim closing As ICircularArc = CType(ring, ISegmentCollection).Segment(2)
        ' The third segment is the closing arc, from K11 (2030, 900) back to K9 (2000, 940).
        Assert.Equal({2030.0, 900.0, 2000.0, 940.0}, {closing.FromPoint.X, closing.FromPoint.Y, closing.ToPoint.X, closing.ToPoint.Y})
    End Sub

    <Fact>
    Public Sub ExportWritesTheClosingArcOfAParcel()
        ' 閉じる区間が円弧なら D99 の直前に C01 を書く (終点は始点なので B01 は書かない)
        Dim parcel3() As String = Block(Export(), "D00,3")
        ' D00, then the three B01 lines of K9 to K11. No B01 is written for the start point at the
        ' end.
        Assert.Equal({"D00,3,102,1", "B01,9,K9", "B01,10,K10", "B01,11,K11"}, parcel3.Take(4).ToArray())
        Assert.StartsWith("C01,", parcel3(4))
        ' The C01 comes right before D99, at index 4.
        Assert.Equal("D99", parcel3(5))
    End Sub

    <Fact>
    Public Sub ExportWritesKubun1ForArcsOver180Degrees()
        ' 中心角はラジアン: 画地 3 の大円弧は区分 1、画地 1 の小円弧は区分 0
        Dim lines() As String = Export()
        ' The values are normalized by Block. Parcel 3's arc is at index 4, after D00 and three
        ' B01 lines; it spans over 180 degrees, so its class value is 1.
        Assert.Equal("C01,1,-30", Block(lines, "D00,3")(4))
        ' Parcel 1's small arc is at index 3 of its block, with class value 0.
        Assert.Equal("C01,0,-25", Block(lines, "D00,1")(3))
    End Sub

    <Fact>
    Public Sub ImportKeepsEmptyValuesSkipsUnknownPointsAndClosesArcsAtTheFirstPoint()
        Dim ws As String = Import("out.gdb", "adjacent.sim")

        ' 空の地番 (画地 14) と空の点名は前のレコードの値を引き継がない
        Assert.Equal({"５０", "５２", "５１", "", "５３"}, Rows(ws, "SIMA_D00").Select(Function(r) CStr(Value(r, "CHIBAN"))).ToArray())
        Dim e01 As List(Of IRow) = Rows(ws, "SIMA_E01")
        ' Triangles 3 and 4 keep their own empty name fields instead of filling them from a
        ' neighboring record.
        Assert.Equal({"北東角,,K6", "北東角,K6,"}, e01.Skip(2).Take(2).Select(Function(r) Value(r, "APNTNAME") & "," & Value(r, "BPNTNAME") & "," & Value(r, "CPNTNAME")).ToArray())

        ' A01 の点のない点番号 (16, 99) は構成点にならず、取り込みは続く
        Assert.Equal(5, CType(Parcel(ws, 14), IPointCollection).PointCount)
        ' Parcel 14's B01 rows in order: only the points that exist in A01.
        Assert.Equal({7, 9, 10, 8}, Rows(ws, "SIMA_B01").Where(Function(r) CInt(Value(r, "DFNO")) = 14).Select(Function(r) CInt(Value(r, "PNTNO"))).ToArray())
        ' The fifth triangle still stores 16, 9 and 99 as its point numbers, even though two of
        ' them have no A01 point.
        Assert.Equal("16-9-99", Value(e01(4), "APNTNO") & "-" & Value(e01(4), "BPNTNO") & "-" & Value(e01(4), "CPNTNO"))

        ' 最後の B01 の後の C01 (閉じる円弧) の終点はブロックの始点
        Assert.Equal({-10.0, 22.0, 20.0}, Rows(ws, "SIMA_C01").Select(Function(r) {CDbl(Value(r, "RADIUS")), CDbl(Value(r, "FRMPNTNO")), CDbl(Value(r, "TOPNTNO"))}).Single())
    End Sub

    <Fact>
    Public Sub ExportWritesTrianglesUnderTheParcelTheyLieIn()
        ' 画地 12 の三角形は画地 11 と角や辺を共有しても 12 に書く。空の地番は空のまま書く
        Dim input() As String = File.ReadAllLines(Data("sima/adjacent.sim"), Encoding.GetEncoding("shift_jis"))
        Dim lines() As String = Export("adjacent.sim")
        For Each head As String In {"D00,11", "D00,12"}
            ' For each of parcels 11 and 12, the output block's E01 lines must equal the input's,
            ' in the same order.
            Assert.Equal(Block(input, head).Where(Function(l) l.StartsWith("E01,")), Block(lines, head).Where(Function(l) l.StartsWith("E01,")))
        Next
        ' The header of parcel 14 keeps an empty CHIBAN field between the parcel number and the
        ' last field.
        Assert.Equal("D00,14,,1", Block(lines, "D00,14")(0))
    End Sub

    <Fact>
    Public Sub ExportFromD00LinesWritesTheTrianglesUnderTheirParcel()
        ' 画地が線 (SIMA_D00_Line) でも、画地 2 の三角形 E00…E99 を画地 2 の下に書く
        Dim input() As String = File.ReadAllLines(Data("sima/sample.sim"), Encoding.GetEncoding("shift_jis"))
        ' The parcels are read from the line class and the triangles from SIMA_E01, instead of the
        ' defaults.
        Dim lines() As String = Export(d00:="SIMA_D00_Line", e01:="SIMA_E01")
        ' "E0" matches E00, E01 and E99, so the whole triangle section of parcel 2 is compared.
        Assert.Equal(Block(input, "D00,2").Where(Function(l) l.StartsWith("E0")), Block(lines, "D00,2").Where(Function(l) l.StartsWith("E0")))
    End Sub

    <Fact>
    Public Sub ImportWritesTheLastTableToTheWorkspaceFile()
        ' 最後に書くのが表 (構成点のない画地 5 の D00_T) でも、取り込みが終わればその行はワークスペースのファイルにある
        Dim ws As String = Import("out.gdb", EditedSample(Function(l) l.Take(29).Concat(l.Skip(60))))
        ' The check reads workspace.json in the workspace folder and looks for the CHIBAN value
        ' 104 there.
        Assert.Contains("""CHIBAN"": ""104""", File.ReadAllText(Path.Combine(ws, "workspace.json")))
    End Sub

    <Fact>
    Public Sub ExportAfterAFailedExportWritesTheSameFile()
        ' 路線種別のない路線で書き出しが止まっても、出力ファイルは開いたまま残らず、同じファイルへ書き出し直せる
        Dim ws As String = Import("out.gdb", EditedSample(Function(l) l.Select(Function(x) If(x.StartsWith("F00,"), "F00,1,1,市道１号線,,", x))))
        ' A second, unedited import into its own folder is used for the export that should
        ' succeed.
        Dim wsFixed As String = Import("out.gdb")
        Dim sim As String = Path.Combine(NewDir(), "out.sim")
        Dim output As String = Nothing
        Assert.Equal(1, Run(output, "GeodatabasetoSIMA", ws & "/SIMA_A01", "#", "#", "#", "#", "#", sim))
        ' The empty route type stops the export with exit code 1, and the message names TYPE.
        Assert.Contains("「TYPE」がNULLです", output)

        ' The second export goes to the same sim path. It succeeds only if the failed run left
        ' that file free to write.
        Assert.Equal(0, Run(output, "GeodatabasetoSIMA", wsFixed & "/SIMA_A01", "#", "#", "#", "#", "#", sim))
        Assert.Equal("", output)
    End Sub

    <Fact>
    Public Sub ExportWritesNullNamesAndValuesAsEmpty()
        ' 点 1〜3 の点名 (点 3 は円弧の終点)、画地 1 の地番、路線名、三角形の点名、幅杭の表と画地 5 の表の値が Null でも、書き出しは止まらずその項目を空に書く
        Dim ws As String = Import("out.gdb")
        For Each fields() As String In {({"SIMA_A01", "PNTNAME"}), ({"SIMA_D00", "CHIBAN"}), ({"SIMA_F00", "ROSENNAME"}), ({"SIMA_E01", "APNTNAME", "BPNTNAME", "CPNTNAME"}),
                                        ({"SIMA_B04", "PNTNO", "PNTNAME", "DISTANCE", "WIDTH"}), ({"SIMA_D00_T", "KAKUCHINO", "CHIBAN", "TYPE"})}
            ' Three A01 rows are changed, because point 3 is also an arc end point; the other data
            ' sets get one row each.
            For Each pRow As IRow In Rows(ws, fields(0)).Take(If(fields(0) = "SIMA_A01", 3, 1))
                For Each field As String In fields.Skip(1)
                    pRow.Value(pRow.Fields.FindField(field)) = DBNull.Value
                Next
                ' Store writes all the Null fields of the row back at once.
                pRow.Store()
            Next
        Next
        Dim sim As String = Path.Combine(NewDir(), "out.sim")
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "GeodatabasetoSIMA", ws & "/SIMA_A01", "#", "#", "#", "#", "#", sim))
        Dim lines() As String = File.ReadAllLines(sim, Encoding.GetEncoding("shift_jis")).Select(AddressOf Norm).ToArray()
        ' The expected lines are shown after Norm. Empty names show up as ",,", and B04 and D00
        ' lines whose values are all Null shrink to the record kind alone.
        For Each line As String In {"A01,2,,1040,2030,10.2", "D00,1,,1", "B01,2", "B01,3", "E01,5,,6,,7", "F00,1,1,,4", "B04", "D00"}
            Assert.Contains(line, lines)
        Next
    End Sub
End Class
