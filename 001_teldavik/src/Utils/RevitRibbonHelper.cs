/*
 * Gives this add-in reach into Revit's internal ribbon through reflection: the static constructor
 * resolves non-public methods, fields and a constructor once, and the public methods use them to
 * turn API ribbon objects into their Autodesk.Windows counterparts, create buttons, and read the
 * internal name dictionaries. CopyItemProps merges one Windows ribbon item into another and
 * recurses through child collections. If a lookup finds nothing, its field stays null. Only
 * GetRibbonPanel checks for that; the other members then throw when they use the null handle.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Reflection;
using System.Runtime;
using System.Windows;
using System.Windows.Media.Imaging;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using teldavik;
using DbApplication = Autodesk.Revit.DB.Application;
using UIApplication = Autodesk.Revit.UI.UIApplication;

// ReSharper disable once CheckNamespace
namespace Utils
{
    public static class RevitRibbonHelper
    {
        /// <summary>
        /// CreateButton invokes this static method on PushButtonData with a null target and three
        /// arguments.
        /// </summary>
        private static readonly MethodInfo BUTTON_METHOD;
        /// <summary>
        /// Invoked on an API RibbonItem with no arguments; its result is cast to the
        /// Autodesk.Windows.RibbonItem behind that API item.
        /// </summary>
        private static readonly MethodInfo RIBBON_ITEM_METHOD;
        private static readonly FieldInfo API_FIELD_INFO;
        private static readonly FieldInfo PULLDOWN_FIELD_INFO;
        /// <summary>
        /// Static field, so the tab dictionary it holds is shared by the whole UIApplication type
        /// rather than being per instance.
        /// </summary>
        private static readonly FieldInfo UIAPP_FIELD_INFO;
        private static readonly FieldInfo RIBBON_PANEL_FIELD_INFO;
        private static readonly FieldInfo RIBBON_PANEL_ITEMS_FIELD_INFO;
        /// <summary>
        /// Non-public constructor that takes a Windows panel and a tab id string and builds the API
        /// RibbonPanel that wraps it.
        /// </summary>
        private static readonly ConstructorInfo RIBBON_PANEL_CONSTURCTOR;

        /// <summary>
        /// Returns null instead of throwing when the field was not resolved or its value is not a
        /// Windows RibbonPanel.
        /// </summary>
        public static Autodesk.Windows.RibbonPanel GetRibbonPanel(RibbonPanel panel)
        {
            Autodesk.Windows.RibbonPanel winRibbonPanel = null;
            if (RIBBON_PANEL_FIELD_INFO != null)
                winRibbonPanel = RIBBON_PANEL_FIELD_INFO.GetValue(panel) as Autodesk.Windows.RibbonPanel;
            return winRibbonPanel;
        }

        /// <summary>
        /// Copy settings from one item to smth
        /// </summary>
        private static void CopyItemProps(Autodesk.Windows.RibbonItem fromItem, Autodesk.Windows.RibbonItem toItem)
        {
            // Parent is copied only when the parents differ and toItem has no current value of its
            // own; ApplyTemplate then runs against the new parent.
            if (toItem.Parent != fromItem.Parent && toItem.GetCurrentPropertyValue(Autodesk.Windows.RibbonItem.ParentProperty) == null)
            {
                toItem.SetCurrentValue(Autodesk.Windows.RibbonItem.ParentProperty, fromItem.GetCurrentValue(Autodesk.Windows.RibbonItem.ParentProperty));
                toItem.ApplyTemplate();
            }
            // Image, tooltip and Id are each assigned only when the values differ, so equal values
            // are left untouched.
            if (toItem.GetCurrentValue(Autodesk.Windows.RibbonItem.ImageProperty) != fromItem.GetCurrentValue(Autodesk.Windows.RibbonItem.ImageProperty))
            {
                toItem.SetCurrentValue(Autodesk.Windows.RibbonItem.ImageProperty, fromItem.GetCurrentValue(Autodesk.Windows.RibbonItem.ImageProperty));
            }
            if (toItem.ToolTip != fromItem.ToolTip)
            {
                toItem.ToolTip = fromItem.ToolTip;
            }
            if (toItem.GetCurrentValue(Autodesk.Windows.RibbonItem.IdProperty) != fromItem.GetCurrentValue(Autodesk.Windows.RibbonItem.IdProperty))
            {
                toItem.SetCurrentValue(Autodesk.Windows.RibbonItem.IdProperty, fromItem.GetCurrentValue(Autodesk.Windows.RibbonItem.IdProperty));
            }
            // Precondition: fromItem must be the same kind of button, or the direct cast below
            // throws InvalidCastException.
            if (toItem is UIFramework.ExternalCommandRibbonButton toButton)
            {
                UIFramework.ExternalCommandRibbonButton fromButton = (UIFramework.ExternalCommandRibbonButton)fromItem;
                if (toButton.ExternalCommandDisplayName != fromButton.ExternalCommandDisplayName)
                {
                    toButton.ExternalCommandDisplayName = fromButton.ExternalCommandDisplayName;
                }
                if (toButton.ImageSourceInt != fromButton.ImageSourceInt)
                {
                    toButton.ImageSourceInt = fromButton.ImageSourceInt;
                }
                // Null string properties become empty strings, so code after this point works on
                // non-null values.
                if (toButton.GetCurrentPropertyValue(UIFramework.ExternalCommandRibbonButton.LargeImageProperty) == null)
                {
                    toButton.SetCurrentValue(UIFramework.ExternalCommandRibbonButton.LargeImageProperty, string.Empty);
                }
                if (toButton.ExternalCommandAssembly == null)
                {
                    toButton.ExternalCommandAssembly = string.Empty;
                }
                if (toButton.ImageSourceInt == null)
                {
                    toButton.ImageSourceInt = string.Empty;
                }
                if (toButton.ExternalCommandName == null)
                {
                    toButton.ExternalCommandName = string.Empty;
                }
                if (toButton.ExternalCommandDisplayName == null)
                {
                    toButton.ExternalCommandDisplayName = string.Empty;
                }
                // ImageSourceInt is saved, blanked and then restored around clearing LargeImage,
                // so the last assignment goes from empty back to the saved value after the large
                // image is gone.
                string str = toButton.ImageSourceInt;
                toButton.ImageSourceInt = string.Empty;
                toButton.ClearValue(Autodesk.Windows.RibbonButton.LargeImageProperty);
                toButton.ImageSourceInt = str;
                if (toButton.ToolTip is Autodesk.Windows.RibbonToolTip toolTip)
                {
                    // An expanded tooltip image is filled in only when it is missing and a source
                    // exists. The source must be an absolute URI, otherwise the Uri constructor
                    // throws UriFormatException.
                    if (toolTip.ExpandedImage == null)
                    {
                        if (!string.IsNullOrEmpty(toButton.ImageSourceInt))
                        {
                            toolTip.ExpandedImage = new BitmapImage(new Uri(toButton.ImageSourceInt, UriKind.Absolute));
                            Debug.WriteLine(toolTip.ExpandedImage);
                        }
                    }
                }
            }
            // Only list buttons and row panels carry child collections to merge; other item kinds
            // stop here.
            Autodesk.Windows.RibbonItemCollection fromItems = null;
            Autodesk.Windows.RibbonItemCollection toItems = null;
            if (toItem is Autodesk.Windows.RibbonListButton toListButton)
            {
                // Same precondition as above: fromItem must match toItem's type, or the cast
                // throws.
                Autodesk.Windows.RibbonListButton fromListButton = (Autodesk.Windows.RibbonListButton)fromItem;
                fromItems = fromListButton.Items;
                toItems = toListButton.Items;
            }
            else if (toItem is Autodesk.Windows.RibbonRowPanel toRibbonRowPanel)
            {
                Autodesk.Windows.RibbonRowPanel fromRibbonRowPanel = (Autodesk.Windows.RibbonRowPanel)fromItem;
                fromItems = fromRibbonRowPanel.Items;
                toItems = toRibbonRowPanel.Items;
            }
            if (fromItems != null)
            {
                // Children without an Id are skipped, because the merge matches children by Id.
                IEnumerable<Autodesk.Windows.RibbonItem> source = fromItems.Where(delegate (Autodesk.Windows.RibbonItem a)
                {
                    return !string.IsNullOrEmpty(a.Id);
                });
                using IEnumerator<Autodesk.Windows.RibbonItem> enumerator = source.GetEnumerator();
                while (enumerator.MoveNext())
                {
                    Autodesk.Windows.RibbonItem currentRibbonItem = enumerator.Current;
                    // Example: source children A, B and C (with no Id) against target child A.
                    // Target A is merged recursively, the source instance B is added to the target
                    // collection, and C is ignored. If Ids repeat in the target, the first match
                    // wins.
                    Autodesk.Windows.RibbonItem ribbonItemToClone = toItems.FirstOrDefault(delegate (Autodesk.Windows.RibbonItem c)
                    {
                        return c.Id == currentRibbonItem.Id;
                    });
                    if (ribbonItemToClone != null)
                    {
                        CopyItemProps(currentRibbonItem, ribbonItemToClone);
                    }
                    else
                    {
                        toItems.Add(currentRibbonItem);
                    }
                }
            }
        }
        /// <summary>
        /// The third argument is true only when the runtime type name of buttonData equals the
        /// looked-up string. The invoked result is cast to PushButton.
        /// </summary>
        public static RibbonButton CreateButton(PushButtonData buttonData)
        {
            return (PushButton)BUTTON_METHOD.Invoke(null, new object[]
            {
                buttonData,  // A new instance of a PushButtonData to create a PushButton
                false,
                buttonData.GetType().Name == StringLookup.Lookup("", 58049)
            });
        }

        /// <summary>
        /// className serves as the button name, its text and the command class. A toggle request
        /// builds ToggleButtonData.
        /// </summary>
        public static Autodesk.Windows.RibbonButton CreateRibbonButton(string assemblyName, string className, bool isToggleButton)
        {
            PushButtonData? data = isToggleButton
            ? new ToggleButtonData(className, className, assemblyName, className)
            : new PushButtonData(className, className, assemblyName, className);

            Autodesk.Windows.RibbonItem? item = null;
            // Any exception while creating or converting the button yields a blank RibbonButton.
            // The final as-cast returns null if the converted item is not a RibbonButton.
            try
            {
                item = GetRibbonItem(CreateButton(data));
            }
            catch
            {
                item = new Autodesk.Windows.RibbonButton();
            }

            return item as Autodesk.Windows.RibbonButton;
        }
        /// <summary>
        /// Wraps a Windows panel in an API RibbonPanel through the non-public constructor, passing
        /// the tab's Id.
        /// </summary>
        private static RibbonPanel SetWinRibbonPanel(Autodesk.Windows.RibbonPanel panel, Autodesk.Windows.RibbonTab winTab)
        {
            return (RibbonPanel)RIBBON_PANEL_CONSTURCTOR.Invoke(new object[] { panel, winTab.Id });
        }
        public static Autodesk.Windows.RibbonItem GetRibbonItem(RibbonItem ribbonItem)
        {
            return (Autodesk.Windows.RibbonItem)RIBBON_ITEM_METHOD.Invoke(ribbonItem, null);
        }
        /// <summary>
        /// Reads the static tab dictionary, keyed by tab name and then by panel name. A value of
        /// another type makes the cast throw InvalidCastException.
        /// </summary>
        public static Dictionary<string, Dictionary<string, RibbonPanel>> GetItemsNameDictionaryTabPanels()
        {
            return (Dictionary<string, Dictionary<string, RibbonPanel>>)UIAPP_FIELD_INFO.GetValue(null);
        }
        /// <summary>
        /// Reads the panel's own name-to-item dictionary from the given instance.
        /// </summary>
        public static Dictionary<string, RibbonItem> GetItemsNameDictionaryPanelItems(RibbonPanel ribbonPanel)
        {
            return (Dictionary<string, RibbonItem>)RIBBON_PANEL_ITEMS_FIELD_INFO.GetValue(ribbonPanel);
        }
        /// <summary>
        /// Reads the pulldown's name-to-PushButton dictionary from the given instance.
        /// </summary>
        public static Dictionary<string, PushButton> GetItemsNameDictionaryPulldownItems(PulldownButton ribbonPulldown)
        {
            return (Dictionary<string, PushButton>)PULLDOWN_FIELD_INFO.GetValue(ribbonPulldown);
        }

        /// <summary>
        /// Runs once, before the first use of any member, so every handle is resolved a single
        /// time. The lookups for the panel-items and pulldown fields accept instance, static,
        /// public and non-public fields, while the others are limited to the stated binding.
        /// </summary>
        static RevitRibbonHelper()
        {
            BUTTON_METHOD = typeof(PushButtonData).GetMethod(StringLookup.Lookup("", 61417), BindingFlags.Static | BindingFlags.NonPublic);
            RIBBON_ITEM_METHOD = typeof(RibbonItem).GetMethod(StringLookup.Lookup("", 57918), BindingFlags.Instance | BindingFlags.NonPublic);
            API_FIELD_INFO = typeof(APIObject).GetField(StringLookup.Lookup("", 61254), BindingFlags.Instance | BindingFlags.NonPublic);
            UIAPP_FIELD_INFO = typeof(UIApplication).GetField(StringLookup.Lookup("", 60560), BindingFlags.Static | BindingFlags.NonPublic);
            RIBBON_PANEL_ITEMS_FIELD_INFO = typeof(RibbonPanel).GetField(StringLookup.Lookup("", 60560), BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic);
            PULLDOWN_FIELD_INFO = typeof(PulldownButton).GetField(StringLookup.Lookup("", 60560), BindingFlags.Instance | BindingFlags.Static | BindingFlags.Public | BindingFlags.NonPublic);
            RIBBON_PANEL_FIELD_INFO = typeof(RibbonPanel).GetField(StringLookup.Lookup("", 63213), BindingFlags.Instance | BindingFlags.NonPublic);
            // The constructor is matched by its exact parameter types, a Windows RibbonPanel
            // followed by a string.
            RIBBON_PANEL_CONSTURCTOR = typeof(RibbonPanel).GetConstructor(BindingFlags.Instance | BindingFlags.NonPublic, null, new Type[] { typeof(Autodesk.Windows.RibbonPanel), typeof(string) }, null);
        }
    }
}
