/*
 * A XAML markup extension that looks up a resource key through Localizer's ResourceManager,
 * optionally formats the result, and remembers where it was applied so the value can be set again
 * when the culture or manager changes. ProvideValue records the target property and weak
 * references to the target objects, then registers the extension with Localizer, which calls
 * UpdateTargets on each registered extension. Inside a template the target is not yet a
 * DependencyObject, so the extension returns itself, and later applications add targets to a list.
 * Weak references let targets be collected, and Localizer prunes extensions whose targets are all
 * gone.
 */
namespace LannoRex.Api.Wpf.Localization
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics;
    using System.Reflection;
    using System.Windows;
    using System.Windows.Markup;

    /// <summary>
    /// Key is the content property, and the one-string constructor takes a positional argument, so
    /// the key can be given without naming it.
    /// </summary>
    [ContentProperty("Key")]
    [MarkupExtensionReturnType(typeof(object))]
    internal class LocExtension : MarkupExtension
    {
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string key;
        [DebuggerBrowsable(DebuggerBrowsableState.Never)]
        private string format;
        /// <summary>
        /// Holds either a DependencyProperty or a PropertyInfo; UpdateTargets switches on which one
        /// it is.
        /// </summary>
        private object dp;
        /// <summary>
        /// Single target for a direct use; once the extension has been used in a template,
        /// targetList takes its place.
        /// </summary>
        private WeakReference target;
        private List<WeakReference> targetList;

        public string Key
        {
            get => this.key;
            set { this.key = value; }
        }

        public string StringFormat
        {
            get => this.format;
            set { this.format = value; }
        }

        /// <summary>
        /// Localizer reads this when pruning; a list answers true if any entry is alive.
        /// </summary>
        internal bool HasLiveTargets
        {
            get
            {
                if (this.targetList != null)
                {
                    foreach (var reference in this.targetList)
                        if (reference.IsAlive)
                            return true;
                    return false;
                }
                return this.target.IsAlive;
            }
        }

        public LocExtension()
        {
        }

        public LocExtension(string key) => this.key = key;

        public override object ProvideValue(IServiceProvider provider)
        {
            if (provider.GetService(typeof(IProvideValueTarget)) is IProvideValueTarget service)
            {
                if (service.TargetProperty is DependencyProperty)
                {
                    this.dp = service.TargetProperty;
                    if (service.TargetObject is DependencyObject)
                    {
                        var weakReference = new WeakReference(service.TargetObject);
                        // An instance shared by a template adds each new target to the list and
                        // was already registered, so it does not register again.
                        if (this.targetList != null)
                        {
                            this.targetList.Add(weakReference);
                        }
                        else
                        {
                            this.target = weakReference;
                            Localizer.Register(this);
                        }
                    }
                    else
                    {
                        // Returning this instead of a value makes WPF call ProvideValue again for
                        // each real target built from the template.
                        this.targetList = new List<WeakReference>();
                        Localizer.Register(this);
                        return this;
                    }
                }
                else if (service.TargetProperty is PropertyInfo)
                {
                    // CLR property: one weak target, updated later through reflection.
                    this.dp = service.TargetProperty;
                    this.target = new WeakReference(service.TargetObject);
                    Localizer.Register(this);
                }
            }
            // When there is no target service or an unsupported property type, the value is
            // returned but nothing is registered.
            return GetValue(this.Key, this.StringFormat);
        }

        /// <summary>
        /// Looks up the current value again for each target and skips targets that have been
        /// collected.
        /// </summary>
        internal void UpdateTargets()
        {
            switch (this.dp)
            {
                case DependencyProperty _:
                    var dependencyProperty = (DependencyProperty) this.dp;
                    if (this.target != null)
                    {
                        if (this.target.Target is DependencyObject target)
                            target.SetValue(dependencyProperty, GetValue(this.Key, this.StringFormat));
                        break;
                    }
                    if (this.targetList == null) break;
                    foreach (var reference in this.targetList)
                    {
                        if (reference.Target is DependencyObject target)
                            target.SetValue(dependencyProperty, GetValue(this.Key, this.StringFormat));
                    }
                    break;
                case PropertyInfo _:
                    if (this.target.Target == null) break;
                    ((PropertyInfo) this.dp).SetValue(this.target.Target, GetValue(this.Key, this.StringFormat), null);
                    break;
            }
        }

        private static object GetValue(string key, string format)
        {
            if (string.IsNullOrEmpty(key))
                return string.Empty;
            var resourceManager = Localizer.ResourceManager;
            // A null manager or a null lookup result becomes an empty string, so targets never
            // receive null.
            object value = (resourceManager != null ? resourceManager.GetObject(key) : null) ?? string.Empty;
            // Formats with the current culture; for example, format "{0}:" with value "Name" gives
            // "Name:".
            return !string.IsNullOrEmpty(format) ? string.Format(format, value) : value;
        }
    }
}
