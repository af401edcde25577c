/*
 * String helpers for Japanese encodings, Shift_JIS byte-based substrings, lenient number parsing,
 * single-character class tests and control-character removal. The methods are independent and keep
 * no state. Parse failures are reported through a bool or a zero value, not through exceptions.
 */
using System;
using System.Text;
using System.ComponentModel;

internal class clsString
{
    /// <summary>
    /// JISæå­åã«å¤æãã¦è¿ã
    /// </summary>
    /// <param name="str">å¤æå¯¾è±¡ã®æ±ºææå­å</param>
    /// <returns>æå¤æã®jisæå­å</returns>
    public string J2UC(string str)
    {

        try
        {
            // The text is encoded as Shift_JIS, and those bytes are placed between the sequence
            // ISO-2022-JP uses to switch to its two-byte set and the one that switches back to
            // ASCII. The whole buffer is then decoded as ISO-2022-JP.
            Encoding encIso2022 = Encoding.GetEncoding("iso-2022-jp");
            Encoding encSjis = Encoding.GetEncoding("shift_jis");

            byte[] srcb = encSjis.GetBytes(str);

            int idx = 0;
            // The six extra bytes hold the two three-byte escape sequences.
            byte[] tgtb = new byte[srcb.Length + 6];
            tgtb[idx++] = 0x1b;
            tgtb[idx++] = 0x24;
            tgtb[idx++] = 0x42;
            foreach (byte b in srcb)
            {
                tgtb[idx++] = b;
            }
            tgtb[idx++] = 0x1b;
            tgtb[idx++] = 0x28;
            tgtb[idx++] = 0x42;

            return encIso2022.GetString(tgtb);

        }
        catch (Exception)
        {
            // Any exception, including one from a null input, makes the method return the input
            // unchanged.
            return str;
        }

    }

    /// <summary>
    /// æå­åããä»»æã®åã«å¤æãã
    /// </summary>
    /// <typeparam name="T">å¤æå¯¾è±¡å</typeparam>
    /// <param name="str">å¤æå¯¾è±¡æ</param>
    /// <param name="outval">å¤æå¾å¤</param>
    /// <returns>true=å¤æOkãfalse=å¤æNg</returns>
    public bool TryParse<T>(string str, out T outval)
    {

        outval = default (T);

        // Null or empty input counts as success, with outval left at its default, for example 0
        // for int.
        if (string.IsNullOrEmpty(str))
            return true;

        try
        {
            TypeConverter converter = System.ComponentModel.TypeDescriptor.GetConverter(typeof(T));

            if (converter == null)
                return false;

            // Examples for int: "12" gives true and 12, while "x" makes the converter throw, which
            // gives false with outval still 0.
            outval = (T)converter.ConvertFromString(str);

            return true;
        }
        catch
        {
            return false;
        }
    }
    /// <summary>
    /// æå­åãShortåãã¿å¤æática
    /// </summary>
    /// <param name="str">å¤æå¯¾è±¡æ</param>
    /// <returns>å¤æå¾å¤</returns>
    public short ToSht(string str)
    {
        short val;
        // The bool result is ignored, so text that does not parse or is out of range, such as
        // "70000", yields 0; the three methods below behave the same way.
        short.TryParse(str, out val);
        return val;
    }
    /// <summary>
    /// æå­åãIntåãã¿å¤æática
    /// </summary>
    /// <param name="str">å¤æå¯¾è±¡æ</param>
    /// <returns>å¤æå¾å¤</returns>
    public int ToInt(string str)
    {
        int val;
        int.TryParse(str, out val);
        return val;
    }
    /// <summary>
    /// æå­åãLongåãã¿å¤æática
    /// </summary>
    /// <param name="str">å¤æå¯¾è±¡æ</param>
    /// <returns>å¤æå¾å¤</returns>
    public long ToLng(string str)
    {
        long val;
        long.TryParse(str, out val);
        return val;
    }
    /// <summary>
    /// æå­åãDoubleåãã¿å¤æática
    /// </summary>
    /// <param name="str">å¤æå¯¾è±¡æ</param>
    /// <returns>å¤æå¾å¤</returns>
    public double ToDbl(string str)
    {
        double val;
        double.TryParse(str, out val);
        return val;
    }

