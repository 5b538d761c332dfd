/*
 * Returns the fixed node type string used for this skylight.
 */
namespace teldavik
{
    public partial class SkylightDornevia : Skylight
    {
        public override string GetSkylightNodeType()
        {
            return "initiate";
        }
    }
}
