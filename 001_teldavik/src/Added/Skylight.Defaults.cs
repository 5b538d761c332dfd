// Added: the virtual members of Skylight that its derived class SkylightDornevia overrides.
using System.IO;

namespace teldavik
{
    public abstract partial class Skylight
    {
        public virtual string ParseBimLabel(string name)
        {
            return string.Empty;
        }

        public virtual string GetSkylightNodeType()
        {
            return string.Empty;
        }

        public virtual string GetSkylightGlassFile(string id)
        {
            return Path.Combine(SkylightFolder, id + ".gdl");
        }
    }
}
