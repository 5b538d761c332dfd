/*
 * Returns the skylight logo value produced by a string-table lookup.
 */
namespace teldavik;

public partial class SkylightDornevia : Skylight
{
    public override string GetLogo()
    {
        return StringTable.Lookup("aw_start.png", 58844);
    }
}
