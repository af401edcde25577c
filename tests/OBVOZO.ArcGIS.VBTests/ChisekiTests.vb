Imports System.Text
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports Xunit

''' <summary>
''' chiseki2000toGeodatabase と Geodatabasetochiseki2000 (001)。入力は tests/data/chiseki の 2 地区 CHIKU01、CHIKU02
''' (.HED と大文字の拡張子、Shift_JIS)
''' </summary>
Public Class ChisekiTests

    ''' <summary>
    ''' The ten file extensions of one area. CopyChiku01 copies a file of each kind, and
    ''' ExportWritesBackEachFileOfTheArea compares each kind line by line after the round trip.
    ''' </summary>
    Private Shared ReadOnly Kinds() As String = {"HED", "MAP", "PNT", "POL", "ATR", "COS", "UND", "LIN", "TCP", "TXT"}

    ''' <summary>
    ''' 入力フォルダの全地区を新しいジオデータベースへ取り込み、そのパスを返す
    ''' </summary>
    Private Shared Function Import(ByVal wsName As String, ByVal combine As String) As String
        ' Each call makes a fresh folder, so no two tests share a workspace and the output
        ' workspace is always empty when the tool starts.
        Dim ws As String = NewWorkspace(NewDir(), wsName)
        Dim output As String = Nothing
        ' "#" leaves the output data name at its default. combine is passed as the text "true" or
        ' "false", because every tool argument is a string. Exit code 0 means success.
        Assert.Equal(0, Run(output, "chiseki2000toGeodatabase", Data("chiseki"), "#", ws, combine))
        ' An empty output means the tool printed no message at all, not even a warning.
        Assert.Equal("", output)
        Return ws
    End Function

    ''' <summary>
    ''' HED_name から出力ファイル outPath (拡張子なし) へ書き出す
    ''' </summary>
    Private Shared Function Export(ByRef output As String, ByVal ws As String, ByVal name As String, ByVal outPath As String) As Integer
        ' The first argument is the HED_ table of the area inside ws. The nine "#" keep the other
        ' inputs at their defaults. outPath comes last, with no extension; later tests read the
        ' written files as outPath & ".HED", outPath & ".PNT" and so on.
        Return Run(output, "Geodatabasetochiseki2000", ws & "/HED_" & name, "#", "#", "#", "#", "#", "#", "#", "#", "#", outPath)
    End Function

    ''' <summary>
    ''' CHIKU01 の全ファイルを新しいフォルダへ写し、そのパスを返す
    ''' </summary>
    Private Shared Function CopyChiku01() As String
        ' The tests edit this copy, so the files under tests/data stay unchanged for the other
        ' tests.
        Dim dir As String = NewDir()
        For Each kind As String In Kinds
            ' File.Copy throws if the copy already exists, so this only works on the new, empty
            ' folder.
            File.Copy(Data("chiseki/CHIKU01." & kind), Path.Combine(dir, "CHIKU01." & kind))
        Next
        Return dir
    End Function

    ''' <summary>
    ''' フィーチャの形の頂点 (X, Y の並び)
    ''' </summary>
    Private Shared Function Points(ByVal pRow As IRow) As Double()
        ' The cast needs a row from a feature class; a plain table row would fail here.
        Dim shape As IGeometry = CType(pRow, IFeature).Shape
        ' For a point only X and Y are returned, so the comparisons that use Points ignore Z.
        If TypeOf shape Is IPoint Then Return {CType(shape, IPoint).X, CType(shape, IPoint).Y}
        ' Every other shape is read through IPointCollection, which lists vertices in stored
        ' order. A closed ring repeats its first point at the end, which is why the rectangles
        ' below have five pairs.
        Dim pc As IPointCollection = shape
        Return Enumerable.Range(0, pc.PointCount).SelectMany(Function(i) {pc.Point(i).X, pc.Point(i).Y}).ToArray()
    End Function

    ''' <summary>
    ''' The same checks run on a file geodatabase and on an Access .mdb. NewWorkspace creates these
    ''' two in different ways.
    ''' </summary>
    <Theory>
    <InlineData("out.gdb")>
    <InlineData("out.mdb")>
    Public Sub ImportWritesEachAreaToItsOwnTables(ByVal wsName As String)
        ' With combine "false", each area gets its own tables, named with the area name.
        Dim ws As String = Import(wsName, "false")
        Dim names As List(Of String) = ToolRun.Names(ws)
        For Each area As String In {"CHIKU01", "CHIKU02"}
            For Each n As String In {"HED_", "MAP_", "MAP_{0}_N", "PNT_", "POL_", "POL_{0}_LINE", "POL_{0}_N", "ATR_", "ATR_{0}_N", "COS_", "COS_{0}_N", "UND_", "UND_{0}_N", "LIN_", "LIN_{0}_N", "TCP_", "TXT_"}
                ' Patterns with {0} put the area in the middle, so "POL_{0}_LINE" becomes
                ' "POL_CHIKU01_LINE". The other patterns just have the area appended, so "HED_"
                ' becomes "HED_CHIKU01".
                Assert.Contains(If(n.Contains("{0}"), String.Format(n, area), n & area), names)
            Next
        Next

        ' Single throws unless the HED table holds exactly one row for the area.
        Assert.Equal("一丁目", Value(Rows(ws, "HED_CHIKU01").Single(), "CHIKUMEI"))
        Assert.Equal("二丁目", Value(Rows(ws, "HED_CHIKU02").Single(), "CHIKUMEI"))

        ' x (北) は地図の Y
        Dim pnt As List(Of IRow) = Rows(ws, "PNT_CHIKU01")
        ' The rows come back in file order, P1 through P6.
        Assert.Equal({"P1", "P2", "P3", "P4", "P5", "P6"}, pnt.Select(Function(r) CStr(Value(r, "PNTNAME"))).ToArray())
        Dim p As IPoint = CType(pnt(0), IFeature).Shape
        ' Map X 2010 comes from the file's y column and map Y -950 from its x column. Z keeps the
        ' height 10.1.
        Assert.Equal({2010.0, -950.0, 10.1}, {p.X, p.Y, p.Z})

        Dim pol As List(Of IRow) = Rows(ws, "POL_CHIKU02")
        Assert.Equal({"2-1", "2-2"}, pol.Select(Function(r) CStr(Value(r, "CHIBAN"))).ToArray())
        ' The first parcel, 2-1, is a rectangle stored as a closed ring: four corners plus the
        ' start point again.
        Assert.Equal({2210.0, -950.0, 2240.0, -950.0, 2240.0, -980.0, 2210.0, -980.0, 2210.0, -950.0}, Points(pol(0)))
        ' The two parcels of CHIKU02 give eight rows in the boundary-line table.
        Assert.Equal(8, Rows(ws, "POL_CHIKU02_LINE").Count)

        ' Index 1 is the second row, MAP01. The file lists MAP02 first.
        Dim map As IRow = Rows(ws, "MAP_CHIKU01")(1)
        Assert.Equal("MAP01", Value(map, "MAPNO"))
        ' The sheet outline is also a closed rectangle, 100 by 100 map units.
        Assert.Equal({2000.0, -1000.0, 2000.0, -900.0, 2100.0, -900.0, 2100.0, -1000.0, 2000.0, -1000.0}, Points(map))

        Assert.Equal("千代田太郎", Value(Rows(ws, "ATR_CHIKU01").First(), "SHOYUSHA"))
        ' The owner child table keeps only S101 and S103, in file order.
        Assert.Equal({"S101", "S103"}, Rows(ws, "COS_CHIKU01_N").Select(Function(r) CStr(Value(r, "SHOYUCODE"))).ToArray())
        Assert.Equal({"1-3", "1-4"}, Rows(ws, "UND_CHIKU01_N").Select(Function(r) CStr(Value(r, "CHIBAN"))).ToArray())
        Assert.Equal({2010.0, -980.0, 2010.0, -950.0, 2040.0, -950.0}, Points(Rows(ws, "LIN_CHIKU01").First()))
        Dim tcp As IRow = Rows(ws, "TCP_CHIKU02").Single()
        Assert.Equal("T11", Value(tcp, "ZUKONTEN"))
        ' The single control point becomes a point feature, so Points returns one X, Y pair.
        Assert.Equal({2200.0, -900.0}, Points(tcp))
        Assert.Equal({"所有権移転", "地目変更"}, Rows(ws, "TXT_CHIKU01").Select(Function(r) CStr(Value(r, "TOUKINAIYO"))).ToArray())
    End Sub

    <Fact>
    Public Sub ImportCombinedPutsBothAreasUnderTheFirstName()
        ' With combine "true", both areas are written to the tables named after the first area,
        ' CHIKU01.
        Dim ws As String = Import("out.gdb", "true")
        Assert.DoesNotContain(ToolRun.Names(ws), Function(n) n.Contains("CHIKU02"))
        Assert.Equal({"一丁目", "二丁目"}, Rows(ws, "HED_CHIKU01").Select(Function(r) CStr(Value(r, "CHIKUMEI"))).ToArray())
        Dim pnt As List(Of IRow) = Rows(ws, "PNT_CHIKU01")
        ' 12 points: six from each area.
        Assert.Equal(12, pnt.Count)
        ' pnt(6) is the first point of the second area. Its name gets the prefix "1_", so it stays
        ' distinct from CHIKU01's own P1.
        Assert.Equal("1_P1", Value(pnt(6), "PNTNAME"))
        ' Only the name changes; the coordinates are read as usual.
        Assert.Equal({2210.0, -950.0}, Points(pnt(6)))
    End Sub

    <Fact>
    Public Sub ExportWritesBackEachFileOfTheArea()
        Dim ws As String = Import("out.gdb", "false")
        Dim dir As String = NewDir()
        Dim output As String = Nothing
        For Each area As String In {"CHIKU01", "CHIKU02"}
            ' Each area is written to its own base name in the same folder, so the two exports
            ' write different files.
            Assert.Equal(0, Export(output, ws, area, Path.Combine(dir, area)))
            Assert.Equal("", output)
            For Each kind As String In Kinds
                ' Both sides are read as Shift_JIS lines. The two files must match line by line,
                ' with no change of text or number format.
                Assert.Equal(File.ReadAllLines(Data("chiseki/" & area & "." & kind), Encoding.GetEncoding("shift_jis")),
                             File.ReadAllLines(Path.Combine(dir, area & "." & kind), Encoding.GetEncoding("shift_jis")))
            Next
        Next
    End Sub

    <Fact>
    Public Sub ToolsRefuseExistingHedFolderWorkspaceAndSymbolName()
        Dim ws As String = Import("out.gdb", "false")
        Dim outPath As String = Path.Combine(NewDir(), "CHIKU01")
        Dim output As String = Nothing

        ' 書き出しの結果 (CHIKU01.HED) が既にある
        Assert.Equal(0, Export(output, ws, "CHIKU01", outPath))
        ' The first export already created CHIKU01.HED, so the same outPath now gives exit code 1
        ' and nothing is overwritten.
        Assert.Equal(1, Export(output, ws, "CHIKU01", outPath))
        Assert.Contains("「出力ファイル名」に既存ファイルが指定されています", output)

        Dim folder As String = NewDir()
        ' A plain folder, not a geodatabase, is refused as the output workspace.
        Assert.Equal(1, Run(output, "chiseki2000toGeodatabase", Data("chiseki"), "#", folder, "false"))
        Assert.Contains("ERROR: パラメータ 2 (output_ws): フォルダーには出力できません", output)
        ' The refusal happens before anything is written, so the folder stays empty.
        Assert.Empty(Directory.GetFileSystemEntries(folder))

        ' The data name "CHIKU01 C-1" is refused as a name.
        Assert.Equal(1, Run(output, "chiseki2000toGeodatabase", Data("chiseki"), "CHIKU01 C-1", ws, "false"))
        Assert.Contains("「出力データ名」に使用できない文字が含まれています", output)
    End Sub

    <Fact>
    Public Sub CombinedCosKeyOfSecondAreaCarriesTheAreaIndex()
        ' COS の鍵は ATR と同じく 2 番目の地区で "1_" が付く
        Dim ws As String = Import("out.gdb", "true")
        ' CHIKU01 has two ATR records, so index 2 is the first record of CHIKU02. Its key gets the
        ' "1_" prefix.
        Assert.Equal("1_1012012-1", Value(Rows(ws, "ATR_CHIKU01")(2), "KEYFLD"))
        ' One COS row per area; only the second area's key is prefixed.
        Assert.Equal({"1012011-1", "1_1012012-1"}, Rows(ws, "COS_CHIKU01").Select(Function(r) CStr(Value(r, "KEYFLD"))).ToArray())
        ' Indices 0 and 1 are CHIKU01's owners S101 and S103, so index 3 is CHIKU02's second
        ' owner. It carries the prefixed key.
        Assert.Equal("1_1012012-1", Value(Rows(ws, "COS_CHIKU01_N")(3), "KEYFLD"))
    End Sub

    <Fact>
    Public Sub CombinedUndKeyOfSecondAreaCarriesTheAreaIndex()
        Dim ws As String = Import("out.gdb", "true")
        ' Same rule as COS: the second area's key becomes "1_1012012-3".
        Assert.Equal({"1012011-3", "1_1012012-3"}, Rows(ws, "UND_CHIKU01").Select(Function(r) CStr(Value(r, "KEYFLD"))).ToArray())
        ' UND_N holds CHIKU01's 1-3 and 1-4 at indices 0 and 1, so index 3 is CHIKU02's second
        ' row.
        Assert.Equal("1_1012012-3", Value(Rows(ws, "UND_CHIKU01_N")(3), "KEYFLD"))
    End Sub

    <Fact>
    Public Sub AtrRecordWithEmptyTrailingFieldsKeepsItsKey()
        ' CHIKU01.ATR の 2 件目は SHOYUFORM と NUMMAPS が空 (行末の "," が削られる)
        Dim atr As List(Of IRow) = Rows(Import("out.gdb", "false"), "ATR_CHIKU01")
        ' Both records keep their keys, even though the second line ends early.
        Assert.Equal({"1012011-1", "1012011-2"}, atr.Select(Function(r) CStr(Value(r, "KEYFLD"))).ToArray())
        ' A missing trailing field may come back as DBNull or as Nothing; either one passes.
        Assert.True(IsDBNull(Value(atr(1), "SHOYUFORM")) OrElse Value(atr(1), "SHOYUFORM") Is Nothing)
    End Sub

    <Fact>
    Public Sub MapLineWithoutDatesGetsNoDateRow()
        ' CHIKU01.MAP の 1 行目 MAP02 には調査・測図年月がなく、2 行目 MAP01 にある
        Dim rows As List(Of IRow) = ToolRun.Rows(Import("out.gdb", "false"), "MAP_CHIKU01_N")
        ' Exactly one date row is written, for MAP01, joined on the map number. MAP02 gives none.
        Assert.Equal({"MAP01 R01.10 R02.03"}, rows.Select(Function(r) Value(r, "KEYFLD") & " " & Value(r, "CHOUSAYM") & " " & Value(r, "SOKUZUYM")).ToArray())
    End Sub

    <Fact>
    Public Sub FailedWriterIsReportedAsError()
        ' ATR に HED のテーブルを指定すると筆属性情報ファイルは書けない
        Dim ws As String = Import("out.gdb", "false")
        Dim output As String = Nothing
        ' The fifth argument is the ATR input. Giving it the HED table makes the ATR writer fail,
        ' and the tool exits with 1.
        Assert.Equal(1, Run(output, "Geodatabasetochiseki2000", ws & "/HED_CHIKU01", "#", "#", "#", "HED_CHIKU01", "#", "#", "#", "#", "#", Path.Combine(NewDir(), "CHIKU01")))
        Assert.Contains("筆属性情報ファイル(ATR)を出力できませんでした", output)
        ' The error message names the data set that failed.
        Assert.Contains("（データ名：HED_CHIKU01）", output)
    End Sub

    <Fact>
    Public Sub EachLinLineStartsAtItsOwnFirstPoint()
        ' 2 本目の線は P2 → P5
        Dim lin As List(Of IRow) = Rows(Import("out.gdb", "false"), "LIN_CHIKU01")
        ' Index 1 is the second line. It starts at P2 (2040, -950), not where the first line
        ' started.
        Assert.Equal({2040.0, -950.0, 2070.0, -950.0}, Points(lin(1)))
    End Sub

    <Fact>
    Public Sub OnePointParcelAndEmptyCoordinatesAreImported()
        ' 1-2 の前に境界点が 1 点だけの筆 1-9 を入れ、座標が空の点 P7 を足す
        Dim dir As String = CopyChiku01()
        Dim sjis As Encoding = Encoding.GetEncoding("shift_jis")
        Dim pol As String = Path.Combine(dir, "CHIKU01.POL")
        Dim lines As List(Of String) = File.ReadAllLines(pol, sjis).ToList()
        ' The insert goes at index 6, just before parcel 1-2. It adds a parcel header whose point
        ' count is 1, then its single point P1.
        lines.InsertRange(6, {"101,201,千代田,一丁目,1-9,1", "P1,0"})
        File.WriteAllLines(pol, lines, sjis)
        ' P7 has empty x and y fields but a height. vbCrLf ends the appended line.
        File.AppendAllText(Path.Combine(dir, "CHIKU01.PNT"), "P7,,,10.700,1,1,1,R01.10,1,1," & vbCrLf, sjis)
        Dim ws As String = NewWorkspace(NewDir(), "out.gdb")
        Dim output As String = Nothing
        ' This import reads from the edited copy, not from tests/data.
        Assert.Equal(0, Run(output, "chiseki2000toGeodatabase", dir, "#", ws, "false"))

        ' 1-2 の境界線は P2 から始まる
        Assert.Equal({"P2 P5", "P5 P6", "P6 P3", "P3 P2"}, Rows(ws, "POL_CHIKU01_LINE").Skip(4).Select(Function(r) Value(r, "STARTPNT") & " " & Value(r, "ENDPNT")).ToArray())
        Dim p7 As IRow = Rows(ws, "PNT_CHIKU01").Last()
        Assert.Equal("P7", Value(p7, "PNTNAME"))
        ' Empty coordinates are stored as Null in the X and Y fields instead of failing the
        ' import.
        Assert.True(IsDBNull(Value(p7, "X")) AndAlso IsDBNull(Value(p7, "Y")))
    End Sub

    <Fact>
    Public Sub ExportAfterEditsKeepsEachRecordWithItsOwnData()
        ' P1 と P2 の SORTID を入れ替え、1 筆目の所有者 S103 を消す (NUMRECORDS は 2 のまま)
        Dim ws As String = Import("out.gdb", "true")
        Dim pnt As List(Of IRow) = Rows(ws, "PNT_CHIKU01")
        ' Swapping SORTID 0 and 1 makes P2 sort before P1 on export. Each Store writes its row
        ' back to the geodatabase.
        pnt(0).Value(pnt(0).Fields.FindField("SORTID")) = 1
        pnt(0).Store()
        pnt(1).Value(pnt(1).Fields.FindField("SORTID")) = 0
        pnt(1).Store()
        ' Single throws unless exactly one owner row has code S103.
        Rows(ws, "COS_CHIKU01_N").Single(Function(r) CStr(Value(r, "SHOYUCODE")) = "S103").Delete()
        Dim outPath As String = Path.Combine(NewDir(), "CHIKU01")
        Dim output As String = Nothing
        Assert.Equal(0, Export(output, ws, "CHIKU01", outPath))

        Dim sjis As Encoding = Encoding.GetEncoding("shift_jis")
        Dim given() As String = File.ReadAllLines(Data("chiseki/CHIKU01.PNT"), sjis)
        ' The first two exported lines are the input lines swapped. Each whole line moved with its
        ' point, so no values got mixed between records.
        Assert.Equal({given(1), given(0)}, File.ReadAllLines(outPath & ".PNT", sjis).Take(2).ToArray())
        ' 2 筆目 (CHIKU02 の 2-1) は所有者 2 人とも書かれる
        Dim cos() As String = File.ReadAllLines(outPath & ".COS", sjis)
        ' Skip(3) drops the output's first three lines. What remains must equal CHIKU02.COS
        ' without its first line.
        Assert.Equal(File.ReadAllLines(Data("chiseki/CHIKU02.COS"), sjis).Skip(1), cos.Skip(3))
    End Sub

    <Fact>
    Public Sub OwnerLineWithoutRemarksAndEmptyMapCornerAreImportedAndExported()
        ' S101 の行から最後の「,」(備考) を除き、MAP02 の左下の x (北) を空にする
        Dim dir As String = CopyChiku01()
        Dim sjis As Encoding = Encoding.GetEncoding("shift_jis")
        Dim cosPath As String = Path.Combine(dir, "CHIKU01.COS")
        Dim lines() As String = File.ReadAllLines(cosPath, sjis)
        ' TrimEnd removes every trailing comma of the S101 line, not only the last one.
        lines(1) = lines(1).TrimEnd(","c)
        File.WriteAllLines(cosPath, lines, sjis)
        Dim mapPath As String = Path.Combine(dir, "CHIKU01.MAP")
        lines = File.ReadAllLines(mapPath, sjis)
        ' Replace finds this exact text in MAP02's line. If the text is not there, the file stays
        ' the same and the LLY check below fails.
        lines(0) = lines(0).Replace("MAP02,500,-1000.000,", "MAP02,500,,")
        File.WriteAllLines(mapPath, lines, sjis)
        Dim ws As String = NewWorkspace(NewDir(), "out.gdb")
        Dim output As String = Nothing
        Assert.Equal(0, Run(output, "chiseki2000toGeodatabase", dir, "#", ws, "false"))

        ' Both owner rows still get the first parcel's key, although the S101 line is shorter.
        Assert.Equal({"1012011-1", "1012011-1"}, Rows(ws, "COS_CHIKU01_N").Select(Function(r) CStr(Value(r, "KEYFLD"))).ToArray())
        Dim map As IRow = Rows(ws, "MAP_CHIKU01")(0)
        ' The emptied x (north) of the lower-left corner becomes Null in LLY, while LLX keeps
        ' 2100.
        Assert.True(IsDBNull(Value(map, "LLY")))
        Assert.Equal(2100.0, Value(map, "LLX"))
        Dim outPath As String = Path.Combine(NewDir(), "CHIKU01")
        Assert.Equal(0, Export(output, ws, "CHIKU01", outPath))
        ' On export the Null corner value is written as 0, while 2100 is written with three
        ' decimals.
        Assert.StartsWith("MAP02,500,0,2100.000,", File.ReadAllLines(outPath & ".MAP", sjis)(0))
    End Sub

    <Fact>
    Public Sub ExportWritesNullKeysAndShapesAsEmpty()
        ' 図郭線の KEYFLD、P1 と T1 の形を Null にする
        Dim ws As String = Import("out.gdb", "false")
        Dim mapN As IRow = Rows(ws, "MAP_CHIKU01_N").Single()
        ' Only the key of the single map date row is set to Null; its dates stay.
        mapN.Value(mapN.Fields.FindField("KEYFLD")) = DBNull.Value
        mapN.Store()
        For Each name As String In {"PNT_CHIKU01", "TCP_CHIKU01"}
            Dim pFeature As IFeature = Rows(ws, name)(0)
            ' Setting Shape to Nothing gives the first point and the first control point a Null
            ' shape.
            pFeature.Shape = Nothing
            pFeature.Store()
        Next
        Dim outPath As String = Path.Combine(NewDir(), "CHIKU01")
        Dim output As String = Nothing
        Assert.Equal(0, Export(output, ws, "CHIKU01", outPath))

        Dim sjis As Encoding = Encoding.GetEncoding("shift_jis")
        ' MAP01's line is still written through its last fields, despite the Null key of its date
        ' row.
        Assert.EndsWith("千代田区,1,2", File.ReadAllLines(outPath & ".MAP", sjis)(1))
        ' A Null shape gives empty x, y and height fields right after the point name.
        Assert.StartsWith("P1,,,,1,", File.ReadAllLines(outPath & ".PNT", sjis)(0))
        Assert.StartsWith("T1,,,,1,", File.ReadAllLines(outPath & ".TCP", sjis)(0))
    End Sub
End Class
