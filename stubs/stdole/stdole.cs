// stdole (OLE 標準型ライブラリ) の IFontDisp / StdFont の代用。
// clsGDB の注記 (アノテーション) 作成コードがテキストシンボルのフォントに使う: StdFont を作り Name を設定する。
// レジストリにある stdole パッケージは COM 相互運用アセンブリで、その StdFont は COM なしでは作成できないため、
// ここでは呼ばれる型とメンバー (Name) だけを持つ普通のクラスとして用意する。
namespace stdole
{
    /// <summary>フォント (呼び出し側が使う Name のみ)</summary>
    public interface IFontDisp
    {
        string Name { get; set; }
    }

    public class StdFontClass : IFontDisp
    {
        public string Name { get; set; }
    }

    /// <summary>コードが New StdFont と書くので、同じ名前のクラス</summary>
    public class StdFont : StdFontClass { }
}
