using System.Globalization;
using System.Text;

internal static class HtmlTextFormatter
{
    #region Constants

    /// <summary>
    /// The html start section of the generated html, everything before the selected fragment
    /// </summary>
    public const string HtmlStart = "<html><body>";
    
    /// <summary>
    /// The html end section of the generated html, everything after the selected fragment
    /// </summary>
    public const string HtmlEnd = "</body></html>";

    /// <summary>
    /// a line break
    /// </summary>
    public const string LineBreak = "<br/>";

    /// <summary>
    /// This "closes" the paragraph and block.
    /// </summary>
    public const string ParagraphEnd = "</span></p></div>";

    /// <summary>
    /// HTML line break formatting.
    /// </summary>
    public const string LineBreakTag = "<br/>";

    /// <summary>
    /// Font style used when no attributes have information about the font.
    /// </summary>
    public const string FontFamily = "Georgia";

    /// <summary>
    /// Font size used when no attributes have information about the font.
    /// </summary>
    public const float FontSize = 8f;

    #endregion

    /// <summary>
    /// Lock for the cached formatted text.
    /// </summary>
    private static readonly object _sync = new object();

    private static string? _lastHtmlFont;
    private static float _lastHtmlFontSize;
    private static string? _lastHtmlText;

    public static int MeasureTextLength(UpdateCatalog catalog)
    {
        return GetFormattedText(catalog).Length;
    }

    public static string GetFormattedText(UpdateCatalog catalog)
    {
        string font;
        float fontSize;

        if (catalog is not null)
        {
            font = catalog.FontFamily;
            fontSize = catalog.FontSize;
        }
        else
        {
            font = FontFamily;
            fontSize = FontSize;
        }

        lock (_sync)
        {
            if (font != _lastHtmlFont || fontSize != _lastHtmlFontSize || _lastHtmlText == null)
            {
                _lastHtmlFont = font;
                _lastHtmlFontSize = fontSize;

                string hypertext;

                if (NeedsEncoding(font))
                {
                    StringBuilder encodedString = new(font.Length + 10);

                    AppendEncoded(font, encodedString);

                    hypertext = encodedString.ToString();
                }
                else
                {
                    hypertext = font;
                }

                _lastHtmlText = string.Format(CultureInfo.InvariantCulture, @"<tr><td><p style=""font-size:{1}pt;""><span style='font-family:""{0}"";'>", hypertext, fontSize);
            }

            return _lastHtmlText;
        }
    }

    /// <summary>
    /// Test if string needs encoding
    /// </summary>
    /// <param name="data">the string to test.</param>
    private static bool NeedsEncoding(string data)
    {
        foreach (char c in data)
        {
            switch (c)
            {
                case '&':
                case '<':
                case '>':
                case '"':
                    return true;
            }

            if (c >= 0xa0 && !char.IsLetterOrDigit(c))
            {
                return true;
            }
        }

        return false;
    }

    /// <summary>
    /// Encode a string to be displayed as hypertext.
    /// </summary>
    /// <param name="input">the value to encode.</param>
    /// <param name="output">string builder to receive the encoded input.</param>
    public static void AppendEncoded(string input, StringBuilder output)
    {
        EncodeStringToHTML(input, output, false);
    }

    /// <summary>
    /// Encode a string to be displayed as html.
    /// </summary>
    /// <param name="input">the value to encode.</param>
    /// <param name="output">StringBuilder to recieved the encoded input.</param>
    public static void AppendEncodedWithBreaks(string input, StringBuilder output)
    {
        EncodeStringToHTML(input, output, true);
    }

    /// <summary>
    /// Encode a string to be displayed as html.
    /// </summary>
    /// <param name="input">the value to encode.</param>
    /// <param name="output">StringBuilder to recieved the encoded input.</param>
    /// <param name="addLineBreaks">true - convert line breaks to line break tags, false - don't convert</param>
    private static void EncodeStringToHTML(string input, StringBuilder? output, bool addLineBreaks)
    {
        if (string.IsNullOrEmpty(input) || output == null)
        {
            return;
        }

        int lastWritten = -1;
        bool lastReturn = false;
        for (int i = 0; i < input.Length; i++)
        {
            char c = input[i];
            string? echar;
            bool isReturn = false;

            switch (c)
            {
                case '\r':
                    if (addLineBreaks)
                    {
                        if (lastReturn)
                        {
                            AddString(input, output, lastWritten + 1, i - 1, ref lastWritten);
                            output.Append(LineBreakTag);
                        }
                        isReturn = true;
                        echar = null;
                    }
                    else
                    {
                        echar = null;
                    }
                    break;

                case '\n':
                    if (addLineBreaks)
                    {
                        if (lastReturn)
                        {
                            AddString(input, output, lastWritten + 1, i - 1, ref lastWritten);
                        }
                        echar = LineBreakTag;
                    }
                    else
                    {
                        echar = null;
                    }
                    break;

                case '&':
                    echar = "&amp;";
                    break;

                case '"':
                    echar = "&quot;";
                    break;

                case '<':
                    echar = "&lt;";
                    break;

                case '>':
                    echar = "&gt;";
                    break;

                default:
                    if (c >= 0xa0 && !char.IsLetterOrDigit(c))
                    {
                        echar = "&#" + System.Xml.XmlConvert.ToString((int)c) + ';';
                    }
                    else
                    {
                        echar = null;
                    }
                    break;
            }

            if (lastReturn && c != '\r' && c != '\n')
            {
                AddString(input, output, lastWritten + 1, i - 1, ref lastWritten);
                output.Append(LineBreakTag);
            }
            if (echar != null)
            {
                AddString(input, output, lastWritten + 1, i, ref lastWritten);
                lastWritten++;
                output.Append(echar);
            }

            lastReturn = isReturn;
        }

        if (lastReturn)
        {
            AddString(input, output, lastWritten + 1, input.Length - 1, ref lastWritten);
            output.Append(LineBreakTag);
        }
        else
        {
            AddString(input, output, lastWritten + 1, input.Length, ref lastWritten);
        }
    }

    /// <summary>
    /// Adds a substring to the output buffer.
    /// </summary>
    /// <param name="input">the source string.</param>
    /// <param name="output">the stringbuilder to fill with the substring.</param>
    /// <param name="start">The beginning index of the string to add.</param>
    /// <param name="end">The ending index of the string to add (exclusive).</param>
    /// <param name="lastWritten">Set to end - 1 when this method exits.</param>
    private static void AddString(string input, StringBuilder? output, int start, int end, ref int lastWritten)
    {
        if (end <= start)
        {
            return;
        }
        output.Append(input, start, end - start);
        lastWritten = end - 1;
    }

    public static string GetHtml(string html)
    {
        return HtmlStart + html + HtmlEnd;
    }
}
