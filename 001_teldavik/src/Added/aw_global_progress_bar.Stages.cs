// Added: the progress-bar calls of the commands and of Aw_Application that the bar lacks, each mapped onto its steps
// (set_steps / update_message) or its step bar.
using System.Windows.Forms;

namespace teldavik
{
    public partial class aw_global_progress_bar
    {

        public aw_global_progress_bar SetMaximum(int steps) { set_steps(steps); return this; }
        public aw_global_progress_bar SetStageCount(int steps) { set_steps(steps); return this; }
        public aw_global_progress_bar SetSteps(int steps) { set_steps(steps); return this; }
        public aw_global_progress_bar Link(int steps) { set_steps(steps); return this; }

        public aw_global_progress_bar AddStage(string name) { update_message(name); return this; }

        public aw_global_progress_bar SetMaximumLength(int count)
        {
            _progress_bar.Maximum = count < 1 ? 1 : count;
            return this;
        }


        public aw_global_progress_bar Start(Form owner)
        {
            if (!Visible)
            {
                if (owner != null) Show(owner); else Show();
            }
            return this;
        }



        public void Reset() => _progress_bar.Value = _progress_bar.Minimum;
        public void ResetProgress() => _progress_bar.Value = _progress_bar.Minimum;
        public void ResetStages() => set_steps(1);
        public void ResetStyle() => Style = ProgressBarStyle.Blocks;
        public void SetStyle(ProgressBarStyle style) => Style = style;

        public ProgressBarStyle Style
        {
            get => _progress_bar.Style;
            set => _progress_bar.Style = value;
        }

        public int Value
        {
            get => _progress_bar.Value;
            set => _progress_bar.Value = value;
        }

        public int Minimum
        {
            get => _progress_bar.Minimum;
            set => _progress_bar.Minimum = value;
        }

        public int get_Progressbar_Value() => _progress_bar.Value;
        public int get_Progressbar_Scale() => _progress_bar.Maximum;

        public void set_Progressbar_Value(int value)
        {
            _progress_bar.Value = System.Math.Max(_progress_bar.Minimum, System.Math.Min(_progress_bar.Maximum, value));
        }

        /// <summary>The host reports its own progress (0..100).</summary>

        /// <summary>Lets the window process its pending events.</summary>
        public void aw_global_get_event() => Application.DoEvents();
    }
}
