/*
 * Records a folder found by probing: its URL with the manifest extension ensured, the requested
 * path below it, and a version.
 */
using System;

internal class UrlEntry
{
    private string appBase;

    private string releaseSrc;

    private Version? cacheRev;

    public UrlEntry(string folder, string appBase, string cacheRev)
    {
        this.appBase = folder.EndsWith(Constants.MANIFEST_EXTENSION, StringComparison.OrdinalIgnoreCase)
            ? folder : folder + Constants.MANIFEST_EXTENSION;

        if (!string.IsNullOrEmpty(appBase) && appBase.Length > folder.Length)
        {
            this.releaseSrc = appBase.Substring(folder.Length);
            this.releaseSrc = this.releaseSrc.TrimStart(new char[] { '/' });
            try
            {
                this.cacheRev = new Version(cacheRev);
            }
            catch (Exception)
            {
                this.cacheRev = new Version("2.0.1.1");
            }
        }
    }

    public string BaseUrl => appBase;

    public string RelativePath =>
        releaseSrc;

    public Version? Version => cacheRev;


}
