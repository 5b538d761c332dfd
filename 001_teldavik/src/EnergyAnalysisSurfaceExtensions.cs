using System.Linq;
using Autodesk.Revit.DB.Analysis;

namespace teldavik
{
    /// <summary>
    /// Extension methods for Revit Analysis
    /// </summary>
    public static class EnergyAnalysisSurfaceExtensions
    {
        /// <summary>
        /// Gets the Polyloop of the surface with the largest perimeter
        /// </summary>
        /// <param name="surface">EnergyAnalysisSurface to get a Polyloop from</param>
        /// <returns>Polyloop with the largest perimeter, or null if the surface has none</returns>
        public static Polyloop GetPolyloop(this EnergyAnalysisSurface surface)
        {
            var Polyloops = surface.GetPolyloops();
            if (Polyloops != null && Polyloops.Count > 0)
                Polyloops = Polyloops.OrderByDescending(a => a.CalculatePerimeter()).ToList();

            return Polyloops.FirstOrDefault();
        }
    }
}
