/*
 * Builds a Windows Forms dialog with two tiers of progress. The top tier is an overall bar with
 * step-name, percent and elapsed labels. The lower tier holds per-step controls stored in fields
 * set here but declared on aw_progress_bar. A stopwatch plus a settable offset gives the elapsed
 * time. past_progress keeps the last whole-second count shown, so the elapsed labels are rewritten
 * only when that second changes. start_step, increment_step, finish_step and update_message
 * refresh these labels and pass the work on to further calls. A static field keeps one saved time
 * shared by every instance.
 */
using System.Diagnostics;
using System.IO;
using System.Windows.Forms;
using ContentAlignment = System.Drawing.ContentAlignment;
using Point = System.Drawing.Point;
using Size = System.Drawing.Size;
namespace teldavik
{
    public partial class aw_global_progress_bar : aw_progress_bar
    {
        private ProgressBar overall_progress;
        private Label step_name_label;
        private Label percent_label;
        private Label elapsed_label;
        /// <summary>
        /// Last whole-second count written to elapsed_label; 0 until the first refresh.
        /// </summary>
        private long past_progress;
        private Stopwatch stopwatch = SelfHolder225.j();
        private long PreviousTime;
        /// <summary>
        /// Static, so SaveTime on any instance overwrites the value read by GetLastSavedTime; it is
        /// 0 until the first save.
        /// </summary>
        private static long LastSavedTime;

        public aw_global_progress_bar()
        {
            PreviousTime = 0L;
            past_progress = 0L;
        }

        /// <summary>
        /// Places the overall controls in rows at y 10 to 60 and the per-step controls at y 100 to
        /// 145, with the icon below at y 180, inside a 580 by 260 window.
        /// </summary>
        protected override void init_layout()
        {
            step_name_label = LabelFactory.j();
            ControlLocator.j(step_name_label, new Point(10, 10));
            ControlSizer.j(step_name_label, new Size(440, 20));

            overall_progress = SelfHolder226.j();
            SelfHolder227.j(overall_progress, 0);
            SelfHolder228.j(overall_progress, true);
            SelfHolder230.j(overall_progress, 0);
            SelfHolder231.j(overall_progress, 1);
            ControlLocator.j(overall_progress, new Point(10, 30));
            ControlSizer.j(overall_progress, new Size(440, 20));

            percent_label = LabelFactory.j();
            ControlLocator.j(percent_label, new Point(450, 33));
            ControlSizer.j(percent_label, new Size(110, 20));
            aos.j(percent_label, ContentAlignment.MiddleCenter);

            elapsed_label = LabelFactory.j();
            ControlLocator.j(elapsed_label, new Point(10, 60));
            ControlSizer.j(elapsed_label, new Size(440, 20));

            ControlAdder.j(ControlsAccessor.j(this), step_name_label);
            ControlAdder.j(ControlsAccessor.j(this), overall_progress);
            ControlAdder.j(ControlsAccessor.j(this), percent_label);
            ControlAdder.j(ControlsAccessor.j(this), elapsed_label);

            // These four fields are not declared here; they are the per-step controls inherited
            // from aw_progress_bar, assigned here.
            _step_description = LabelFactory.j();
            ControlLocator.j(_step_description, new Point(10, 100));
            ControlSizer.j(_step_description, new Size(540, 20));

            _progress_bar = SelfHolder226.j();
            SelfHolder227.j(_progress_bar, 0);
            SelfHolder228.j(_progress_bar, true);
            SelfHolder230.j(_progress_bar, 1);
            SelfHolder231.j(_progress_bar, 1);
            ControlLocator.j(_progress_bar, new Point(10, 120));
            ControlSizer.j(_progress_bar, new Size(440, 20));

            _element_count = LabelFactory.j();
            ControlLocator.j(_element_count, new Point(465, 123));
            ControlSizer.j(_element_count, new Size(90, 20));
            aos.j(_element_count, ContentAlignment.MiddleCenter);

            _elapsed_time = LabelFactory.j();
            ControlLocator.j(_elapsed_time, new Point(10, 145));
            ControlSizer.j(_elapsed_time, new Size(440, 20));

            PictureBox icon = lr.j();
            Stream icon_stream = ImageLoader.j(ImageLoaderSource.j(), StringLookup.Lookup("", 61905));
            km.j(icon, kl.j(icon_stream));
            SelfHolder232.j(icon, PictureBoxSizeMode.AutoSize);
            ControlLocator.j(icon, new Point(0, 180));

            ControlAdder.j(ControlsAccessor.j(this), _step_description);
            ControlAdder.j(ControlsAccessor.j(this), _progress_bar);
            ControlAdder.j(ControlsAccessor.j(this), _element_count);
            ControlAdder.j(ControlsAccessor.j(this), _elapsed_time);
            ControlAdder.j(ControlsAccessor.j(this), icon);
            TextSetter.j(this, SelfHolder233.j());

            global::mz.j(this, true);
            SelfHolder234.j(this, new Size(580, 260));
            SelfHolder235.j(this);
        }


        /// <summary>
        /// Returns this, so the call can be chained after construction.
        /// </summary>
        public aw_global_progress_bar set_title(string title)
        {
            TextSetter.j(this,
        title);
            return this;
        }


