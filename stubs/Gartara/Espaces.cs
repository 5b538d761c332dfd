// Stand-in for the outside data library imported by 018 (namespaces GARTARA_Data_Lib and
// GARTARA.RT.FichierBase): 018 names these namespaces in using directives and uses none of their
// types, so each namespace holds only a marker.
namespace GARTARA_Data_Lib { internal static class Marqueur { } }
namespace GARTARA_Data_Lib.Conversion_Unites { internal static class Marqueur { } }
namespace GARTARA_Data_Lib.Outils_Chargement_Fichier { internal static class Marqueur { } }
namespace GARTARA_Data_Lib.SAF_Data_Service { internal static class Marqueur { } }
namespace GARTARA.RT.FichierBase { internal static class Marqueur { } }
namespace GARTARA.RT.FichierBase.EAU { internal static class Marqueur { } }
