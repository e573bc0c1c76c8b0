/// <summary>
/// Empty class: it declares no members and carries no state.
/// </summary>
internal class Marker
{
}
