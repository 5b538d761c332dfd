/*
 * Hosts a WPF user control that is registered with Revit as a hidden, floating dockable pane and
 * then moved out of that pane into a tab in the document area of the first Revit MDI child's
 * AvalonDock layout, so it sits beside the model views. Only one instance exists, and the layout
 * elements, window handles and flags it uses are shared in static fields. Create must run first;
 * GetWindowHandle or ClaimAW then run Initialize, which builds the tab and swaps the original pane
 * for an empty placeholder, and ReleaseAW undoes that swap. Showing, hiding, focus, title and size
 * requests all go through the tab and are forwarded to Aw_Application.AW_transfer_class.
 */
#define __DOTNET__
#pragma warning disable 162

using System;
using System.Diagnostics;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media;
using System.Windows.Media.Imaging;
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.UI;
using UIFramework;
using Xceed.Wpf.AvalonDock;
using Xceed.Wpf.AvalonDock.Layout;
using System.Text.RegularExpressions;
using System.Collections;
using System.Windows.Interop;


namespace teldavik
{
    /// <summary>
    /// Interaction logic for AWMainWindow.xaml
    /// </summary>
    public partial class AWMainWindow : UserControl, IDockablePaneProvider
    {
        //AW main User Control
        private static AWMainWindow m_instance = null;

        //store the global dockable pane for later use
        private static DockablePane rpane = null;

        /// <summary>
        /// Set by every GetWindowHandle call, even before the instance exists, and used by
        /// ReleaseAW and ClaimAW to reparent the transfer window back to Revit.
        /// </summary>
        private static IntPtr ribbonH = IntPtr.Zero;
        /// <summary>
        /// Stays zero until SetAWHandle runs with both the instance and the transfer class present.
        /// </summary>
        private static IntPtr awH = IntPtr.Zero;

        //AW window integrated to Revit Window
        //store revit window object
        private static LayoutDocumentPaneGroup document_docker = null;  //the main window(AW 窗口) holder pane group for main window
        /// <summary>
        /// The first document pane found inside document_docker. A null value also tells Initialize
        /// that no tab has been built yet.
        /// </summary>
        private static LayoutDocumentPane document_holder = null;               //the main window(AW 窗口) holder pane for main window
        /// <summary>
        /// The tab that shows this control. ReleaseAW does not null it, and ClaimAW clears it
        /// before it rebuilds.
        /// </summary>
        private static LayoutDocument document = null;                          //the main window(AW 窗口) document              
        /// <summary>
        /// The layout content whose ContentId matches the registered pane guid. It is searched for
        /// only once and kept for every later claim.
        /// </summary>
        private static LayoutContent _autoHideInnerContent;
        /// <summary>
        /// An empty anchorable that takes the original content's place in the layout while the
        /// control lives in the tab.
        /// </summary>
        private static LayoutAnchorable _autoHideHost;
        /// <summary>
        /// Where the original content sat, so that ReleaseAW can put it back.
        /// </summary>
        private static ILayoutContainer parentContainer;

        /// <summary>
        /// True while the tab is open in the holder. ReleaseAW leaves it unchanged, so ClaimAW can
        /// tell whether to reopen the tab.
        /// </summary>
        private static bool ready_use = false;
        /// <summary>
        /// True from a successful Initialize or ClaimAW until ReleaseAW.
        /// </summary>
        private static bool is_available = false;
        /// <summary>
        /// Lets SetupDockablePane fill the provider data only once.
        /// </summary>
        private static bool is_pane_setup = false;
        /// <summary>
        /// Set only around the MoveToOtherDocument call, so collection-changed events raised during
        /// that call are ignored.
        /// </summary>
        private static bool isUpdatingFromRevit = false;

        #region Main Window

        //private constructor
        //we don't want an instance I use the static one
        private AWMainWindow()
        {
            //make sure the current instance is null
            if (m_instance != null)
            {
                // The constructor is private, and Create checks m_instance before calling it, so
                // this is a second guard against a second instance.
                throw new InvalidOperationException("Instance already exist!");
            }

            // Assigned before InitializeComponent, so the static reference is set even if
            // component loading throws.
            m_instance = this;

            this.InitializeComponent();

            //used to do update when we resize
            this.SizeChanged += new SizeChangedEventHandler(this.AWMainWindow_SizeChanged);
        }

