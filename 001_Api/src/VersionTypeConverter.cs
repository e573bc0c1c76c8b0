/*
 * Converts between strings and Version values. Strings are parsed by the Version constructor, and
 * Versions are formatted with ToString. One case differs: when the edited instance is an
 * UpdateController sited in design mode with UseHostAssemblyVersion set, a fixed resource string
 * is shown instead of the number. Any other source or target type falls through to the base
 * TypeConverter.
 */
using System;
using System.ComponentModel;
using System.Globalization;
using LannoRex.Api;

internal class VersionTypeConverter : TypeConverter
{
    public override bool CanConvertFrom(ITypeDescriptorContext context, Type sourceType)
    {
        if (sourceType == typeof(string))
        {
            return true;
        }

        return base.CanConvertFrom(context, sourceType);
    }

    public override bool CanConvertTo(ITypeDescriptorContext context, Type destinationType)
    {
        if (destinationType == typeof(string))
        {
            return true;
        }
        return base.CanConvertTo(context, destinationType);
    }

    public override object ConvertFrom(ITypeDescriptorContext context, CultureInfo culture, object value)
    {
        string text = value as string;
        if (text != null)
        {
            // The constructor throws for text such as "1" or "a.b", since at least major and minor
            // parts are required.
            return new Version(text);
        }

        return base.ConvertFrom(context, culture, value);
    }

    public override object ConvertTo(ITypeDescriptorContext context, CultureInfo culture, object value, Type destinationType)
    {
        Version version = value as Version;
        if (version != null)
        {
            if (destinationType == typeof(string))
            {
                if (context != null)
                {
                    UpdateController updateController = context.Instance as UpdateController;
                    // All four conditions must hold; at run time, or without
                    // UseHostAssemblyVersion, the real version text is returned.
                    if (updateController != null && null != updateController.Site && updateController.Site.DesignMode && updateController.UseHostAssemblyVersion)
                    {
                        return LannoRex.Api.Properties.Resources.daa;
                    }
                }

                return version.ToString();
            }
        }

        return base.ConvertTo(context, culture, value, destinationType);
    }
}
