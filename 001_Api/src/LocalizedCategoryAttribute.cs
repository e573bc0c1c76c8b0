/*
 * Category attribute whose category name is used as a key into the API project's resource table
 * for display.
 */
using System.ComponentModel;

sealed class LocalizedCategoryAttribute : CategoryAttribute
{
    public LocalizedCategoryAttribute()
    {
    }

    public LocalizedCategoryAttribute(string category)
        : base(category)
    {
    }

    protected override string? GetLocalizedString(string value)
    {
        return LannoRex.Api.Properties.Resources.ResourceManager.GetString(value);
    }
}