    /// <summary>
    /// æå­åãæå®ãã¤ãæ°åã§åãåºã
    /// </summary>
    /// <param name="stTarget">å¤æå¯¾è±¡æå­å</param>
    /// <param name="iStart">åãåºãéå§ä½ç½®</param>
    /// <param name="iByteSize">æ¬²ãããã¤ãæ°</param>
    /// <returns>æå¤æå­å</returns>
    public string SubStringB(string stTarget, int iStart, int iByteSize)
    {
        System.Text.Encoding sjisEnc = System.Text.Encoding.GetEncoding("Shift_JIS");
        // Works on Shift_JIS bytes, not characters, so iStart and iByteSize are byte counts.
        byte[] bts = sjisEnc.GetBytes(stTarget);

        // A start past the end gives an empty string, and a length past the end is cut to the
        // bytes that remain. For example, "abc" with iStart 1 and iByteSize 5 gives "bc".
        if (bts.Length < iStart) return "";
        if (bts.Length < iStart + iByteSize)
        {
            return sjisEnc.GetString(bts, iStart, bts.Length - iStart);
        }
        else
            return sjisEnc.GetString(bts, iStart, iByteSize);
    }
    /// <summary>
    /// æå®ä½ç½®ã®æå­ãã¢ã«ãã¡ãããã«ãã©ãã
    /// </summary>
    /// <param name="stTarget">å¤å®æå­åg</param>
    /// <param name="iPos"></param>
    /// <returns>true=Yes,false=No</returns>
    public bool IsAlpha(string stTarget, int iPos)
    {
        // iPos must be a valid index, or ToCharArray throws; only ASCII letters count, so
        // full-width letters give false.
        char[] wc = stTarget.ToCharArray(iPos, 1);
        char c = wc[0];
        if ('a' <= c && c <= 'z') return true;
        if ('A' <= c && c <= 'Z') return true;
        return false;
    }
    /// <summary>
    /// æå®ä½ç½®ã®æå­ãæ°å­ãã©ãã
    /// </summary>
    /// <param name="stTarget">å¤å®æå­å</param>
    /// <param name="iPos">å¤å®ä½ç½®</param>
    /// <returns>true=Yes,false=No</returns>
    public bool IsDigit(string stTarget, int iPos)
    {
        char[] wc = stTarget.ToCharArray(iPos, 1);
        char c = wc[0];
        if ('0' <= c && c <= '9') return true;
        return false;
    }
    /// <summary>
    /// æå®ä½ç½®ã®æå­ãã¢ã«ãã¡ãããæ°å­ãã©ãã
    /// </summary>
    /// <param name="stTarget">å¤å®æå­å</param>
    /// <param name="iPos">å¤å®ä½ç½®</param>
    /// <returns>true=Yes,false=No</returns>
    public bool IsAlphaOrDigit(string stTarget, int iPos)
    {
        if (IsAlpha(stTarget, iPos)) return true;
        else if (IsDigit(stTarget, iPos)) return true;
        return false;
        
    }
    /// <summary>
    /// æå®ä½ç½®ã®æå­åãè¨å·ãï¼ã©ãã
    /// </summary>
    /// <param name="stTarget">å¤å®æå­å</param>
    /// <param name="iPos">å¤å®ä½ç½®</param>
    /// <returns>true=Yes,false=No</returns>
    public bool IsKigo(string stTarget, int iPos)
    {
        char[] wc = stTarget.ToCharArray(iPos, 1);
        char c = wc[0];
        // Returns true only for the ASCII punctuation listed here; a space or any other character
        // gives false.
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
            case '\"':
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
            case '_': return true;
        }
        return false;
    }
    /// <summary>
    /// æååã®å¶å¾¡ã³ã¼ãæ¸ãé¤å»ããã¡ã½ãã
    /// </summary>
    /// <param name="str">æå­å</param>
    /// <returns>å¶å¾¡ã³ã¼ãæ¸ãè¾¼ã¿æå­å</returns>
    public string RemoveCtrlCode(string str)
    {
        StringBuilder remove = new StringBuilder();
        for (int i = 0; i < str.Length; i++)
        {
            String result = str.Substring(i, 1);
            char cr = result[0];
            // Drops the characters 0x00 to 0x1F and 0x7F and keeps every other character, so
            // "a\tb\r\n" becomes "ab".
            if ((0x00 <= cr && cr <= 0x1F) || cr == 0x7F)
            {
                // '\x20'æªæºã¨'\x7F'ã¯ç¡è¦
            }
            else
            {
                remove.Append(result);
            }
        }

        return remove.ToString();
    }
}