        public override void start_step(string step_name, int num_steps)
        {
            // With a and b the two readings from overall_progress, this is (a - 1) / (b - 1) *
            // 100; for a = 3 and b = 5 it gives 50.
            float percent = (SelfHolder236.j(overall_progress) - 1) * 100f / ((SelfHolder237.j(overall_progress) - 1) * 100f) * 100f;
            TextSetter.j(percent_label, SelfHolder175.j(SelfHolder238.j(ref percent, StringLookup.Lookup("", 60273)), StringLookup.Lookup("", 59463)));
            SelfHolder239.j(percent_label);
            SelfHolder240.j(this, step_name, num_steps);
            SelfHolder241.j(this);
            // The same call resume_progress uses starts the stopwatch here, but only if the check
            // reports it is not already running. Later steps therefore do not restart the timing.
            if (!SelfHolder242.j(stopwatch))
            {
                TextSetter.j(step_name_label, SelfHolder243.j());
                SelfHolder239.j(step_name_label);
                SelfHolder244.j(stopwatch);
            }
        }

        public override void increment_step()
        {
            SelfHolder245.j(this);
            SelfHolder239.j(overall_progress);
            // Integer division drops the milliseconds, so 2999 and 2001 both give 2, and the
            // return below skips work until the next whole second.
            long seconds = SelfHolder246.j(this) / 1000L;
            if (seconds == past_progress)
                return;
            past_progress = seconds;
            TextSetter.j(elapsed_label, SelfRefHolder478.j(new string[5]
            {
                SelfHolder247.j(),
                StringLookup.Lookup("", 61194),
                SelfHolder248.j(ref seconds),
                StringLookup.Lookup("", 62915),
                SelfHolder249.j()
            }));
            SelfHolder239.j(elapsed_label);
            SelfHolder239.j(this);
            SelfHolder250.j(this);
        }

        /// <summary>
        /// Unlike increment_step, this has no once-per-second guard, so the percent and elapsed
        /// labels are always rewritten when a step ends.
        /// </summary>
        public override void finish_step()
        {
            SelfHolder251.j(overall_progress);
            SelfHolder239.j(overall_progress);
            SelfHolder252.j(this);
            long seconds = SelfHolder246.j(this) / 1000L;
            float percent = (SelfHolder236.j(overall_progress) - 1) * 100f / ((SelfHolder237.j(overall_progress) - 1) * 100f) * 100f;
            TextSetter.j(percent_label, SelfHolder175.j(SelfHolder238.j(ref percent, StringLookup.Lookup("", 59594)), StringLookup.Lookup("", 61309)));
            SelfHolder239.j(percent_label);
            TextSetter.j(elapsed_label, SelfRefHolder478.j(new string[5]
            {
                SelfHolder247.j(),
                StringLookup.Lookup("", 58358),
                SelfHolder248.j(ref seconds),
                StringLookup.Lookup("", 57743),
                SelfHolder249.j()
            }));
            SelfHolder239.j(elapsed_label);
            SelfHolder239.j(this);
            SelfHolder250.j(this);
        }

        public override void update_message(string message)
        {
            long seconds = SelfHolder246.j(this) / 1000L;
            // Only the elapsed label is throttled; the message is passed on at every call.
            if (seconds != past_progress)
            {
                past_progress = seconds;
                TextSetter.j(elapsed_label, SelfRefHolder478.j(new string[5]
                {
                    SelfHolder247.j(),
                    StringLookup.Lookup("", 61447),
                    SelfHolder248.j(ref seconds),
                    StringLookup.Lookup("", 62406),
                    SelfHolder249.j()
                }));
                SelfHolder239.j(elapsed_label);
            }
            SelfHolder253.j(this, message);
        }

        public void set_steps(int num_steps)
        {
            // Counts below 1 are raised to 1, and the bar gets num_steps + 1, so the value passed
            // is at least 2.
            if (num_steps < 1) num_steps = 1;
            SelfHolder254.j(overall_progress, num_steps + 1);
            SelfHolder251.j(overall_progress);
        }

        /// <summary>
        /// Both pause and resume check the stopwatch state first, so repeated calls do nothing.
        /// </summary>
        public void pause_progress()
        {
            if (SelfHolder242.j(stopwatch))
            {
                SelfHolder255.j(stopwatch);
                SelfHolder239.j(this);
            }
        }

    
        public void resume_progress()
        {
            if (!SelfHolder242.j(stopwatch))
            {
                SelfHolder244.j(stopwatch);
                SelfHolder239.j(this);
            }
        }

        public void SaveTime()
        {
            LastSavedTime = SelfHolder246.j(this);
        }


        public static long GetLastSavedTime()
        {
            return LastSavedTime;
        }


        /// <summary>
        /// The total is the stored offset plus the stopwatch reading; setting it replaces only the
        /// offset and leaves the stopwatch as it is.
        /// </summary>
        public long ElapsedTime
        {
            get
            {
                return PreviousTime + SelfHolder257.j(stopwatch);
            }
            set => PreviousTime = value;
        }
    }
}