        /// <summary>
        /// Create Revit UIPane and Setup Data
        /// </summary>
        /// <param name="application">Revit UI Application</param>
        /// <returns></returns>
        public static bool Create(UIControlledApplication application)
        {
            // Returns false without doing anything for a null application or when the instance
            // already exists.
            if (application == null || m_instance != null)
            {
                return false;
            }

            //create the dockable pane
            DockablePaneProviderData showPanelData = null;
            try
            {
                // The constructor also sets m_instance, so it stays set even if registration later
                // throws.
                AWMainWindow win = new AWMainWindow();

                //Register a new dockable panel with Revit
                application.RegisterDockablePane(Aw_Application._aw_main_window_guid, "AirWalker",
                    win);

                //get pane's data
                showPanelData = new DockablePaneProviderData();

                //setup data with window
                win.SetupDockablePane(showPanelData);

                return true;
            }
            catch (Exception ex)
            {
                // Any failure during construction or registration ends up here as false.
                return false;
            }
        }

        /// <summary>
        /// Implement IDockablePaneProvider
        /// </summary>
        /// <param name="data"></param>
        public void SetupDockablePane(DockablePaneProviderData data)
        {
            // Revit calls this provider method after registration, and Create also calls it with
            // its own data object. Whichever call comes first does the setup, and later calls
            // return at once.
            if (is_pane_setup)
            {
                return;
            }

            is_pane_setup = true;

            // The pane starts floating and hidden. Its content is moved into the document area
            // later by Initialize.
            data.FrameworkElement = this;
            data.InitialState = new DockablePaneState();
            data.InitialState.DockPosition = DockPosition.Floating;
            data.VisibleByDefault = false;
        }

        public static bool HasInstance()
        {
            // The instance alone is not enough; the control must also be claimed.
            return (m_instance != null && is_available);
        }

        public static bool HasFocus()
        {
            if (m_instance == null || document == null)
            {
                // When no tab exists, the transfer class decides whether the control has focus.
                if(Aw_Application.AW_transfer_class != null)
                {
                    return Aw_Application.AW_transfer_class.HasFocus();
                }
                else
                {
                    return false;
                }
            }

            //check if the element has focus
            return document.IsActive;
        }

        public static void SetFocus()
        {
            // A closed or hidden tab has nothing to activate.
            if (document == null || !document.IsVisible)
            {
                //nothing to do
                return;
            }

            //activate aw window and make it to front
            document.IsActive = true;
            document.IsSelected = true;

            //set aw window to front
            if (Aw_Application.AW_transfer_class != null)
            {
                // After the tab is selected, the transfer class brings its own window to the
                // front.
                Aw_Application.AW_transfer_class.FocusWindow();
            }
        }

        public static IntPtr GetWindowHandle(IntPtr revitWindowHandle)
        {
            ribbonH = revitWindowHandle;

            //If we have a visible instance
            if (m_instance != null)
            {
                bool tmpResize = false;
                // Initialize returns at once when a tab already exists, so repeated calls are
                // cheap. The resize flag is ignored here.
                Initialize(ref tmpResize);

                if (document == null)
                {
                    // When Initialize could not build a tab (no MDI child or no docking manager),
                    // the caller gets the Revit handle back unchanged.
                    return revitWindowHandle;
                }

                // The Win32 handle of the window that now hosts this control inside the document
                // tab.
                return ((HwndSource)HwndSource.FromVisual(m_instance)).Handle;
            }

            return revitWindowHandle;
        }

        public static IntPtr GetRevitHandle()
        {
            return ribbonH;
        }

        public static IntPtr GetAWHandle()
        {
            return awH;
        }

        public static void SetAWHandle()
        {
            if (m_instance != null && Aw_Application.AW_transfer_class != null)
            {
                // Without both objects, awH keeps its previous value.
                awH = Aw_Application.AW_transfer_class.GetMainWindowHandle();
            }
        }

        #endregion

