/*
 * Holds the serializable plot configuration and the per-curve settings list, and records which
 * settings changed as bits in a shared flag word. Each property setter sets its own bit only when
 * the new value differs, so listeners can read ChangedFlags to see what to redraw, and
 * ResetAllPropertyChangedFlags clears this object's bits and every curve's bits. Curves are added
 * through FindOrCreateSettingsForValueAndChart, which picks an unused stock colour and subscribes
 * to the curve's PropertyChanged so curve changes are re-raised from this object. Load
 * unsubscribes every curve, reloads, drops duplicate curve ids, then resubscribes and marks each
 * curve's flags as changed.
 */
using System;
using System.Collections.Generic;
using System.Drawing;
using System.Linq;
using System.Xml.Serialization;
using Visual.Micro.Debugger.Extensions;

namespace MultiPlotVisualization
{
    [Serializable]
    public class PlotSettings : Settings
    {
        /// <summary>
        /// Typed view of the integer flag word kept by the base class; ignored by XML so changed
        /// bits are never persisted.
        /// </summary>
        [XmlIgnore]
        public ChangedFlagValues ChangedFlags
        {
            get { return (ChangedFlagValues)base.ChangedFlags; }
            set { base.ChangedFlags = (int)value; }
        }

        private string xAxisSweepTime;
        [XmlElement("XSweepTime")]
        public string XAxisSweepTime
        {
            // A null field reads as "20 sec", but the setter compares against the raw field, so
            // setting "20 sec" on a fresh object still sets XSweepChanged.
            get { return xAxisSweepTime ?? "20 sec"; }
            set
            {
                if(xAxisSweepTime == value)
                {
                    // nothing to do
                }
                else
                {
                    xAxisSweepTime = value;
                    ChangedFlags |= ChangedFlagValues.XSweepChanged;
                }
            }
        }

        private XAxisDisplayFormat xAxisTimeFormat;
        [XmlElement("XTimeFormat")]
        public XAxisDisplayFormat XAxisTimeFormat
        {
            get { return xAxisTimeFormat; }
            set
            {
                if (xAxisTimeFormat == value)
                {
                    // nothing to do
                }
                else
                {
                    xAxisTimeFormat = value;
                    ChangedFlags |= ChangedFlagValues.XFormatChanged;
                }
            }
        }

        /// <summary>
        /// Orders formats by their underlying enum integers, so Auto &lt; Seconds &lt;
        /// Minutes_Seconds &lt; Hours_Minutes_Seconds; returns 1, -1 or 0 as a Comparison delegate
        /// expects.
        /// </summary>
        public static int XAxisDisplayFormatCompare(XAxisDisplayFormat a, XAxisDisplayFormat b)
        {            
            int aI = (int)a;
            int bI = (int)b;

            if ((int)a > (int)b)
                return 1;
            else if ((int)a < (int)b)
                return -1;
            else //(aI == bI)
                return 0;

        }

        private DisplayRefreshRate refreshRate;
        [XmlElement("DisplayRefreshRate")]
        public DisplayRefreshRate RefreshRate
        {
            get {return refreshRate;}
            set
            {
                if (refreshRate == value)
                {
                    // nothing to do
                }
                else
                { 
                    refreshRate = value;
                    ChangedFlags |= ChangedFlagValues.RefreshRateChanged;
                }
            }

        }

        private ChartTypes chartType;
        [XmlElement("ChartType")]
        public ChartTypes ChartType
        {
            get { return chartType; }
            set
            {
                if (chartType == value)
                {
                    // nothing to do
                }
                else
                {
                    chartType = value;
                    ChangedFlags |= ChangedFlagValues.ChartTypeChanged;
                }
            }

        }


        private OptimizeBinaryCurveMode optimizeBinaryCurves;
        [XmlElement("OptimizeBinaryCurves")]
        public OptimizeBinaryCurveMode OptimizeBinaryCurves
        {
            get { return optimizeBinaryCurves; }
            set
            {
                if (optimizeBinaryCurves == value)
                {
                    // nothing to do
                }
                else
                {
                    optimizeBinaryCurves = value;
                    ChangedFlags |= ChangedFlagValues.OptimizeBinaryCurvesChanged;
                }
            }

        }

        private CurveDistribution curveDistributionMode;
        [XmlElement("CurveDistribution")]
        public CurveDistribution CurveDistributionMode
        {
            get { return curveDistributionMode; }
            set
            {
                if (curveDistributionMode == value)
                {
                    // nothing to do
                }
                else
                {
                    curveDistributionMode = value;
                    ChangedFlags |= ChangedFlagValues.CurveDistributionModeChanged;
                }
            }
        }

