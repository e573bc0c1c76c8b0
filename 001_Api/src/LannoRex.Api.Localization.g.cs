using System;

internal static class Localizer {
    
    private static global::System.Resources.ResourceManager resourceManager;
    
    private static bool resourceManagerCreated;
    
    private static int registrationCount;
    
    public static global::System.Resources.ResourceManager ResourceManager {
        get {
            global::System.Resources.ResourceManager current = resourceManager;
            if ((current == null)) {
                bool create = !resourceManagerCreated;
                if (create) {
                    resourceManager = CreateResourceManager();
                    resourceManagerCreated = true;
                }
            }
            return resourceManager;
        }
        set {
            bool isNull = (value == null);
            if (!isNull) {
                resourceManager = value;
            }
            else {
                throw new global::System.ArgumentNullException(ResourceStrings.GetString("", 58353));
            }
            UpdateExtensions();
        }
    }
    
    public static global::System.Globalization.CultureInfo UICulture {
        get {
            return global::System.Threading.Thread.CurrentThread.CurrentUICulture;
        }
        set {
            bool isNull = (value == null);
            if (!isNull) {
                global::System.Threading.Thread.CurrentThread.CurrentUICulture = value;
            }
            else {
                throw new global::System.ArgumentNullException(ResourceStrings.GetString("", 61556));
            }
            UpdateExtensions();
        }
    }
    
    private static global::System.Collections.Generic.List<global::LannoRex.Api.Wpf.Localization.LocExtension> extensions = new global::System.Collections.Generic.List<global::LannoRex.Api.Wpf.Localization.LocExtension>();
    
    internal static void Register(global::LannoRex.Api.Wpf.Localization.LocExtension extension) {
        bool isNull = (extension == null);
        if (!isNull) {
            bool prune = registrationCount > 50;
            if (prune) {
                global::System.Collections.Generic.List<global::LannoRex.Api.Wpf.Localization.LocExtension> liveExtensions = new global::System.Collections.Generic.List<global::LannoRex.Api.Wpf.Localization.LocExtension>(extensions.Count);
                foreach (global::LannoRex.Api.Wpf.Localization.LocExtension item in extensions) {
                    bool alive = item.HasLiveTargets;
                    if (alive) {
                        liveExtensions.Add(item);
                    }
                }
                extensions = liveExtensions;
                registrationCount = 0;
            }
            extensions.Add(extension);
        }
        else {
            throw new global::System.ArgumentNullException(ResourceStrings.GetString("", 59290));
        }
        registrationCount++;
    }
    
    private static global::System.Resources.ResourceManager CreateResourceManager() {
        global::System.Reflection.Assembly assembly = System.Reflection.Assembly.GetExecutingAssembly();
        bool isExcluded = false;
        if ((assembly != null)) {
            isExcluded = (string.Compare(assembly.GetName().Name, ResourceStrings.GetString("", 61042), global::System.StringComparison.InvariantCultureIgnoreCase) == 0);
        }
        if (isExcluded) {
            assembly = null;
        }
        if ((assembly == null)) {
            global::System.Reflection.Assembly[] loadedAssemblies = global::System.AppDomain.CurrentDomain.GetAssemblies();
            foreach (global::System.Reflection.Assembly candidate in loadedAssemblies) {
                bool hasEntryPoint = candidate.EntryPoint != null;
                if (hasEntryPoint) {
                    global::System.Type applicationType = candidate.GetType((candidate.GetName().Name + ResourceStrings.GetString("", 58890)), false);
                    bool isApplication = applicationType != null && typeof(global::System.Windows.Application).IsAssignableFrom(applicationType);
                    if (isApplication) {
                        bool candidateExcluded = (string.Compare(candidate.GetName().Name, ResourceStrings.GetString("", 61042), global::System.StringComparison.InvariantCultureIgnoreCase) == 0);
                        if (!candidateExcluded) {
                            assembly = candidate;
                            break;
                        }
                    }
                }
            }
        }
        global::System.Resources.ResourceManager manager = null;
        if ((assembly != null)) {
            try {
                manager = new global::System.Resources.ResourceManager((assembly.GetName().Name + ResourceStrings.GetString("", 60398)), assembly);
            }
            catch (global::System.Resources.MissingManifestResourceException) {
                manager = null;
            }
        }
        return manager;
    }
    
    private static void UpdateExtensions() {
        foreach (global::LannoRex.Api.Wpf.Localization.LocExtension extension in extensions) {
            extension.UpdateTargets();
        }
    }
}