        #region Initialize & Finalize
        /// <summary>
        /// Builds the document tab around the registered pane's content. It returns false and does
        /// nothing when there is no instance or a tab already exists. It returns true after
        /// building the tab, and also when no MDI child or docking manager is found, in which case
        /// nothing is built. On an exception it rolls back, sets isResize to true and returns
        /// false, which ClaimAW treats as a failed claim.
        /// </summary>
        private static bool Initialize(ref bool isResize)
        {
            isResize = false;

            if (m_instance == null || document_holder != null || document != null)
            {
                return false;
            }

            try
            {
                // Revit's views live in MDI child frames, and the first frame's AvalonDock
                // DockingManager supplies the layout to change.
                UIFramework.MFCMDIChildFrameControl[] mdiChildren = WindowsHandleMethods.GetMDIChildFrameControls(WindowsHandleMethods.GetRevitMainWindow());
                if (mdiChildren.Length != 0)
                {
                    DockingManager manager = mdiChildren[0].DockingManager as DockingManager;
                    if (manager != null)
                    {
                        LayoutRoot root = WindowsHandleMethods.GetLayoutRoot(manager);

                        // Both the guid and each ContentId are lowercased, so the match ignores
                        // case.
                        string _guid4 = Aw_Application._aw_main_window_guid.Guid.ToString().ToLower();

                        //the owner content
                        if (_autoHideInnerContent == null)
                        {
                            _autoHideInnerContent = root.Descendents().OfType<LayoutContent>().Where(la => la != null && !string.IsNullOrEmpty(la.ContentId) && _guid4 == la.ContentId.ToLower()).FirstOrDefault();
                        }

                        //the document that will hold the AW content
                        document = new LayoutDocument();
                        // The tab takes over the registered pane's WPF content (this control) and
                        // its title.
                        document.Content = _autoHideInnerContent.Content;
                        document.ToolTip = _autoHideInnerContent.Title;
                        document.Title = _autoHideInnerContent.Title;

                        //will add to Document Document Group for overlay mode
                        document_docker = FindDocumentPaneGroup(root);
                        // The first document pane group in depth-first order, and the first
                        // document pane within that group.
                        document_holder = FindDocumentPane(document_docker);
                        // Index 0 makes the control the first tab of the pane.
                        document_holder.InsertChildAt(0, document);

                        // Watches for the holder pane leaving the group; see
                        // document_docker_ChildrenCollectionChanged.
                        document_docker.ChildrenCollectionChanged += AWMainWindow.document_docker_ChildrenCollectionChanged;

                        document.Closed += new EventHandler(m_instance.Document_Closed);

                        document.IsActiveChanged += new EventHandler(m_instance.Document_IsActiveChanged);

                        //if user use auto hide feature
                        if (_autoHideHost == null)
                        {
                            _autoHideHost = WindowsHandleMethods.CreateNewAnchorablePane();
                        }

                        // The original content lets go of the control, so that only the new tab
                        // holds it.
                        _autoHideInnerContent.Content = null;

                        //parent container
                        //store original information so that we can restore
                        parentContainer = _autoHideInnerContent.Parent;
                        // The empty anchorable takes the original content's slot. parentContainer
                        // is kept so ReleaseAW can swap them back.
                        parentContainer.ReplaceChild(_autoHideInnerContent, _autoHideHost);

                        BitmapImage img = new BitmapImage();
                        img.BeginInit();
                        // The tab icon is loaded from the imgs folder beside the assembly.
                        img.UriSource = AddSolarMap.Rbw(AssemblyService.GetAssemblyPath() + @"\imgs\hiden.png");
                        img.EndInit();
                        document.IconSource = img;

                        document.IsSelected = true;
                        ready_use = true;
                        is_available = true;

                        // The control is sized to the holder pane's current actual size.
                        m_instance.Width = ((ILayoutPositionableElementWithActualSize)document_holder).ActualWidth;
                        m_instance.Height = ((ILayoutPositionableElementWithActualSize)document_holder).ActualHeight;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                //if there is an error, recover
                if (document_holder != null && document != null)
                {
                    // Removes a tab that was already inserted. The nulled fields let a later
                    // Initialize start over.
                    document_holder.RemoveChild(document);
                }

                document_holder = null;
                document = null;
                ready_use = false;
                is_available = false;

                // Tells ClaimAW that the claim failed.
                isResize = true;
                return false;
            }
        }

        /// <summary>
        /// Reacts when the original document pane group changes.
        /// </summary>
        private static void document_docker_ChildrenCollectionChanged(object sender, EventArgs e)
        {
            if (isUpdatingFromRevit)
            {
                return;
            }

            // Changes are ignored while the tab is selected.
            if (document != null && document.IsSelected)
            {
                return;
            }

            LayoutDocumentPaneGroup group = sender as LayoutDocumentPaneGroup;
            // Only events from the group chosen in Initialize count.
            if (group == null || group != document_docker)
            {
                //not the right sender
                return;
            }

            //the holder pane was removed from the group
            if (!document_docker.Children.Contains(document_holder))
            {
                // Looks up the first group in the current layout again. The move happens only when
                // that group contains a document pane.
                LayoutDocumentPaneGroup parentGroup = FindDocumentPaneGroup();
                if (parentGroup != null && FindDocumentPane(parentGroup) != null)
                {
                    isUpdatingFromRevit = true;

                    MoveToOtherDocument();

                    if (Aw_Application.InitTransferClass())
                    {
                        // The handler is removed only when InitTransferClass returns true;
                        // otherwise it stays subscribed for later changes.
                        group.ChildrenCollectionChanged -= AWMainWindow.document_docker_ChildrenCollectionChanged;
                        Trace.WriteLine("AW document pane group changed", string.Empty);
                    }

                    isUpdatingFromRevit = false;
                }
            }
        }

        private static LayoutDocumentPaneGroup FindDocumentPaneGroup()
        {
            // Fetches the docking manager from Revit on every call instead of using stored state.
            // It returns null when there is no MDI child or manager.
            UIFramework.MFCMDIChildFrameControl[] mdiChildren = WindowsHandleMethods.GetMDIChildFrameControls(WindowsHandleMethods.GetRevitMainWindow());
            if (mdiChildren.Length != 0)
            {
                DockingManager dockingManager = mdiChildren[0].DockingManager as DockingManager;
                if (dockingManager != null)
                {
                    return FindDocumentPaneGroup(WindowsHandleMethods.GetLayoutRoot(dockingManager));
                }
            }
            return null;
        }

        /// <summary>
        /// Depth-first search that returns the first document pane group found. Each child is
        /// tested before the search goes down into it, and an empty container gives null.
        /// </summary>
        private static LayoutDocumentPaneGroup FindDocumentPaneGroup(ILayoutContainer container)
        {
            if (container.ChildrenCount > 0)
            {
                using (IEnumerator<ILayoutElement> enumerator = container.Children.GetEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        ILayoutElement item = enumerator.Current;
                        if (item is LayoutDocumentPaneGroup)
                        {
                            return item as LayoutDocumentPaneGroup;
                        }
                        if (item is ILayoutContainer)
                        {
                            LayoutDocumentPaneGroup group = FindDocumentPaneGroup(item as ILayoutContainer);
                            if (group != null)
                            {
                                return group;
                            }
                        }
                    }
                }
            }
            return null;
        }

        /// <summary>
        /// The same depth-first search, for the first document pane. Given a group, it returns the
        /// first pane in the group or nested inside it.
        /// </summary>
        private static LayoutDocumentPane FindDocumentPane(ILayoutContainer container)
        {
            if (container.ChildrenCount > 0)
            {
                using (IEnumerator<ILayoutElement> enumerator = container.Children.GetEnumerator())
                {
                    while (enumerator.MoveNext())
                    {
                        ILayoutElement item = enumerator.Current;
                        if (item is LayoutDocumentPane)
                        {
                            return item as LayoutDocumentPane;
                        }
                        if (item is ILayoutContainer)
                        {
                            LayoutDocumentPane pane = FindDocumentPane(item as ILayoutContainer);
                            if (pane != null)
                            {
                                return pane;
                            }
                        }
                    }
                }
            }
            return null;
        }

        ////finalizer
        public static bool ReleaseAW()
        {
            // ResetState always runs, even when nothing is released below.
            Aw_Application.ResetState();

            //check the availability
            if (!is_available || m_instance == null || document_holder == null || document == null)
            {
                // Returns false when the control is not claimed or has no tab.
                return false;
            }

            // The steps below run in order: restore the original layout slot, reparent the
            // transfer window to the stored Revit handle, clear the toggle, then hand the control
            // back to the original content.
            is_available = false;

            //restore the original pane
            parentContainer.ReplaceChild(_autoHideHost, _autoHideInnerContent);

            if (Aw_Application.AW_transfer_class != null)
            {
                Aw_Application.AW_transfer_class.ReparentWindow(ribbonH);
                Aw_Application.AW_transfer_class.RestoreMouse();
                Aw_Application.AW_transfer_class.ResizeMainWindow();
            }

            Aw_Application._show_hide_AW_view.IsChecked = false;

            //give the content back to the original pane
            _autoHideInnerContent.Content = document.Content;

            // Detached before Close, so closing here does not run Document_Closed. A new delegate
            // for the same instance and method equals the one added, so removal works.
            document.Closed -= new EventHandler(m_instance.Document_Closed);

            // The tab gives up the control that was just handed back to the original content.
            document.Content = null;

            if (ready_use)
            {
                // Closed only if it is open. The tab is then removed from the holder in either
                // case.
                document.Close();
            }

            document_holder.RemoveChild(document);

            return true;
        }

        public static bool ClaimAW()
        {
            //if was claimed, do nothing
            if (is_available || m_instance == null || document_holder == null)
            {
                // Requires an unclaimed instance whose earlier Initialize set document_holder,
                // which ReleaseAW leaves in place.
                return false;
            }

            is_available = true;

            //reset document holder & document
            document_holder = null;
            // Clearing both fields lets Initialize get past its early return and build a new tab.
            document = null;

            //already has visible content was opened
            bool wasVisible = ready_use;

            bool isResize = false;
            Initialize(ref isResize);

            // Only the exception path in Initialize sets isResize.
            if (isResize)
            {
                //failed to claimed
                HideAWWindow();

                return false;
            }

            // GetWindowHandle finds the tab already built and returns the handle of the window
            // hosting the control.
            Aw_Application.AW_transfer_class.ReparentWindow(GetWindowHandle(ribbonH));

            //start conversation
            Aw_Application.InitConnection();

            // If the tab was open before the release, it stays open and the toggle is checked.
            // Otherwise the tab that Initialize just opened is closed again.
            if (wasVisible)
            {
                Aw_Application._show_hide_AW_view.IsChecked = true;

                if (Aw_Application.AW_transfer_class != null)
                {
                    if (Aw_Application._aw_view_visible)
                    {
                        Aw_Application.HideView();
                    }
                }
            }
            else
            {
                HideAWWindow();
            }

            //aw window was claimed
            return true;
        }

        #endregion

        /// <summary>
        /// Does nothing when the tab is already open or was never built. Otherwise it puts the
        /// closed tab back at index 0.
        /// </summary>
        private static void BringUpAWWindow()
        {
            if (ready_use || document == null)
            {
                return;
            }

            document_holder.InsertChildAt(0, document);

            // The size is pushed to the transfer class before the connection starts.
            RefreshSize();
            Aw_Application.InitConnection();

            ready_use = true;
            Aw_Application._show_hide_AW_view.IsChecked = true;

            if (Aw_Application.AW_transfer_class != null)
            {
                Aw_Application.HideView();
                // Called with false while the tab is open, with true from Document_Closed, and
                // with the negation of IsActive on activation changes.
                Aw_Application.AW_transfer_class.AirWalker_DoSnipping(false);
            }
        }

        private static void HideAWWindow()
        {
            if (!ready_use || document == null)
            {
                return;
            }

            // Document_Closed, raised by Close, resets ready_use and the toggle; this method
            // changes no flags itself.
            document.Close();
        }

        public static void Rise()
        {
            if (!ready_use || document == null)
            {
                return;
            }

            // Selects the tab only when it is open.
            document.IsSelected = true;
        }

        private void Document_Closed(object sender, EventArgs e)
        {
            // Runs for every close, whether the user closes the tab or HideAWWindow does.
            // ReleaseAW detaches this handler first.
            ready_use = false;

            Aw_Application._show_hide_AW_view.IsChecked = false;
            if (Aw_Application.AW_transfer_class != null)
            {
                Aw_Application.AW_transfer_class.RestoreMouse();
                Aw_Application.AW_transfer_class.AirWalker_DoSnipping(true);
            }
        }

        private void Document_IsActiveChanged(object sender, EventArgs e)
        {
            if (ready_use)
            {
                if (Aw_Application.AW_transfer_class != null)
                {
                    // Example: when the tab becomes active, IsActive is true and false is passed.
                    Aw_Application.AW_transfer_class.AirWalker_DoSnipping(!document.IsActive);
                }
            }
        }

        #region Refresh Title
        public static void RefreshTitle()
        {
            if (Aw_Application.AW_transfer_class == null || document == null)
            {
                return;
            }

            string strTitle = "";
            Aw_Application.AW_transfer_class.GetTitle(ref strTitle);

            // An empty result keeps the current title.
            if (!string.IsNullOrEmpty(strTitle))
            {
                document.Title = strTitle;
            }
        }
        #endregion

        #region TaskPane Methods

        public static void ToggleDisplay()
        {
            // ResetState runs before the checks, even when there is no tab.
            Aw_Application.ResetState();

            if (m_instance == null || document == null)
            {
                return;
            }

            if (ready_use)
            {
                HideAWWindow();
            }
            else
            {
                BringUpAWWindow();
            }
        }

        /// <summary>
        /// Returns true only when the requested state differed and a show or hide was started. For
        /// example, with ready_use true and status true, it does nothing and returns false.
        /// </summary>
        public static bool SetVisible(bool status)
        {
            Aw_Application.ResetState();

            //state filter
            if (document != null)
            {
                if (ready_use != status)
                {
                    //now set
                    if (status)
                    {
                        BringUpAWWindow();
                    }
                    else
                    {
                        HideAWWindow();
                    }

                    return true;
                }
            }
            return false;
        }

        /// <summary>
        /// Hides the Revit dockable pane for the registered guid. The pane is looked up through the
        /// current UIDocument's application, or failing that the current document's application,
        /// and cached in rpane. If the lookup throws, nothing is hidden.
        /// </summary>
        public static void HideStartPane()
        {
            //whether is call from opendoc event, we try to get a Pane handle from uiapp
            if (rpane == null)
            {
                try
                {
                    if (Aw_Application._current_uidoc != null)
                    {
                        rpane = Aw_Application._current_uidoc.Application.GetDockablePane(Aw_Application._aw_main_window_guid);
                    }
                    else if (Aw_Application._current_document != null)
                    {
                        rpane = new UIApplication(Aw_Application._current_document.Application).
                            GetDockablePane(Aw_Application._aw_main_window_guid);
                    }
                }
                catch (Exception ex)
                {
                    return;
                }
            }

            if (_autoHideInnerContent != null)
            {
                // Also deselects the original layout content.
                _autoHideInnerContent.IsSelected = false;
            }

            if (rpane != null)
            {
                if (rpane.IsShown() == true)
                {
                    rpane.Hide();
                }
            }
        }

        #endregion

        #region Configuration System

        /// <summary>
        /// This method is used to resize aw window to make it can fit with current map window size.
        /// </summary>
        public static void RefreshSize()
        {
            if (m_instance != null)
            {
                // Reuses the size handler, which ignores its arguments.
                m_instance.AWMainWindow_SizeChanged(null, null);
            }
        }

        private void AWMainWindow_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Sizes are forwarded only while a tab exists.
            if (document != null)
            {
                UpdateSizeFromRevit(this, this.ActualWidth, this.ActualHeight);
            }
        }

