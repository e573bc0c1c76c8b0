using System.Windows;

// The lookless controls (UpdateDisplay, UpdateDetailsDisplay) take their default templates from Themes/Generic.xaml.
// Compiled in on Windows only (see LannoRex.Api.csproj): under Mono, an assembly attribute of a WPF type makes every
// ResourceManager on this assembly fail, as it reads the assembly's attributes and PresentationFramework is absent.
[assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)]
