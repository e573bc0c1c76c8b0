/*
 * Decides whether code is running under a designer by checking, in order, the component's site
 * flag, the license manager's usage mode, and whether the current process name equals any of five
 * names fetched from ResourceStrings; the first match returns true.
 */
using System.ComponentModel;
using System.Diagnostics;

internal static class DesignModeDetector
{
    public static bool IsDesignMode(IComponent component) => IsInDesignMode(component);

    public static bool IsInDesignMode(IComponent component)
    {
        // A null component or a component without a site skips the site check instead of throwing.
        var siteDesignMode = (null != component && null != component.Site) && component.Site.DesignMode;

        if (siteDesignMode)
        {
            return true;
        }

        if (LicenseManager.UsageMode == LicenseUsageMode.Designtime)
        {
            return true;
        }

        // Lowercased so only the stored names' casing matters.
        string processName = Process.GetCurrentProcess().ProcessName.ToLowerInvariant();

        if (processName == ResourceStrings.GetString("", 58698) || processName == ResourceStrings.GetString("", 60405) || processName == ResourceStrings.GetString("", 60318) || processName == ResourceStrings.GetString("", 61008) || processName == ResourceStrings.GetString("", 60340))
        {
            return true;
        }
        return false;
    }
}
