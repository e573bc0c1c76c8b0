/*
 * Joins an exception's message with the messages of its inner exceptions, one per line, each level
 * indented further; null gives an empty string.
 */
using System;
using System.Text;

internal static class ExceptionFormatter
{
    internal static string FormatMessages(Exception anEx)
    {
        if (anEx == null)
            return String.Empty;

        StringBuilder exceptionMessage = new StringBuilder(anEx.Message);

        int indentationOffset = 1;
        while (anEx.InnerException != null)
        {
            anEx = anEx.InnerException;

            exceptionMessage.AppendLine();
            // Level n gets 2n spaces, so the first inner message gets 2, the next 4, then 6.
            exceptionMessage.Append(' ', 2 * indentationOffset++);
            exceptionMessage.Append(anEx.Message);
        }

        return exceptionMessage.ToString();
    }
}