        private bool triggerEnabled;
        [XmlElement("TriggerEnabled")]
        public bool TriggerEnabled
        {
            get { return triggerEnabled; }
            set
            {
                if (triggerEnabled == value)
                {
                    // nothing to do
                }
                else
                {
                    triggerEnabled = value;
                    ChangedFlags |= ChangedFlagValues.TriggerEnabledChanged;
                }
            }

        }


        private TrigCondition triggerCondition ;
        [XmlElement("TriggerCondition")]
        public TrigCondition TriggerCondition 
        {
            get { return triggerCondition; }
            set
            {
                if (triggerCondition == value)
                {
                    // nothing to do
                }
                else
                {
                    triggerCondition = value;
                    ChangedFlags |= ChangedFlagValues.TriggerConditionChanged;
                }
            }
        }

    
        private string triggerThreshold;
        [XmlElement("TriggerThreshold")]
        public string TriggerThreshold
        {
            get { return triggerThreshold; }
            set
            {
                if (triggerThreshold == value)
                {
                    // nothing to do
                }
                else
                {
                    triggerThreshold = value;
                    // A threshold change sets the same TriggerConditionChanged bit as a condition
                    // change, so both are reported as one kind of change.
                    ChangedFlags |= ChangedFlagValues.TriggerConditionChanged;
                }
            }

        }

        private TrigMode triggerMode;
        [XmlElement("TriggerMode")]
        public TrigMode TriggerMode
        {
            get { return triggerMode; }
            set
            {
                if (triggerMode == value)
                {
                    // nothing to do
                }
                else
                {
                    triggerMode = value;
                    ChangedFlags |= ChangedFlagValues.TriggerModeChanged;
                }
            }

        }

        private LineWidth lineWidths;
        [XmlElement("LineWidths2")]
        public LineWidth LineWidths
        {
            get { return lineWidths; }
            set
            {
                if(lineWidths == value)
                {
                    // nothing to do
                }
                else
                {
                    lineWidths = value;
                    ChangedFlags |= ChangedFlagValues.LineWidthsChanged;
                }
            }
        }


        /// <summary>
        /// Public field, so it is serialized with the other settings; curves in it are matched by
        /// CurveId and ChartAssignment.
        /// </summary>
        public List<CurveSettings> CurveSettingCollection;

        /// <summary>
        /// Cache for GetXAxisSweepTime: the string last parsed and its result.
        /// </summary>
        private string xAxisSweepTimeLastString;
        private TimeSpan XAxisSweepTimeCached;

        /// <summary>
        /// HTML colour strings tried in this order when a new curve needs an automatic colour.
        /// </summary>
        [XmlIgnore]
        private readonly string[] StockColourValues = new string[]
        {
                        "#800000",	//0 dark red
                        "#008000",	
                        "#000080",	
                        "#808000",	
                        "#800080",	
                        "#008080",	
                        "#808080",	
                        "#C00000",
                        "#00C000",	
                        "#0000C0",	
                        "#C0C000",	
                        "#C000C0",	
                        "#00C0C0",	
                        "#C0C0C0",	
                        "#FF0000",	//F red
                        "#00FF00",	
                        "#0000FF",	//1 blue
                        "#FFFF00",	//E yellow
                        "#FF00FF",	
                        "#00FFFF",	
                        "#000000"   //3 black
        };

        //not saved
        [XmlIgnore]
        public List<string> ExpressionsInUse { get; private set; }
        
        /// <summary>
        /// Fields set here bypass the property setters, so no change bits are raised by
        /// construction.
        /// </summary>
        public PlotSettings()
        {
            InitializeMe();
        }


        public enum ChartTypes
        {
            LineChart,
            AreaChartOpaque,
            AreaChartSemiTransparent,
        }
        public enum LineWidth
        {
            Thin,
            Medium,
            Thick,
            Auto,
            None,
        }

        public enum TrigMode
        {
            Continuous,
            SingleShot
        }

        public enum TrigCondition
        {
            None,
            GreaterThan,
            LessThan,
            isHIGH,
            isLOW,
        }

        public enum XAxisDisplayFormat
        {
            Auto,
            Seconds,
            Minutes_Seconds,
            Hours_Minutes_Seconds,
        }

        public enum LineTicksStyle
        {
            None,
            Circle,
            Square,
            Diamond,
            Triangle,
            XCross,
            Plus,
            Star,
            VDash,
        }

