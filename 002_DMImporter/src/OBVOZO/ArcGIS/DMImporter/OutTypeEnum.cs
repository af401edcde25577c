namespace OBVOZO.ArcGIS.DMImporter
{
    /// <summary>
    /// 出力種類列挙型
    /// </summary>
    public enum OutTypeEnum 
    {
        /// <summary>ジオデータベース</summary>
        OUT_GDB = 0,

        /// <summary>ファイルジオデータベース</summary>
        OUT_FGDB,

        /// <summary>SDEジオデータベース</summary>
        OUT_SDE,

    }
}
