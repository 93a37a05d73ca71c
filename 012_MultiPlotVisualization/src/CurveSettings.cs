/*
 * Holds one curve's display settings: id, display name, colour, tick style and chart number. Each
 * setter stores its value and sets its bit in ChangedFlags only when the value really differs, so
 * a reader of the flags can tell which parts changed. The colour is kept out of XML as a Color and
 * saved through the CurveColorHtml string instead. The four ChartAssignment booleans are views
 * over the single ChartAssignment number.
 */
using System;
using System.Drawing;
using System.Xml.Serialization;
using Visual.Micro.Debugger.Extensions;

namespace MultiPlotVisualization
{
    /// <summary>
    /// Display settings of one curve (one @Plot value id), saved with the plot settings. The
    /// ChartAssignment0..3 views let the Curves grid edit the chart as four radio cells.
    /// </summary>
    [Serializable]
    public class CurveSettings : Settings
    {
        /// <summary>
        /// Each member is a distinct bit so changes combine. For example, a colour change plus a
        /// chart change gives 4 | 16 = 20.
        /// </summary>
        [Flags]
        public enum ChangedFlagValues
        {
            CurveIdChanged = 1 << 0,
            CurveDisplayNameChanged = 1 << 1,
            CurveColorChanged = 1 << 2,
            CurveLineTicksChanged = 1 << 3,
            ChartAssignmentChanged = 1 << 4,
        }

        /// <summary>
        /// Hides the base int with the same storage cast to this enum. XmlIgnore keeps the flags
        /// out of the saved settings.
        /// </summary>
        [XmlIgnore]
        public new ChangedFlagValues ChangedFlags
        {
            get { return (ChangedFlagValues)base.ChangedFlags; }
            set { base.ChangedFlags = (int)value; }
        }

        private string curveId;
        public string CurveId
        {
            get { return curveId; }
            // Assigning the current value leaves the flags untouched. This pattern is repeated in
            // every setter below.
            set { if (curveId != value) { curveId = value; ChangedFlags |= ChangedFlagValues.CurveIdChanged; } }
        }

        private string curveDisplayName;
        /// <summary>Reads as the curve id until a name is given.</summary>
        public string CurveDisplayName
        {
            // A null or empty stored name falls back to the id. So assigning "" makes the property
            // read back the curve id.
            get { return string.IsNullOrEmpty(curveDisplayName) ? curveId : curveDisplayName; }
            set { if (curveDisplayName != value) { curveDisplayName = value; ChangedFlags |= ChangedFlagValues.CurveDisplayNameChanged; } }
        }

        private Color curveColor;
        [XmlIgnore]
        public Color CurveColor
        {
            get { return curveColor; }
            set { if (curveColor != value) { curveColor = value; ChangedFlags |= ChangedFlagValues.CurveColorChanged; } }
        }

        /// <summary>The colour as XML stores it, e.g. "#800000" or "Red".</summary>
        [XmlElement("CurveColor")]
        public string CurveColorHtml
        {
            get { return ColorTranslator.ToHtml(CurveColor); }
            // An empty or missing XML value yields Color.Empty, the "no colour" case.
            set { CurveColor = string.IsNullOrEmpty(value) ? Color.Empty : ColorTranslator.FromHtml(value); }
        }

        private PlotSettings.LineTicksStyle curveLineTicks;
        public PlotSettings.LineTicksStyle CurveLineTicks
        {
            get { return curveLineTicks; }
            set { if (curveLineTicks != value) { curveLineTicks = value; ChangedFlags |= ChangedFlagValues.CurveLineTicksChanged; } }
        }

        private int chartAssignment;
        public int ChartAssignment
        {
            get { return chartAssignment; }
            set { if (chartAssignment != value) { chartAssignment = value; ChangedFlags |= ChangedFlagValues.ChartAssignmentChanged; } }
        }

        /// <summary>
        /// Assigning false does nothing, so clearing one radio cell never moves the curve; only the
        /// cell set to true does. A ChartAssignment outside 0..3 reads false in all four.
        /// </summary>
        [XmlIgnore] public bool ChartAssignment0 { get { return ChartAssignment == 0; } set { if (value) ChartAssignment = 0; } }
        [XmlIgnore] public bool ChartAssignment1 { get { return ChartAssignment == 1; } set { if (value) ChartAssignment = 1; } }
        [XmlIgnore] public bool ChartAssignment2 { get { return ChartAssignment == 2; } set { if (value) ChartAssignment = 2; } }
        [XmlIgnore] public bool ChartAssignment3 { get { return ChartAssignment == 3; } set { if (value) ChartAssignment = 3; } }
    }
}
