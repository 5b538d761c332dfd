// Added: the holders of the add-in's hidden strings and the small wrapper calls around them (StringLookup,
// StringTable, SelfHolderNNN, SelfRefHolderNNN, the progress-bar control wrappers). A hidden string is never decoded:
// each holder answers an opaque GUID-shaped token made from the call's number. The wrappers around plain calls do
// what their callers use them for.
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Drawing;
using System.IO;
using System.Windows.Forms;

namespace teldavik
{
    /// <summary>Opaque token made from a number: GUID-shaped, so that <c>new Guid(token)</c> call sites run.</summary>
    public static class HiddenToken
    {
        /// <summary>
        /// Builds the token from the number alone: new Guid(number, 0, 0, eight zero bytes) formats
        /// as the number's eight hex digits followed by zeros. For example, 5 gives
        /// "00000005-0000-0000-0000-000000000000" and 233 gives
        /// "000000e9-0000-0000-0000-000000000000". Distinct numbers give distinct tokens, and a
        /// negative number fills the first group with its two's-complement digits.
        /// </summary>
        public static string Of(int number)
        {
            return new Guid(number, 0, 0, new byte[8]).ToString();
        }
    }

    /// <summary>
    /// Answers a token in place of the text, so a caller receives a GUID-shaped string whatever it
    /// asked for.
    /// </summary>
    public static class StringLookup
    {
        /// <summary>
        /// The hidden argument is not read: two different hidden strings passed with the same
        /// number yield the same token.
        /// </summary>
        public static string Lookup(string hidden, int number)
        {
            return HiddenToken.Of(number);
        }
    }

    public static class StringTable
    {
        public static string Lookup(string hidden, int number)
        {
            return HiddenToken.Of(number);
        }

        // Named strings: tokens numbered here, in the order of their first use.
        public static string SolarMap => HiddenToken.Of(1);
        /// <summary>
        /// The three tokens are joined with ';', so a caller that splits this value on ';' gets
        /// exactly three entries, numbered 2, 3 and 4.
        /// </summary>
        public static string SolarMapSubTypes => string.Join(";", HiddenToken.Of(2), HiddenToken.Of(3), HiddenToken.Of(4));
        public static string LightMap => HiddenToken.Of(5);
        public static string LightMapSubType0 => HiddenToken.Of(6);
        public static string LightMapSubType1 => HiddenToken.Of(7);
        public static string RoomAnalysis => HiddenToken.Of(8);
        public static string RoomAnalysisSubType0 => HiddenToken.Of(9);
        public static string RoomAnalysisSubType1 => HiddenToken.Of(10);
        public static string RoomAnalysisSubType2 => HiddenToken.Of(11);
        public static string RoomAnalysisSubType3 => HiddenToken.Of(12);
        public static string LoadingResults => HiddenToken.Of(13);
        public static string SolarMapConfTitle => HiddenToken.Of(14);
        public static string SolarMapConfSurfaces => HiddenToken.Of(15);
        public static string SolarMapConfCompute => HiddenToken.Of(16);
        public static string SolarMapConfComputeSelection => HiddenToken.Of(17);
        public static string SolarMapConfComputeAll => HiddenToken.Of(18);
        public static string SolarMapConfApplyZero => HiddenToken.Of(19);
        public static string SolarMapConfInsideRooms => HiddenToken.Of(20);
        public static string SolarMapConfCheckAll => HiddenToken.Of(21);
        public static string SolarMapConfClearAll => HiddenToken.Of(22);
        public static string SolarMapConfLongComputeWarning => HiddenToken.Of(23);
        public static string Close => HiddenToken.Of(24);
    }

    // Hidden texts behind getters with a number in their name.
    internal static class SelfHolder233 { public static string j() => HiddenToken.Of(233); }
    /// <summary>
    /// Each getter is fixed to its own number, so repeated calls return the same token.
    /// </summary>
    internal static class SelfHolder243 { public static string j() => HiddenToken.Of(243); }
    internal static class SelfHolder247 { public static string j() => HiddenToken.Of(247); }
    internal static class SelfHolder249 { public static string j() => HiddenToken.Of(249); }

