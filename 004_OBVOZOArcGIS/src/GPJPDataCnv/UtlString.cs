/*
 * String helpers for Japanese text and field values. They parse numbers with a default of zero and
 * cut strings by Shift_JIS byte counts instead of character counts. They also test single
 * characters for ASCII letters, digits or a fixed set of symbols after folding full-width forms to
 * half-width. J2UC assembles an ISO-2022-JP byte stream by hand around Shift_JIS bytes and decodes
 * it back to a string.
 */
using System.Text;


namespace OBVOZO.ArcGIS.GPJPDataCnv
{
    class UtlString
    {

        /// <summary>
        /// Unicode文字列をiso-2022-jpのエスケープシーケンス付に変換する
        /// </summary>
        /// <param name="str">UNICODE文字列</param>
        /// <returns>iso-2022-jpのエスケープシーケンス付文字列</returns>
        public string J2UC(string str)
        {
            // Despite its name, this variable holds the iso-2022-jp encoding, which is used only
            // to decode the finished buffer.
            Encoding utf16 = Encoding.GetEncoding("iso-2022-jp");

            Encoding sjis = Encoding.GetEncoding("shift_jis");

            // The source text is encoded as Shift_JIS, and those bytes are placed between the two
            // escape sequences.
            byte[] srcData = sjis.GetBytes(str);

            // データ作成用変数
            int size = 0;

            // データ作成用バイト配列
            byte[] buf = new byte[srcData.Length + 6];

            // エスケープシーケンス用日本語を設定
            buf[size++] = 0x1b;
            // With the 0x1b above, these bytes form ESC $ B, the ISO-2022-JP sequence that
            // switches to JIS X 0208 double-byte mode. The buffer has 6 spare bytes for the two
            // 3-byte sequences, e.g. 4 source bytes give a 10-byte buffer.
            buf[size++] = 0x24;
            buf[size++] = 0x42;

            // SJIS用バイト配列の要素をすべてバッファに設定
            foreach (byte data in srcData)
            {
                buf[size++] = data;
            }

            // エスケープシーケンス用半角英数字を設定
            buf[size++] = 0x1b;
            // With the preceding 0x1b this is ESC ( B, which returns the stream to ASCII. After
            // this size equals buf.Length exactly.
            buf[size++] = 0x28;
            buf[size++] = 0x42;

            return utf16.GetString(buf);
        }

        public short ToSht(string str)
        {
            short s;
            // TryParse leaves s at 0 on failure, so null, empty, non-numeric or out-of-range input
            // all return 0, indistinguishable from a real "0". The same holds for ToInt, ToLng and
            // ToDbl.
            short.TryParse(str, out s);
            return s;
        }

        public int ToInt(string str)
        {
            int s;
            int.TryParse(str, out s);
            return s;
        }

        public long ToLng(string str)
        {
            long s;
            long.TryParse(str, out s);
            return s;
        }

        public double ToDbl(string str)
        {
            double s;
            double.TryParse(str, out s);
            return s;
        }

        public string SubStringB(string stTarget, int iStart, int iByteSize)
        {
            Encoding encSJIS = Encoding.GetEncoding("Shift_JIS");
            byte[] bytes = encSJIS.GetBytes(stTarget);

            // Start and length are counted in Shift_JIS bytes, where ASCII takes 1 byte and most
            // kanji take 2. E.g. "ab漢" is 4 bytes: iStart 5 gives "", and iStart 1 with size 5
            // exceeds the end and falls to the next branch.
            if (bytes.Length < iStart)
            {
                return "";
            }
            else if (bytes.Length < iStart + iByteSize)
            {
                // Clamps to the bytes that remain; for the example above this decodes 3 bytes from
                // index 1, giving "b漢".
                return encSJIS.GetString(bytes, iStart, bytes.Length - iStart);
            }
            else
                return encSJIS.GetString(bytes, iStart, iByteSize);
        }

        public bool IsAlpha(string stTarget, int iPos)
        {
            // iPos must be a valid index, otherwise ToCharArray throws
            // ArgumentOutOfRangeException.
            char[] ca = stTarget.ToCharArray(iPos, 1);
            char c = ca[0];

            // Only ASCII letters count, so full-width letters such as "Ａ" return false because
            // this method does no width folding.
            if (c >= 'a' && c <= 'z')
                return true;
            else if (c >= 'A' && c <= 'Z')
                return true;
            else
                return false;

        }

