/*
 * Pairs a release Version with a flag that marks the release as mandatory.
 */
using System;

class ReleaseInfo
{
    public Version Version;
    public bool Mandatory;

    public ReleaseInfo(Version version, bool mandatory)
    {
        Version = version;
        Mandatory = mandatory;
    }
}
