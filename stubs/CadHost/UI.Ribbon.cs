// Stands in for the CAD host's add-in API: the add-in ribbon (panels, button data, buttons), which records what was added
// and mirrors it in the host's ribbon library (Autodesk.Windows).
using System;
using System.Collections.Generic;
using System.Linq;
using System.Windows.Media;
using Autodesk.Revit.UI.Events;

namespace Autodesk.Revit.UI
{
    /// <summary>
    /// This stub has only five kinds; the host's enum also holds kinds such as ComboBox and
    /// RadioButtonGroup.
    /// </summary>
    public enum RibbonItemType { PushButton = 0, PulldownButton = 1, SplitButton = 2, ToggleButton = 3, TextBox = 7 }

    public abstract class RibbonItemData
    {
        protected RibbonItemData(string name) { Name = name; }
        public string Name { get; set; }
        public string ToolTip { get; set; }
    }

    public abstract class ButtonData : RibbonItemData
    {
        internal object ImageObject, LargeImageObject;
        protected ButtonData(string name, string text) : base(name) { Text = text; }
        public string Text { get; set; }
        public ImageSource Image { get => (ImageSource)ImageObject; set => ImageObject = value; }
        public ImageSource LargeImage { get => (ImageSource)LargeImageObject; set => LargeImageObject = value; }
    }

    public class PushButtonData : ButtonData
    {
        public PushButtonData(string name, string text, string assemblyName, string className) : base(name, text)
        {
            AssemblyName = assemblyName;
            ClassName = className;
        }
        public string AssemblyName { get; set; }
        public string ClassName { get; set; }
        public string AvailabilityClassName { get; set; }
    }

    public class ToggleButtonData : PushButtonData
    {
        public ToggleButtonData(string name, string text, string assemblyName, string className) : base(name, text, assemblyName, className) { }
    }

    public class PulldownButtonData : ButtonData
    {
        public PulldownButtonData(string name, string text) : base(name, text) { }
    }

    public class SplitButtonData : PulldownButtonData
    {
        public SplitButtonData(string name, string text) : base(name, text) { }
    }

    public class TextBoxData : RibbonItemData
    {
        public TextBoxData(string name) : base(name) { }
    }

    public class RibbonItem
    {
        internal Autodesk.Windows.RibbonItem Win;
        internal RibbonItem(RibbonItemData data, Autodesk.Windows.RibbonItem win, RibbonItemType type)
        {
            Name = data.Name;
            ToolTip = data.ToolTip;
            Win = win;
            if (win != null) { win.Id = data.Name; win.Name = data.Name; win.ToolTip = data.ToolTip; }
        }
        public string Name { get; }
        /// <summary>
        /// Setting ToolTip after creation only changes this object here, not the ribbon item; in
        /// the host the new tooltip shows on the ribbon.
        /// </summary>
        public string ToolTip { get; set; }
        public bool Enabled { get => Win?.IsEnabled ?? true; set { if (Win != null) Win.IsEnabled = value; } }
    }

    public class RibbonButton : RibbonItem
    {
        private object _image, _largeImage;
        internal RibbonButton(ButtonData data, Autodesk.Windows.RibbonItem win, RibbonItemType type) : base(data, win, type)
        {
            _image = data.ImageObject;
            _largeImage = data.LargeImageObject;
            if (win != null) win.Text = data.Text;
        }
        /// <summary>
        /// Setting Image or LargeImage after creation only stores the value in this stub; the host
        /// shows the new image on the button.
        /// </summary>
        public ImageSource Image { get => (ImageSource)_image; set => _image = value; }
        public ImageSource LargeImage { get => (ImageSource)_largeImage; set => _largeImage = value; }
    }

    public class PushButton : RibbonButton
    {
        internal PushButton(PushButtonData data, Autodesk.Windows.RibbonItem win, RibbonItemType type) : base(data, win, type)
        {
            ClassName = data.ClassName;
            AvailabilityClassName = data.AvailabilityClassName;
        }
        public string ClassName { get; set; }
        public string AvailabilityClassName { get; set; }
    }

    public class ToggleButton : PushButton
    {
        internal ToggleButton(ToggleButtonData data, Autodesk.Windows.RibbonItem win) : base(data, win, RibbonItemType.ToggleButton) { }
    }

    public class PulldownButton : RibbonButton
    {
        internal readonly List<PushButton> Items = new List<PushButton>();
        internal PulldownButton(PulldownButtonData data, Autodesk.Windows.RibbonListButton win, RibbonItemType type) : base(data, win, type) { }

        public PushButton AddPushButton(PushButtonData buttonData)
        {
            if (Items.Any(i => i.Name == buttonData.Name)) throw new Autodesk.Revit.Exceptions.ArgumentException("An item of that name already exists: " + buttonData.Name);
            var b = RibbonPanel.MakeButton(buttonData);
            Items.Add(b);
            ((Autodesk.Windows.RibbonListButton)Win).Items.Add(b.Win);
            return b;
        }

        public IList<PushButton> GetItems() => Items.ToList();

        public void AddSeparator() => ((Autodesk.Windows.RibbonListButton)Win).Items.Add(new Autodesk.Windows.RibbonSeparator());
    }