        /// <summary>
        /// Every member but AsDataComesIn takes its implicit position value (0 to 6), so Rate250ms
        /// is the enum's default; AsDataComesIn is set to 100 explicitly and is the default
        /// InitializeMe assigns.
        /// </summary>
        public enum DisplayRefreshRate
        {
            Rate250ms,
            Rate50ms,
            Rate100ms,
            Rate500ms,
            Rate1000ms,
            Rate2000ms,
            Rate5000ms,
            AsDataComesIn = 100,
        }

        public enum OptimizeBinaryCurveMode
        {
            On,
            Off
        }

        public enum CurveDistribution
        {
            SingeChart,
            MultipleCharts
        }
        public override void InitializeToEmpty()
        {
            InitializeMe();
        }

        private void InitializeMe()
        {
            // Both lists are replaced, so any curve subscribed earlier is no longer reachable
            // through this object.
            CurveSettingCollection = new List<CurveSettings>();
            ExpressionsInUse = new List<string>();

            lineWidths = LineWidth.Thin;
            refreshRate = DisplayRefreshRate.AsDataComesIn;
        }

      
        //Format: "{value} {units}" "20 sec" "2 min" "1 hour"
        //Units: "s" "sec" "secs" - seconds
        //       "min" "mins" - Minutes
        //       "h" "hour" "hours" - Hours
        //Returns TimeSpan.Zero if the value string is malformed
        public TimeSpan GetXAxisSweepTime()
        {
            string currSweepString = XAxisSweepTime;

            // Uses the cache only when the current string matches the last parsed one and the
            // cached span is nonzero; a "0 sec" result is parsed again on every call.
            if ((xAxisSweepTimeLastString != null) && (currSweepString == xAxisSweepTimeLastString) && (XAxisSweepTimeCached != TimeSpan.Zero))
            {
                return XAxisSweepTimeCached;
            }
            
            try
            {
                TimeSpan ts = GetXAxisSweepTime(XAxisSweepTime ?? "0 sec");
                XAxisSweepTimeCached = ts;
                xAxisSweepTimeLastString = currSweepString;
                return ts;
            }
            catch (FormatException)
            {
                // A malformed string leaves the cache unchanged, so the previous good string and
                // span stay cached.
                return TimeSpan.Zero;
            }

        }

        //Throws FormatException
        public static TimeSpan GetXAxisSweepTime( string sweepTimeString )
        {
            // A null separator splits on any whitespace and empty entries are dropped, so "20
            // sec" gives two parts but "20sec" gives one and throws.
            string[] parts = sweepTimeString.Split((char[])null, StringSplitOptions.RemoveEmptyEntries);
            if (parts.Length == 2)
            {
                int val;
                // Accepts any integer the current culture parses, including negatives, so "-5 s"
                // gives a negative span.
                if (int.TryParse(parts[0], out val) == false)
                {
                    throw new FormatException();
                }
                // Unit matching is case-sensitive: "2 min" yields two minutes, while "2 Min" falls
                // through to the FormatException below.
                switch (parts[1].Trim() )
                {
                    case "s":
                    case "sec":
                    case "secs":
                        return new TimeSpan(0, 0, val);

                    case "min":
                    case "mins":
                        return new TimeSpan(0, val, 0);

                    case "h":
                    case "hour":
                    case "hours":
                        return new TimeSpan(val, 0, 0);
                }
            }          
            throw new FormatException("Plot Settings: malformed XAxisSweepTime value string");
        }



        private void OnCurvePropertyChanged(object sender, SettingsPropertyChangedEventArgs e)
        {
            // Forwards the curve's own flag bits with the curve as sender, so listeners use the
            // sender to tell curve flags from plot flags.
            RaisePropertyChangeEvent(sender, e.Flags);
        }


        internal bool HasChangedFlags(CurveSettings.ChangedFlagValues bitToTest)
        {
            // True if any curve has the bit set; an empty collection gives false.
            return CurveSettingCollection.Any(s => s.ChangedFlags.HasFlag(bitToTest));
        }


        public enum FindSettingMode
        {
            FindOnly,
            FindOrCreate,
        }

        public IEnumerable<CurveSettings> GetSettingsForChart(int chartIndex)
        {
            // Lazy query: it is evaluated against the collection each time it is enumerated, not
            // when this method returns.
            return CurveSettingCollection.Where(c => c.ChartAssignment == chartIndex);
        }

        public CurveSettings GetSettingsForCurve(string curveId)
        {
            // Returns the first curve with this id on any chart, or null if none matches.
            return CurveSettingCollection.FirstOrDefault(c => c.CurveId == curveId);
        }
        public IEnumerable<CurveSettings> GetSettingsForAllCharts()
        {
            return CurveSettingCollection;
        }

