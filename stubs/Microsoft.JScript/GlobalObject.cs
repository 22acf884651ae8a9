// Stand-in for Microsoft.JScript.GlobalObject (Microsoft.JScript.dll is not part of Mono): the
// JavaScript global functions escape and unescape, with JavaScript's rules (ECMA-262 B.2.1/B.2.2).
using System.Globalization;
using System.Text;

namespace Microsoft.JScript
{
    public static class GlobalObject
    {
        private const string Unescaped = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789@*_+-./";

        /// <summary>Encodes every character but letters, digits and @*_+-./ as %XX (below 256) or %uXXXX.</summary>
        public static string escape(object @string)
        {
            var value = System.Convert.ToString(@string, CultureInfo.InvariantCulture) ?? string.Empty;
            var result = new StringBuilder(value.Length);
            foreach (var c in value)
            {
                if (Unescaped.IndexOf(c) >= 0)
                {
                    result.Append(c);
                }
                else if (c < 256)
                {
                    result.Append('%').Append(((int)c).ToString("X2", CultureInfo.InvariantCulture));
                }
                else
                {
                    result.Append("%u").Append(((int)c).ToString("X4", CultureInfo.InvariantCulture));
                }
            }

            return result.ToString();
        }

        /// <summary>Decodes %XX and %uXXXX sequences; any other '%' is kept as it is.</summary>
        public static string unescape(object @string)
        {
            var value = System.Convert.ToString(@string, CultureInfo.InvariantCulture) ?? string.Empty;
            var result = new StringBuilder(value.Length);
            for (var i = 0; i < value.Length; i++)
            {
                var c = value[i];
                if (c == '%')
                {
                    if (i + 6 <= value.Length && value[i + 1] == 'u' && IsHex(value, i + 2, 4))
                    {
                        c = (char)int.Parse(value.Substring(i + 2, 4), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                        i += 5;
                    }
                    else if (i + 3 <= value.Length && IsHex(value, i + 1, 2))
                    {
                        c = (char)int.Parse(value.Substring(i + 1, 2), NumberStyles.HexNumber, CultureInfo.InvariantCulture);
                        i += 2;
                    }
                }

                result.Append(c);
            }

            return result.ToString();
        }

        private static bool IsHex(string value, int start, int length)
        {
            for (var i = start; i < start + length; i++)
            {
                if (!System.Uri.IsHexDigit(value[i]))
                {
                    return false;
                }
            }

            return true;
        }
    }
}