    public class SplitButton : PulldownButton
    {
        internal SplitButton(SplitButtonData data, Autodesk.Windows.RibbonSplitButton win) : base(data, win, RibbonItemType.SplitButton) { }

        public PushButton CurrentButton
        {
            get => Items.FirstOrDefault(i => ((Autodesk.Windows.RibbonListButton)Win).Current == i.Win) ?? Items.FirstOrDefault();
            set => ((Autodesk.Windows.RibbonListButton)Win).Current = value?.Win as Autodesk.Windows.RibbonButton;
        }

        public bool IsSynchronizedWithCurrentItem
        {
            get => ((Autodesk.Windows.RibbonListButton)Win).IsSynchronizedWithCurrentItem;
            set => ((Autodesk.Windows.RibbonListButton)Win).IsSynchronizedWithCurrentItem = value;
        }
    }

    public class TextBox : RibbonItem
    {
        private object _image;
        internal TextBox(TextBoxData data, Autodesk.Windows.RibbonTextBox win) : base(data, win, RibbonItemType.TextBox) { _image = null; }
        public object Value { get => ((Autodesk.Windows.RibbonTextBox)Win).TextValue; set => ((Autodesk.Windows.RibbonTextBox)Win).TextValue = value?.ToString(); }
        public double Width { get => ((Autodesk.Windows.RibbonTextBox)Win).Width; set => ((Autodesk.Windows.RibbonTextBox)Win).Width = value; }
        public ImageSource Image { get => (ImageSource)_image; set => _image = value; }
        /// <summary>
        /// Nothing in this stub raises EnterPressed; the host raises it when the user presses Enter
        /// in the box.
        /// </summary>
        public event EventHandler<TextBoxEnterPressedEventArgs> EnterPressed;

    }

    public class RibbonPanel
    {
        internal readonly List<RibbonItem> Items = new List<RibbonItem>();
        internal readonly Autodesk.Windows.RibbonPanel Win;
        private bool _slideOutAdded;

        /// <summary>
        /// The tab name is ignored here, so the panel is placed on no ribbon tab; the host creates
        /// the panel on the named tab.
        /// </summary>
        internal RibbonPanel(string name, string tabName)
        {
            Name = name;
            Win = new Autodesk.Windows.RibbonPanel();
            Win.Source.Title = name;
            Win.Source.Name = name;
        }

        public string Name { get; }

        internal static PushButton MakeButton(PushButtonData data)
        {
            if (data is ToggleButtonData t)
            {
                var wt = new Autodesk.Windows.RibbonToggleButton();
                return new ToggleButton(t, wt);
            }
            var w = new UIFramework.ExternalCommandRibbonButton { ExternalCommandAssembly = data.AssemblyName, ExternalCommandName = data.ClassName, ExternalCommandDisplayName = data.Text };
            return new PushButton(data, w, RibbonItemType.PushButton);
        }

        private RibbonItem Make(RibbonItemData data)
        {
            if (data == null) throw new Autodesk.Revit.Exceptions.ArgumentNullException("itemData");
            if (Items.Any(i => i.Name == data.Name) || Items.OfType<PulldownButton>().SelectMany(p => p.Items).Any(i => i.Name == data.Name))
                throw new Autodesk.Revit.Exceptions.ArgumentException("An item of that name already exists in the panel: " + data.Name);
            switch (data)
            {
                case PushButtonData p: return MakeButton(p);
                case SplitButtonData s: return new SplitButton(s, new Autodesk.Windows.RibbonSplitButton());
                case PulldownButtonData pd: return new PulldownButton(pd, new Autodesk.Windows.RibbonListButton(), RibbonItemType.PulldownButton);
                case TextBoxData tb: return new TextBox(tb, new Autodesk.Windows.RibbonTextBox());
            }
            throw new Autodesk.Revit.Exceptions.ArgumentException("This kind of item cannot be added.");
        }

        private Autodesk.Windows.RibbonItemCollection Target => _slideOutAdded ? Win.Source.SlideOutItems : Win.Source.Items;

        public RibbonItem AddItem(RibbonItemData itemData)
        {
            var item = Make(itemData);
            Items.Add(item);
            Target.Add(item.Win);
            return item;
        }

        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2) => Stack(item1, item2);
        public IList<RibbonItem> AddStackedItems(RibbonItemData item1, RibbonItemData item2, RibbonItemData item3) => Stack(item1, item2, item3);

        private IList<RibbonItem> Stack(params RibbonItemData[] data)
        {
            var row = new Autodesk.Windows.RibbonRowPanel();
            var made = new List<RibbonItem>();
            foreach (var d in data)
            {
                var item = Make(d);
                Items.Add(item);
                made.Add(item);
                if (row.Items.Count > 0) row.Items.Add(new Autodesk.Windows.RibbonRowBreak());
                row.Items.Add(item.Win);
            }
            Target.Add(row);
            return made;
        }

        public void AddSeparator() => Target.Add(new Autodesk.Windows.RibbonSeparator());

        public void AddSlideOut()
        {
            if (_slideOutAdded) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The panel already has a slide-out.");
            _slideOutAdded = true;
        }

        public IList<RibbonItem> GetItems() => Items.ToList();
    }
}
