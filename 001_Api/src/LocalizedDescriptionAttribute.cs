/*
 * Description attribute that treats its stored text as a resource key and returns the matching
 * entry from the API resources.
 */
using System.ComponentModel;

sealed class LocalizedDescriptionAttribute : DescriptionAttribute
{
    public LocalizedDescriptionAttribute()
    {
    }
    public LocalizedDescriptionAttribute(string description)
        : base(description)
    {
    }

    public override string? Description
    {
        get
        {
            return LannoRex.Api.Properties.Resources.ResourceManager.GetString(this.DescriptionValue);
        }
    }
}