    // Plain calls behind numbered wrappers (progress bar, aw_parameter, ribbon).
    internal static class SelfHolder175 { public static string j(string a, string b) => string.Concat(a, b); }
    /// <summary>
    /// Returns a new stopwatch that is not started; SelfHolder244 starts it and SelfHolder242
    /// reports whether it runs.
    /// </summary>
    internal static class SelfHolder225 { public static Stopwatch j() => new Stopwatch(); }
    internal static class SelfHolder226 { public static ProgressBar j() => new ProgressBar(); }
    /// <summary>
    /// WinForms raises the bar's Value when a new Minimum exceeds it, and raises Maximum when it
    /// falls below the new Minimum.
    /// </summary>
    internal static class SelfHolder227 { public static void j(ProgressBar p, int v) => p.Minimum = v; }
    internal static class SelfHolder228 { public static void j(ProgressBar p, bool v) => p.Visible = v; }
    /// <summary>
    /// WinForms throws ArgumentOutOfRangeException when v lies outside Minimum..Maximum.
    /// </summary>
    internal static class SelfHolder230 { public static void j(ProgressBar p, int v) => p.Value = v; }
    internal static class SelfHolder231 { public static void j(ProgressBar p, int v) => p.Step = v; }
    internal static class SelfHolder232 { public static void j(PictureBox p, PictureBoxSizeMode m) => p.SizeMode = m; }
    internal static class SelfHolder234 { public static void j(Form f, Size s) => f.Size = s; }
    internal static class SelfHolder235 { public static void j(Form f) => f.StartPosition = FormStartPosition.CenterScreen; }
    internal static class SelfHolder236 { public static int j(ProgressBar p) => p.Value; }
    internal static class SelfHolder237 { public static int j(ProgressBar p) => p.Maximum; }
    /// <summary>
    /// Formats with the current culture, so the decimal separator follows the user's regional
    /// settings.
    /// </summary>
    internal static class SelfHolder238 { public static string j(ref float v, string format) => v.ToString(format); }
    internal static class SelfHolder239 { public static void j(Control c) => c.Refresh(); }
    internal static class SelfHolder240 { public static void j(aw_progress_bar b, string step_name, int num_steps) => b.begin_step(step_name, num_steps); }
    /// <summary>
    /// Calls Show only while the form is hidden, so calling it repeatedly is harmless.
    /// </summary>
    internal static class SelfHolder241 { public static void j(Form f) { if (!f.Visible) f.Show(); } }
    internal static class SelfHolder242 { public static bool j(Stopwatch s) => s.IsRunning; }
    internal static class SelfHolder244 { public static void j(Stopwatch s) => s.Start(); }
    internal static class SelfHolder245 { public static void j(aw_progress_bar b) => b.step_once(); }
    internal static class SelfHolder246 { public static long j(aw_global_progress_bar b) => b.ElapsedTime; }
    internal static class SelfHolder248 { public static string j(ref long v) => v.ToString(); }
    /// <summary>
    /// The form argument is not read: Application.DoEvents pumps the whole thread's message queue,
    /// letting the bar repaint during long work on the UI thread.
    /// </summary>
    internal static class SelfHolder250 { public static void j(Form f) => Application.DoEvents(); }
    /// <summary>
    /// Advances Value by Step, stopping at Maximum instead of throwing.
    /// </summary>
    internal static class SelfHolder251 { public static void j(ProgressBar p) => p.PerformStep(); }
    internal static class SelfHolder252 { public static void j(aw_progress_bar b) => b.end_step(); }
    internal static class SelfHolder253 { public static void j(aw_progress_bar b, string message) => b.set_message(message); }
    internal static class SelfHolder254 { public static void j(ProgressBar p, int v) => p.Maximum = v; }
    internal static class SelfHolder255 { public static void j(Stopwatch s) => s.Stop(); }
    internal static class SelfHolder257 { public static long j(Stopwatch s) => s.ElapsedMilliseconds; }
    internal static class SelfHolder259 { public static IList<aw_node> j() => new List<aw_node>(); }
    internal static class SelfHolder260 { public static Dictionary<string, string> j() => new Dictionary<string, string>(); }
    /// <summary>
    /// The indexer overwrites an existing key, whereas Add would throw on a duplicate.
    /// </summary>
    internal static class SelfHolder261 { public static void j(Dictionary<string, string> d, string k, string v) => d[k] = v; }
    // A button of the host's ribbon library made from button data (a toggle for toggle data), not yet placed: the ribbon
    // code puts it on a library panel itself. Built through the library's public classes, not the host's private members.
    internal static class SelfHolder283
    {
        /// <summary>
        /// Toggle data yields a plain RibbonToggleButton with no command assembly or class
        /// attached. Any other data yields a button that carries the command's assembly, class and
        /// display text.
        /// </summary>
        public static Autodesk.Windows.RibbonButton j(Autodesk.Revit.UI.PushButtonData data)
        {
            Autodesk.Windows.RibbonButton button = data is Autodesk.Revit.UI.ToggleButtonData ? new Autodesk.Windows.RibbonToggleButton()
                : new UIFramework.ExternalCommandRibbonButton { ExternalCommandAssembly = data.AssemblyName, ExternalCommandName = data.ClassName, ExternalCommandDisplayName = data.Text };
            // Id and Name both take the data's Name, which lets aw_ribbon.find_item locate the
            // button by that value.
            button.Id = data.Name;
            button.Name = data.Name;
            button.Text = data.Text;
            button.ToolTip = data.ToolTip;
            button.Image = data.Image;
            button.LargeImage = data.LargeImage;
            return button;
        }
    }
    /// <summary>
    /// Returns the item unchanged.
    /// </summary>
    internal static class SelfHolder310 { public static Autodesk.Windows.RibbonItem j(Autodesk.Windows.RibbonItem item) => item; }
    /// <summary>
    /// The Skylight argument is not read. When SkylightFolder is null, Path.Combine with an empty
    /// first part returns file alone, a path relative to the working directory.
    /// </summary>
    internal static class SelfRefHolder355 { public static string j(Skylight s, string file) => Path.Combine(Skylight.SkylightFolder ?? string.Empty, file); }
    /// <summary>
    /// Throws FileNotFoundException when the file is absent; SelfRefHolder479 can test for the file
    /// first.
    /// </summary>
    internal static class SelfRefHolder356 { public static string j(string path) => File.ReadAllText(path); }
    internal static class SelfRefHolder358 { public static aw_node j(string xml) => aw_node.Create(xml); }
    /// <summary>
    /// string.Concat treats null elements as empty strings but throws when the array itself is
    /// null.
    /// </summary>
    internal static class SelfRefHolder478 { public static string j(string[] parts) => string.Concat(parts); }
    internal static class SelfRefHolder479 { public static bool j(string path) => File.Exists(path); }

