// The add-in's start-up as the host stand-in drives it (manifest, OnStartup, a model, commands, OnShutdown).
using System;
using System.IO;
using System.Linq;
using Autodesk.Revit.DB;
using Autodesk.Revit.UI;
using teldavik;
using Xunit;

namespace Teldavik.Tests
{
    /// <summary>
    /// Each test makes its own AddinSession in a using block, so the session is disposed even when
    /// an assertion throws; the add-in's state is read back from static fields of Aw_Application.
    /// </summary>
    public class StartupTests
    {
        [Fact]
        public void Startup_builds_the_ribbon_registers_handlers_and_opening_a_model_binds_its_parameters()
        {
            // By default the session starts the add-in in its constructor and keeps the Result in
            // Started; the start: false form in the next test puts off the start until Start() is
            // called.
            using (var s = new AddinSession())
            {
                Assert.Equal(Result.Succeeded, s.Started);
                var panels = s.Host.Panels("aw");
                Assert.Equal(13, panels.Count);
                Assert.All(panels, p => Assert.NotEmpty(p.GetItems()));
                // Each listed host event must carry exactly one handler; a count of two would mean
                // the same handler is subscribed twice and runs twice for each event.
                foreach (var e in new[] { "DocumentOpened", "DocumentCreated", "DocumentChanged", "DocumentClosing", "DocumentSaving", "ViewActivated", "Idling" })
                    Assert.Equal(1, s.Host.HandlerCount(e));
                // The updater type names are sorted before the comparison, so the assertion does
                // not depend on the order in which start-up registers them.
                Assert.Equal(new[] { "MaterialUpdater", "ProjectLocationUpdater", "RoomUpdater", "SectionBoxUpdater" },
                    s.Host.Updaters.Select(u => u.GetType().Name).OrderBy(n => n));

                // Open() returns an object whose Document is the opened model; opening it is what
                // sets the location field and binds the parameters checked below.
                var doc = s.Open().Document;
                // UpdateRoomParameters: the site of the model; CreateSharedParameters: material parameters under their own GUIDs.
                Assert.Equal(48.85 * Math.PI / 180, Aw_Application._project_location_latitude, 6);
                Assert.NotNull(SharedParameterElement.Lookup(doc, new Guid("097ced7e-75a9-4fac-bc7e-a42e3de68e58")));
                Assert.NotNull(SharedParameterElement.Lookup(doc, new Guid("8a1ac49a-29b3-4a00-bd23-24ba15d87c2b")));
                Assert.Null(SharedParameterElement.Lookup(doc, Guid.Empty));
                // No dialog was recorded during start-up or while the model was opened.
                Assert.Empty(s.Host.Dialogs);
            }
        }

        [Fact]
        public void Startup_puts_its_panels_into_an_aw_tab_that_already_exists()
        {
            using (var s = new AddinSession(start: false))
            {
                // Creating the tab first checks that start-up adds its panels to a tab of that
                // name that already exists instead of failing on a second creation.
                s.Host.UIControlledApplication.CreateRibbonTab("aw");   // another add-in, or an earlier load, made it
                Assert.Equal(Result.Succeeded, s.Start());
                Assert.Equal(13, s.Host.Panels("aw").Count);
            }
        }

        [Fact]
        public void A_command_creates_the_viewer_link_whose_startup_event_reaches_the_add_in_and_no_edition_is_licensed()
        {
            using (var s = new AddinSession())
            {
                var doc = s.Open().Document;
                // Opening a model does not make the viewer link; Viewer stays null until a command
                // creates it.
                Assert.Null(s.Viewer);
                Assert.Equal(Result.Succeeded, s.Run("SetObjectMode"));
                Assert.True(s.Viewer.Initialized);
                // Making the link records the open document's path in _model_path.
                Assert.Equal(doc.PathName, Aw_Application._model_path);

                s.Viewer.Visible = false;   // VisuStartup, handled at the next idle, reads the viewer's visibility
                s.Idle();
                // _aw_view_visible takes the viewer's Visible value as it was read at that idle.
                Assert.False(Aw_Application._aw_view_visible);

                // Without a licensed edition, none of the three edition flags is set.
                Assert.False(Aw_Application._aw_premium_version || Aw_Application._aw_pro_version || Aw_Application._aw_dev_version);
                Assert.False(Aw_Application._aw_re2020_available || Aw_Application._aw_rt2012_available || Aw_Application._aw_acv_available
                             || Aw_Application._aw_acv2020_available || Aw_Application._aw_en12831_available || Aw_Application._aw_stl_available);
                // Of the module flags checked here, _aw_rtex_available is the only one expected to
                // be true without a licensed edition.
                Assert.True(Aw_Application._aw_rtex_available);
            }
        }

        [Fact]
        public void Availability_follows_the_viewer_model_and_the_editions()
        {
            // A uniquely named folder keeps repeated runs apart; the finally block deletes it with
            // everything in it.
            var dir = Path.Combine(Path.GetTempPath(), "teldavik-startup-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(Path.Combine(dir, "annex"));
            // The project's title, annex, must match the folder and file names used for the saved
            // viewer model, or that model is not found.
            var annex = Path.Combine(dir, "annex.model");
            File.Copy(AddinSession.SampleModel, annex);
            // A saved viewer model next to the project: <dir>/<title>/<title><extension>.
            File.WriteAllText(Path.Combine(dir, "annex", "annex" + StringLookup.Lookup("", 63639)), "");
            try
            {
                using (var s = new AddinSession())
                {
                    s.Open();
                    // No viewer link exists yet, so the viewer check and the saved-model check
                    // both answer false.
                    Assert.False(s.IsAvailable("AccessibilityCheck"));
                    Assert.False(s.IsAvailable("OpenModelAccessibilityCheck"));
                    // Creating the viewer link on the open model turns the viewer-bound checks
                    // true, while the checks tied to unlicensed editions stay false.
                    s.Run("SetObjectMode");
                    Assert.True(s.IsAvailable("AccessibilityCheck"));
                    Assert.True(s.IsAvailable("ApplicationLocked"));
                    Assert.True(s.IsAvailable("View3DAvailability"));
                    Assert.True(s.IsAvailable("RTExAccessibilityCheck"));
                    Assert.False(s.IsAvailable("NotStandardAccessibilityCheck"));
                    Assert.False(s.IsAvailable("RE2020AccessibilityCheck"));
                    Assert.False(s.IsAvailable("EN12831AccessibilityCheck"));

                    s.Open(annex);   // not the viewer's model, but one with a saved viewer model
                    Assert.False(s.IsAvailable("AccessibilityCheck"));
                    Assert.False(s.IsAvailable("RTExAccessibilityCheck"));
                    Assert.True(s.IsAvailable("OpenModelAccessibilityCheck"));
                    Assert.True(s.IsAvailable("ApplicationLocked"));
                }
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void Shutdown_after_use_succeeds()
        {
            using (var s = new AddinSession())
            {
                s.Open();
                s.Run("SetObjectMode");
                s.Idle();
                // Shutting down after a model, a command and an idle still succeeds and raises no
                // dialog.
                Assert.Equal(Result.Succeeded, s.Shutdown());
                Assert.Empty(s.Host.Dialogs);
            }
        }
    }
}
