// The library's hidden strings: by the project's rule each one is the placeholder "s" + id
// (e.g. s57790); the first argument (the hidden text) is never read.
internal static class ResourceStrings
{
    public static string GetString(string cipher, int id)
    {
        return "s" + id;
    }
}
