// stdole (OLE 標準型ライブラリ) の IFontDisp / StdFont の代用。
// clsGDB の注記 (アノテーション) 作成コードがテキストシンボルのフォントに使う: StdFont を作り Name を設定する。
// レジストリにある stdole パッケージは COM 相互運用アセンブリで、その StdFont は COM なしでは作成できないため、
// ここでは呼ばれる型とメンバー (Name) だけを持つ普通のクラスとして用意する。
using System.Runtime.InteropServices;

namespace stdole
{
    /// <summary>フォント (呼び出し側が使う Name のみ)</summary>
    public interface IFontDisp
    {
        string Name { get; set; }
    }

    /// <summary>New StdFont で StdFontClass が作られる</summary>
    [ComImport, Guid("b6556a3f-5faa-4114-85a6-77951c76d1f4"), CoClass(typeof(StdFontClass))]
    public interface StdFont : IFontDisp
    {
    }

    public class StdFontClass : StdFont
    {
        public string Name { get; set; }
    }
}