        public bool IsDigit(string stTarget, int iPos)
        {
            char[] ca = stTarget.ToCharArray(iPos, 1);
            char c = ca[0];

            if (c >= '0' && c <= '9')
                return true;
            else
                return false;

        }



        public bool IsAlphaOrDigit(string stTarget, int iPos)
        {
            // True when the character at iPos is an ASCII letter or digit, by the same index rule
            // as IsAlpha and IsDigit.
            if (IsAlpha(stTarget, iPos))
                return true;
            if (IsDigit(stTarget, iPos))
                return true;

            return false;
        }

        public bool IsKigo(string stTarget, int iPos)
        {
            // Narrow conversion turns full-width forms into half-width ones, so for example a
            // full-width "！" matches the '!' case below. iPos is applied to the converted string.
            stTarget = Microsoft.VisualBasic.Strings.StrConv(stTarget, Microsoft.VisualBasic.VbStrConv.Narrow);

            char[] ca = stTarget.ToCharArray(iPos, 1);
            char c = ca[0];

            // 86 !           - 実日付パターン
            // 191 /          - 実日付パターン
            // 58 :           - 実日付パターン
            // 42 *           - 0以上の文字列を表すワイルドカードです。たとえば ab* オブジェクト ab、abc (abcdefg も含む) を検索します。
            // 63 ?           - 任意の 1 文字を表すワイルドカードです。たとえば ?ab オブジェクト eabdabc を検索します。
            // 92 \           - 実文字列パターン
            // 45 -           - 実文字列パターン
            // 60 <           - 実文字列パターン
            // 62 >           - 実文字列パターン
            // 124 |          - 実文字列パターン
            // 43 +           - 実文字列パターン
            // 39 '           - 実文字列パターン
            // 40 (           - 実文字列パターン
            // 35 #           - リストパターン 1 桁
            // 36 $           - リストパターン 1 桁
            // 37 %           - リストパターン 2 桁
            // 38 &           - リストパターン 2 桁
            // 58 :           - リストパターン 2 桁
            // 44 ,           - リストパターン 3 桁
            // 34 "           - SQL ドキュメント - 4.2.1.3
            // 41 )           - SQL ドキュメント - 4.2.1.3
            // 61 =           - ANSI 予約語
            // 126 ~          - ANSI 予約語
            // 94 ^           - ANSI 予約語
            // 96 `           - ANSI 予約語
            // 64 @           - ANSI 予約語
            // 91 [           - ANSI 予約語
            // 93 ]           - ANSI 予約語
            // 123 {          - ANSI 予約語
            // 125 }          - ANSI 予約語
            // 59 ;           - ANSI 予約語
            // 58 :           - メインルートでの XMLロード
            // 44 ,           - リストセパレータ - CSVファイル
            // 46 .           - .csvファイルをXY座標指定でインポートする際の小数点

            switch (c)
            {
                case '!':
                case '/':
                case ':':
                case '*':
                case '?':
                case '\\':
                case '-':
                case '<':
                case '>':
                case '|':
                case '+':
                case '\'':
                case '(':
                case '#':
                case '$':
                case '%':
                case '&':
                case '"':
                case ')':
                case '=':
                case '~':
                case '^':
                case '`':
                case '@':
                case '[':
                case ']':
                case '{':
                case '}':
                case ';':
                case ',':
                case '.':
                    // The listed ASCII symbols are the only characters that return true. Space is
                    // not among them, unlike the char overload.
                    return true;

                default:
                    return false;

            }

        }

        /// <summary>
        /// Static counterpart for a single character: it is narrowed the same way and checks the
        /// same symbol set plus space.
        /// </summary>
        public static bool IsKigo(char cTarget)
        {
            string s = Microsoft.VisualBasic.Strings.StrConv(char.ToString(cTarget), Microsoft.VisualBasic.VbStrConv.Narrow);
            // Only the first character of the converted text is tested.
            char c = s[0];

            switch (c)
            {
                case '!':
                case '/':
                case ':':
                case '*':
                case '?':
                case '\\':
                case '-':
                case '<':
                case '>':
                case '|':
                case '+':
                case '\'':
                case '(':
                case '#':
                case '$':
                case '%':
                case '&':
                case '"':
                case ')':
                case '=':
                case '~':
                case '^':
                case '`':
                case '@':
                case '[':
                case ']':
                case '{':
                case '}':
                case ';':
                case ',':
                case '.':
                case ' ':
                    return true;

                default:
                    return false;

            }

        }



    }


}
