// Added: the base window of the add-in's progress bars (aw_global_progress_bar derives from it): a step description,
// a step progress bar, an element count and an elapsed time, laid out by init_layout.
using System.Windows.Forms;

namespace teldavik
{
    public class aw_progress_bar : Form
    {
        protected Label _step_description;
        protected ProgressBar _progress_bar;
        protected Label _element_count;
        protected Label _elapsed_time;

        public aw_progress_bar()
        {
            init_layout();
        }

        protected virtual void init_layout()
        {
            _step_description = new Label();
            _progress_bar = new ProgressBar();
            _element_count = new Label();
            _elapsed_time = new Label();
            Controls.Add(_step_description);
            Controls.Add(_progress_bar);
            Controls.Add(_element_count);
            Controls.Add(_elapsed_time);
        }

        /// <summary>
        /// Resets the bar and counter through begin_step, and shows the window only if it is
        /// hidden, so later steps reuse the open window.
        /// </summary>
        public virtual void start_step(string step_name, int num_steps)
        {
            begin_step(step_name, num_steps);
            if (!Visible) Show();
        }

        public virtual void increment_step()
        {
            step_once();
        }

        public virtual void finish_step()
        {
            end_step();
        }

        public virtual void update_message(string message)
        {
            set_message(message);
        }

        internal void begin_step(string step_name, int num_steps)
        {
            _step_description.Text = step_name;
            // Zero or negative step counts become 1, so the counter starts at "0 / 1" and the bar
            // still has a range to fill.
            _progress_bar.Maximum = num_steps < 1 ? 1 : num_steps;
            _progress_bar.Value = _progress_bar.Minimum;
            _element_count.Text = "0 / " + _progress_bar.Maximum;
        }

        internal void step_once()
        {
            // Extra increments stop at Maximum, since ProgressBar throws when Value goes above it;
            // with 5 steps, a sixth call leaves "5 / 5".
            if (_progress_bar.Value < _progress_bar.Maximum)
                _progress_bar.Value++;
            _element_count.Text = _progress_bar.Value + " / " + _progress_bar.Maximum;
        }

        internal void end_step()
        {
            // Fills the bar to full even when fewer increments arrived than were announced.
            _progress_bar.Value = _progress_bar.Maximum;
            _element_count.Text = _progress_bar.Value + " / " + _progress_bar.Maximum;
        }

        internal void set_message(string message)
        {
            // Replaces the step name set by begin_step; the next start_step puts a step name back.
            _step_description.Text = message;
        }
    }
}
