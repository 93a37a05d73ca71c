using System;
using System.Windows.Forms;

namespace Visual.Micro.ContentAPI.contributions.ui
{
    public class FilterJTextField : TextBox
    {
        private String filterHint;

        private bool showingHint;

        private String lastFilter = "";

        /// <summary>
        /// The hint text starts out as the visible Text and showingHint is true until the box gets
        /// the focus, so applyFilter treats the box as empty; leaving the box empty shows the hint
        /// again. Each change of the text applies the filter.
        /// </summary>
        public FilterJTextField(String hint)
        {
            base.Text = hint;
            this.filterHint = hint;
            showingHint = true;
            GotFocus += (sender, e) => { if (showingHint) { showingHint = false; this.Text = ""; } updateStyle(); };
            LostFocus += (sender, e) => { showingHint = this.Text == ""; updateStyle(); };
            TextChanged += (sender, e) => applyFilter();
        }

        private void applyFilter()
        {
            // While the hint shows, the filter is the empty string, never the hint itself.
            string filter = showingHint ? "" : this.Text;
            filter = filter.ToLower();

            // Filtering is skipped when the lowered text is unchanged, so repeated calls with the
            // same input cost nothing.
            if (filter.Equals(lastFilter))
                return;

            lastFilter = filter;

            // Splitting on single spaces yields empty entries for doubled spaces, and the empty
            // string gives one empty entry.
            this.onFilter(filter.Split(' '));
        }

        protected void onFilter(string[] strings)
        {
        }

        public void updateStyle()
        {
            if (showingHint)
            {
                this.Text = filterHint;
                ForeColor = System.Drawing.Color.Gray;
            }
            else
            {
                ForeColor = System.Drawing.Color.Black;
            }
        }
    }
}
