/// <summary>
/// Static string helpers: they round-trip text through ISO-2022-JP, give lenient numeric
/// conversions that return 0 on failure, and take substrings measured in Shift_JIS bytes. Further
/// helpers test one character at a position against ASCII letters, ASCII digits or a fixed set of
/// symbols plus space. IsAlphaOrDigit combines IsAlpha and IsDigit. The string overload of IsKigo
/// hands its character to the char overload, which narrows full-width forms before matching.
/// </summary>
internal class UtlString
{
	//文字コード
	public static string ToIso2022Jp(string str) 
	{
		// Characters the encoding cannot represent are replaced by its fallback character, so the
		// result shows what survives ISO-2022-JP.
		System.Text.Encoding jis = System.Text.Encoding.GetEncoding("iso-2022-jp");
		// The text is encoded to ISO-2022-JP and decoded back with the same encoding.
		return jis.GetString(jis.GetBytes(str));
	}

	public static short ToSht(string str)
	{
		System.Int16 val;
		// TryParse sets val to 0 on failure, so invalid or out-of-range text is indistinguishable
		// from "0".
		System.Int16.TryParse(str, out val);
		return val;
	}
	public static int ToInt(string str)
	{
		System.Int32 val;
		System.Int32.TryParse(str, out val);
		return val;
	}
	public static long ToLng(string str)
	{
		System.Int64 val;
		System.Int64.TryParse(str, out val);
		return val;
	}
	public static double ToDbl(string str)
	{
		System.Double val;
		System.Double.TryParse(str, out val);
		return val;
	}

	// 部分文字列取り出し（バイト数指定）
	public static string SubStringB(string stTarget, int iStart, int iByteSize)
	{
		// Start and size count Shift_JIS bytes, where ASCII takes one byte and most Japanese
		// characters take two; for example, SubStringB("abあい", 2, 4) returns "あい".
		System.Text.Encoding enc = System.Text.Encoding.GetEncoding("Shift_JIS");
		byte[] byBuffer = enc.GetBytes(stTarget);
		// A start at or past the end yields an empty string, through this branch or the next.
		if (byBuffer.Length < iStart)
		{
			return "";
		}
		// The length is clipped to the end; for example, SubStringB("abc", 1, 5) returns "bc".
		if (byBuffer.Length < (iStart + iByteSize))
		{
			return enc.GetString(byBuffer, iStart, (byBuffer.Length - iStart));
		}
		return enc.GetString(byBuffer, iStart, iByteSize);
	}

	// 英字チェック
	public static bool IsAlpha(string stTarget, int iPos)
	{
		// ToCharArray throws when iPos is outside the string, and only half-width ASCII letters
		// pass.
		char[] aryCh = stTarget.ToCharArray(iPos, 1);
		char c = aryCh[0];
		if ((c >= 'a') && (c <= 'z'))
		{
			return true;
		}
		if ((c >= 'A') && (c <= 'Z'))
		{
			return true;
		}
		return false;
	}

	// 数字チェック
	public static bool IsDigit(string stTarget, int iPos)
	{
		char[] aryCh = stTarget.ToCharArray(iPos, 1);
		char c = aryCh[0];
		if ((c >= '0') && (c <= '9'))
		{
			return true;
		}
		return false;
	}

	// 英数字チェック
	public static bool IsAlphaOrDigit(string stTarget, int iPos)
	{
		// 英字？
		if (IsAlpha(stTarget, iPos) == true)
		{
			return true;
		}
		// 数字？
		if (IsDigit(stTarget, iPos) == true)
		{
			return true;
		}
		// 英数字ではありません。
		return false;
	}

	// 記号＋スペース一文字かどうか
	public static bool IsKigo(string stTarget, int iPos)
	{
		// Null returns false here, whereas IsAlpha and IsDigit would throw.
		if (stTarget == null)
		{
			return false;
		}
		char[] aryCh = stTarget.ToCharArray(iPos, 1);
		char c = aryCh[0];
		return IsKigo(c);
	}
	// 記号＋スペース１文字かどうか
	public static bool IsKigo(char cTarget)
	{
		// Narrow converts full-width forms to half-width, so '（' and the full-width space match
		// '(' and ' '.
		string ary = Microsoft.VisualBasic.Strings.StrConv(char.ToString(cTarget), Microsoft.VisualBasic.VbStrConv.Narrow, 0);
		char c = ary[0];
		// Only the listed characters return true; '_', for example, returns false.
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
		}
		return false;
	}
}
