using ESRI.ArcGIS.Geometry;
using ESRI.ArcGIS.esriSystem;

namespace OBVOZO.ArcGIS.DMImporter
{
    /// <summary>
    /// 入力レイヤ取込ストラテジインターフェース
    /// </summary>
    internal interface IStrategyImporter
    {

        #region Properties

        /// <summary>出力種類</summary>
        OutTypeEnum OutType { get; set; }

        /// <summary>入力ファイル(CSV:設定情報入力ファイル)</summary>
        string InFile { get; set; }

        /// <summary>ワークスペースパス(ファイル：フォルダ、SDE:パス)</summary>
        string OutWS { get; set; }

        /// <summary>ワークスペース接続プロパティセット</summary>
        IPropertySet OutWSP { get; set; }

        /// <summary>データセット名(GDB/FGDB/SDE(DB)/CSV(ファイル名))</summary>
        string OutDS { get;set; }

        /// <summary>出力フィーチャクラス名</summary>
        string OutFC { get; set; }

        /// <summary>空間参照</summary>
        ISpatialReference OutPrj { get; set; }

        /// <summary>入力言語コード(古い：JA Shift-JIS / 新しい：ja-JP CP932)</summary>
        string InLang { get; set; }

        /// <summary>基準縮尺</summary>
        double RefScale { get; set; }

        /// <summary>レイヤ上書き</summary>
        bool OverWrite { set; }

        /// <summary>中断</summary>
        bool Abort { set; }

        /// <summary>入力レイヤファイルフォルダ</summary>
        string InLayerFolder { get; set; }

        /// <summary>出力レイヤファイルフォルダ</summary>
        string OutLayerFolder { get; set; }

        #endregion Properties


        #region Public Methods

        /// <summary>動作リセット</summary>
        bool Reset();

        /// <summary>取込実行</summary>
        bool Execute();

        #endregion Public Methods

    }
}
