// Added: names the add-in's files call in the viewer-link namespaces (AWLink.*) and in Common that are not members
// of the viewer link class AWLinkClass (part 033): the node-writing helpers work on the add-in's own aw_node tree.
using System;
using System.IO;
using System.Linq;
using teldavik;

namespace AWLink
{
    /// <summary>Messages of the viewer link shown to the user.</summary>
    public static class Message
    {
        public const string NO_CONNECTION = "The viewer is not connected.";
        public const string WRONG_AEC_VERSION = "This version of the viewer does not support this function.";
        public const string NO_ELEMENTS = "No element to analyse.";
        public const string NO_POINTS = "No point to analyse.";
        public const string ANALYSING_SURFACES = "Analysing surfaces";
        public const string READING_GEOMETRY = "Reading geometry";
        public const string SETTING_RESULTS = "Setting results";

        public static void Show(string message)
        {
            ErrorReporter.Report(message);
        }
    }

    /// <summary>Node-tree helpers of the viewer's import format (aw_node).</summary>
    public static class aw_api
    {
        /// <summary>Decimals kept for coordinates written into the tree.</summary>
        public static int global_precision = 6;

        public static aw_node AWIANode(string type)
        {
            return new aw_node(type);
        }

        public static void AWSetVariable(aw_node node, string name, string value)
        {
            node.set_parameter(name, value);
        }

        public static void AWSetVariable(aw_node node, string name, aw_node value)
        {
            node.set_parameter(name, value);
        }

        public static void AWINode_Add(aw_node parent, aw_node child)
        {
            parent.add_child(child);
        }

        /// <summary>The first child whose parameter values hold every value given, or null.</summary>
        public static aw_node AWINode_Child_Search(aw_node node, params string[] values)
        {
            if (node == null || node._children == null)
                return null;
            foreach (aw_node child in node._children)
            {
                string all = string.Join("\n", child._parameters.Select(p => p._value ?? string.Empty));
                if (values.All(v => all.Contains(v ?? string.Empty)))
                    return child;
            }
            return null;
        }
    }

    public static class aw_writer
    {
    }

    public static class AW_LinkGet
    {
        /// <summary>Folder of the add-in's localized assets (the add-in's own folder).</summary>
        public static string LocalizationFolder()
        {
            return Path.GetDirectoryName(typeof(AW_LinkGet).Assembly.Location);
        }
    }
}

namespace AWLink.Revit.Document
{
    public static class RevitLink
    {
        /// <summary>The user's root folder of the host's data.</summary>
        public static string UserrootDir => Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData);
    }
}

namespace aw
{
    public static class aw_calculation
    {
    }
}

namespace Common
{
    /// <summary>Host-window panes the commands toggle.</summary>
    public static class Revit
    {
        /// <summary>The add-in's status (results) bar, docked at the bottom of the host window: shown or hidden.</summary>
        public static void Toggle_status_bar()
        {
            AWBar.ToggleDisplay();
        }
    }
}
