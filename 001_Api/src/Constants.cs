internal static class Constants
{
    // ends the folder addresses the LannoRex server probe caches (UrlProbeCache, UrlEntry)
    public const string MANIFEST_EXTENSION = "/";

    // scheme prefix of the addresses the probe handles (http and https)
    public const string WEB_PROTOCOL = "http";
}

internal static class LannoRexBuildEngine
{
    // the file asked for (HEAD) in each folder to find a LannoRex server; it answers with an X-LANNOREX-FOLDER header
    public const string filename = "lannorex.server";
}

internal static class Strings
{
    // a version typed as major.minor[.build[.revision]]
    public const string UpdateSettingsControl_InputValidationRegex = @"^\d{1,9}(\.\d{1,9}){1,3}$";
}
