// Added: namespaces the files import ("using") that nothing in the repository defines. They hold nothing the code
// calls (every name the code uses from them is written in namespace teldavik), so they are declared empty.
namespace Aw.IO { }
namespace Aw.Info { }
namespace Aw.Math { }
namespace Aw.System { }
namespace Aw.TeldaVik.Energy { }
namespace TeldaVik { }
namespace Common { }
namespace awconnect { }
namespace awdotnet { }
namespace DotNetHelper.FastReport.MVVM.Handler.FastReport { }
namespace AWlnLib { }
namespace InterLinkRevit { }
namespace AW2014.Helper { }
namespace AW2015.Helpers { }
namespace AW2015.Tools.EnergyTools.GenericModel { }
namespace AW2015.Tools.Tagging { }
namespace AW_Schedule { }
namespace AWLink_Windows_Controls { }
namespace AWLink_Windows_Converters { }
namespace AW_Comment_Collector { }
namespace AW_Lighting_Controls { }
namespace AW_MEP_Utilities { }
namespace AW_Schedule_Utilities { }
namespace AWLink.reference { }