        public CurveSettings FindOrCreateSettingsForValueAndChart(int chartIndex, DecodedExpression expression, FindSettingMode findMode)
        {
            IEnumerable<CurveSettings> valueSettingsForChart = GetSettingsForChart(chartIndex);

            // Only curves assigned to this chart are searched, so an id already present on another
            // chart is not found and FindOrCreate adds a second entry with that id;
            // RemoveDuplicateCurveSettings keeps just the first of them on the next Load.
            foreach (CurveSettings cs in valueSettingsForChart)
            {
                if ( cs.CurveId == expression.ValueId)
                {
                    return cs;
                }
            }

            return (findMode != FindSettingMode.FindOnly) ? CreateCurveSettings(chartIndex, expression) : null;
        }

        /// <summary>
        /// Merges newItems into existingItems in place, preserving order; because Contains checks
        /// the growing list, an id repeated in newItems is added once. Returns true if anything was
        /// added.
        /// </summary>
        internal bool AddNew(List<string> existingItems, List<string> newItems)
        {
            bool anyChanges = false;

            foreach (string valueId in newItems)
            {
                if(existingItems.Contains(valueId) == false)
                {
                    existingItems.Add(valueId);
                    anyChanges = true;
                }
            }

            return anyChanges;
        }

        private CurveSettings CreateCurveSettings(int chartIndex, DecodedExpression expression)
        {
            CurveSettings newCurveSettings = new CurveSettings();
            // Called before the id, chart and colour are assigned on the new curve.
            newCurveSettings.EnablePropertyChangeEvent(false, false);

            newCurveSettings.CurveId = expression.ValueId;
            newCurveSettings.ChartAssignment = chartIndex;

            // Color.Empty on the expression means no colour was requested, which selects automatic
            // assignment.
            Color curveColor = expression.CurveColor;

            //use automatic colour assignment
            if (curveColor == Color.Empty)
            {
                //find one that isnt used
                curveColor = Color.Blue;    //default

                // Takes the first stock colour no existing curve uses; with all 21 in use, the
                // curve keeps Color.Blue. The new curve is added only after this loop, so it is
                // never compared with itself.
                foreach (string stockColour in StockColourValues)
                {
                    Color tryThisColour = System.Drawing.ColorTranslator.FromHtml(stockColour);
                    //look through all the other curves to see if already used
                    bool isUsed = false;
                    foreach (CurveSettings c in CurveSettingCollection)
                    {
                        if (c.CurveColor == tryThisColour)
                        {
                            isUsed = true; break;
                        }
                    }

                    if (!isUsed)
                    {
                        curveColor = tryThisColour; break;
                    }                
                }
            }
            newCurveSettings.CurveColor = curveColor;

            CurveSettingCollection.Add(newCurveSettings);
      
            // Subscribes the new curve and sets all of its flag bits, including chart assignment,
            // so the first change notification treats everything as new.
            SetupEvents(newCurveSettings, true);

            return newCurveSettings;
        }

        internal void ResetAllPropertyChangedFlags()
        {
            ResetPropertyChangedFlags();
            // Clears this object's bits as well as each curve's bits, so one call restarts change
            // tracking for the whole plot.
            CurveSettingCollection.ForEach(c => c.ResetPropertyChangedFlags());
        }

        private void SetupEvents( CurveSettings newCurveSettings, bool curveAssigmentChanged)
        {
            // Callers must unsubscribe before calling again for the same curve, as Load does, or
            // the handler is attached twice and each change is forwarded twice.
            newCurveSettings.PropertyChanged += OnCurvePropertyChanged;
            //we flag everything as changed - so we get invoked
            uint setFlags = 0x7FFFFFFFU; // turn on all bits except the sign bit
            if (curveAssigmentChanged == false)
            {
                 // Clears only bit 4 (value 0x10), leaving every other non-sign bit set.
                 setFlags &= 0xFFFFFFEFU; // turns on all the bits except the chart assignment bit
            }
           
            // Assigning replaces the curve's existing flags outright rather than OR-ing into them.
            newCurveSettings.ChangedFlags = (CurveSettings.ChangedFlagValues)(int)setFlags;

        }