    // WinForms wrappers of the progress-bar layout.
    internal static class LabelFactory { public static Label j() => new Label(); }
    /// <summary>
    /// Position is measured in pixels from the parent's client area.
    /// </summary>
    internal static class ControlLocator { public static void j(Control c, Point p) => c.Location = p; }
    internal static class ControlSizer { public static void j(Control c, Size s) => c.Size = s; }
    internal static class ControlsAccessor { public static Control.ControlCollection j(Control c) => c.Controls; }
    /// <summary>
    /// A control added here is removed from any collection it belonged to before.
    /// </summary>
    internal static class ControlAdder { public static void j(Control.ControlCollection cc, Control c) => cc.Add(c); }
    internal static class TextSetter { public static void j(Control c, string text) => c.Text = text; }
}

/// <summary>
/// Alignment applies to the text within the label's own bounds.
/// </summary>
internal static class aos { public static void j(System.Windows.Forms.Label l, System.Drawing.ContentAlignment a) => l.TextAlign = a; }
internal static class lr { public static System.Windows.Forms.PictureBox j() => new System.Windows.Forms.PictureBox(); }
/// <summary>
/// GDI+ requires the stream to stay open for as long as the image is used.
/// </summary>
internal static class kl { public static System.Drawing.Image j(System.IO.Stream s) => System.Drawing.Image.FromStream(s); }
internal static class km { public static void j(System.Windows.Forms.PictureBox p, System.Drawing.Image i) => p.Image = i; }
/// <summary>
/// When v is true, the form stays above windows that are not topmost.
/// </summary>
internal static class mz { public static void j(System.Windows.Forms.Form f, bool v) => f.TopMost = v; }
/// <summary>
/// Always returns 1.0, whatever the state.
/// </summary>
internal static class akl { public static double j() => 1.0; }
// The host ribbon library's panel of an add-in panel, found by its name on the library's ribbon (public classes only).
internal static class ain { public static Autodesk.Windows.RibbonPanel j(Autodesk.Revit.UI.RibbonPanel panel) => System.Linq.Enumerable.FirstOrDefault(System.Linq.Enumerable.SelectMany(Autodesk.Windows.ComponentManager.Ribbon.Tabs, t => t.Panels), w => w.Source.Name == panel.Name); }
/// <summary>
/// The folder argument is not read: the result is always the full path of the executing assembly
/// file.
/// </summary>
internal static class p { public static string j(string folder) => System.Reflection.Assembly.GetExecutingAssembly().Location; }
