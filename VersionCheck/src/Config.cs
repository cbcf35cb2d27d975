namespace VersionCheck
{
    /// <summary>
    /// コンフィグXML読込用　コンフィグ管理クラス
    /// </summary>
    public class Config
    {
        /// <summary>
        /// バージョン更新日
        /// </summary>
        public string VersionCheckDate { get; set; }
        /// <summary>
        /// 何日おきに更新するか
        /// </summary>
        public int VersionCheckSpan { get; set; }
    }
}
