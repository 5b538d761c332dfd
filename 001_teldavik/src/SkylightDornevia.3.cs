namespace teldavik
{
    public class SkylightDornevia : Skylight
    {
        public override string GetSkylightNodeType()
        {
            return "initiate";
        }
    }
}