        private static void UpdateSizeFromRevit(Visual revitControl, double actualWidth, double actualHeight)
        {
            if (Aw_Application.AW_transfer_class != null)
            {
                // Zero or negative sizes, such as those of a collapsed control, are not forwarded.
                if (actualWidth > 0 && actualHeight > 0)
                {
                    int iWidth, iHegith;
                    GetPixelWH(revitControl, actualWidth, actualHeight, out iWidth, out iHegith);

                    Aw_Application.AW_transfer_class.ResizeWindow(iWidth, iHegith);
                }
            }
        }

        /// <summary>
        /// Converts WPF device-independent units to device pixels with the TransformToDevice
        /// matrix. At 144 DPI, M11 and M22 are 1.5, so 800 by 600 becomes 1200 by 900. The int cast
        /// truncates, so 1200.9 becomes 1200.
        /// </summary>
        private static void GetPixelWH(Visual visual, double wPx, double hPx, out int Width, out int Height)
        {
            Matrix matrix;
            PresentationSource source = PresentationSource.FromVisual(visual);
            if (source != null)
            {
                matrix = source.CompositionTarget.TransformToDevice;
            }
            else
            {
                // A visual not yet connected to a window has no source, so a temporary HwndSource
                // supplies the matrix and is disposed straight afterwards.
                using (HwndSource src = new HwndSource(new HwndSourceParameters()))
                {
                    matrix = src.CompositionTarget.TransformToDevice;
                }
            }
            Width = (int)(matrix.M11 * wPx);
            Height = (int)(matrix.M22 * hPx);
        }

        #endregion
    }
}
