/*
 * Derives a string from the skylight and file; if its check fails, reports an error and returns
 * null, otherwise returns a node built from it.
 */
using aw;

namespace teldavik
{
    public abstract partial class Skylight
    {
		protected Skylight()
		{
		}

		private static aw_node LoadNode(Skylight s, string file)
		{
			string ls = SelfRefHolder355.j(s, file);
			if (!SelfRefHolder479.j(ls))
			{
				ErrorReporter.j(ErrorMessageBuilder.j(StringTable.Lookup("", 61512), ls));
				return null;
			}
			return SelfRefHolder358.j(SelfRefHolder356.j(ls));
		}
	}
}