        internal List<CurveSettings> GetCurvesInUse(bool excludeTriggerSource)
        {
            // Returns a new list, so callers can change it without touching
            // CurveSettingCollection.
            List<CurveSettings> lstSettings = new List<CurveSettings>(CurveSettingCollection.Count);

            foreach (CurveSettings cs in CurveSettingCollection)
            {
                if (ExpressionsInUse.Contains(cs.CurveId))
                {
                    // With excludeTriggerSource set, the curve with id "Trigger" is dropped, but
                    // only while TriggerEnabled is true, since IsTrigger is false otherwise.
                    if ( !excludeTriggerSource ||
                         !IsTrigger(cs.CurveId)
                       )
                    {
                        lstSettings.Add(cs);
                    }
                }
            }
            return lstSettings;
        }

        internal int curveCountForChart(int chartIndex)
        {
            // Counts by ChartAssignment alone, whether or not the curve's id is in
            // ExpressionsInUse.
            return CurveSettingCollection.Count(c => c.ChartAssignment == chartIndex);
        }

        public override void Load()
        {
            //remove all events before we mess with the list
            CurveSettingCollection.ForEach(s => s.PropertyChanged -= OnCurvePropertyChanged);

            //Make a note of the chart assignments
            List<int> oldChartAssignments = new List<int>();
            // Assignments are recorded in list order so FindCurveAssigmentChange can compare by
            // position after the reload.
            CurveSettingCollection.ForEach((cs) => oldChartAssignments.Add(cs.ChartAssignment));

            //this replaces the CurveSettingCollection w/ whats loaded
            base.Load();

            // Duplicates are removed before handlers are attached, so the dropped entries are
            // never subscribed.
            RemoveDuplicateCurveSettings();

            //look for changes
            bool curveAssignmentsChanged = FindCurveAssigmentChange(CurveSettingCollection, oldChartAssignments); 

            //attach the event handlers back to our curves
            List<CurveSettings> currentCurves = new List<CurveSettings>(CurveSettingCollection);
            // The chart-assignment result applies to every curve: one moved curve makes all of
            // them report a chart assignment change.
            currentCurves.ForEach( cs => SetupEvents(cs, curveAssignmentsChanged)  );

        }

        /// <summary>
        /// Compares position by position. Old [0, 0, 1] against new [0, 1, 1] differ at index 1 and
        /// give true; a differing count gives true without comparing.
        /// </summary>
        private bool FindCurveAssigmentChange( List<CurveSettings> curveSettings, List<int> oldChartAssignments )
        {
            //is quick check ... the count
            if ( curveSettings.Count != oldChartAssignments.Count)
            {
                return true;
            }
            //compare each chart assignment
            int i = 0; bool difference = false;
            foreach (CurveSettings cs in curveSettings)
            {
                if (cs.ChartAssignment != oldChartAssignments[i])
                {
                    difference = true; break;
                }
                i++;
            }
            return difference;
        }

        /// <summary>
        /// Keeps the first entry for each CurveId and drops later ones. Later duplicates get the id
        /// "." as a removal mark, so any entry whose own id is already "." is also removed.
        /// </summary>
        public void RemoveDuplicateCurveSettings()
        {
            HashSet<string> curveList = new HashSet<string>();

            //scan the very long list of  Curves
            bool removeAtLeastOne = false;
            foreach (CurveSettings cs in CurveSettingCollection)
            {
                //is the key already in the curves
                if (curveList.Contains(cs.CurveId))
                {
                    //mark it for removal
                    cs.CurveId = ".";
                    removeAtLeastOne = true;
                }
                else
                {
                    curveList.Add(cs.CurveId);
                } 
            }
            //remove all the ones we found to delete
            if (removeAtLeastOne)
            {
                CurveSettingCollection.RemoveAll(c => c.CurveId == ".");
            }
        }

        /// <summary>
        /// Bits 0 to 10 each stand for one setting; All equals int.MaxValue, which sets every bit
        /// but the sign bit.
        /// </summary>
        [Flags]
        public enum ChangedFlagValues
        {
            XSweepChanged = 1 << 0,
            XFormatChanged = 1 << 1,
            TriggerEnabledChanged = 1 << 2,
            TriggerConditionChanged = 1 << 3,
            TriggerModeChanged = 1 << 4,
            LineWidthsChanged = 1 << 5,
            LineTicksChanged = 1 << 6,
            RefreshRateChanged = 1 << 7,
            CurveDistributionModeChanged = 1 << 8,
            OptimizeBinaryCurvesChanged = 1 << 9,
            ChartTypeChanged = 1 << 10,
            All = int.MaxValue
        }

        //helper
        public bool IsTrigger(string valueId)
        {
            // Matches "Trigger" in any letter case using ordinal comparison; always false while
            // the trigger is disabled.
            return TriggerEnabled &&
                string.Compare("Trigger", valueId, StringComparison.OrdinalIgnoreCase) == 0;
        }
    }
}
