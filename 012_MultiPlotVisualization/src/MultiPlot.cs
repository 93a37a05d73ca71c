/*
 * Hosts up to twenty stacked chart controls inside a debugger data-visualization control and
 * routes each batch of watch-expression values into them. The debugger's init, state-change and
 * value-change events drive the flow: init reloads settings and relays out the charts, DebugStart
 * rebuilds them, and each value batch is decoded, checked against the trigger, and absorbed by the
 * charts that already own its curves. New curves then go to chart 0, or to the lowest empty chart
 * in multiple-chart mode. A shared PlotSettings object holds layout, refresh rate, trigger and
 * curve assignments, and its PropertyChanged event causes a relayout and a replay of the last
 * expression names. Two toolbar items blink through resource images on their own timers, and a
 * third timer can take over redrawing from the per-batch path.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Drawing;
using System.Globalization;
using System.Resources;
using System.Windows.Forms;


using ZedGraph;
using Visual.Micro.Debugger.Extensions;
using System.Text.RegularExpressions;
using System.Linq;

using MultiPlotVisualization.Properties;
namespace MultiPlotVisualization
{
    /// <summary>
    /// Provides Debugger visualization for reals. 
    /// </summary>
    public class MultiPlot : MicroDebugDataVisualizationControlBase
    {
        /// <summary>
        /// Shared by this control and every chart; it must exist before CreateCharts, which passes
        /// it to each chart.
        /// </summary>
        private PlotSettings plotSettings;
        /// <summary>
        /// True when the refresh-rate setting yields a numeric interval; redrawing then happens on
        /// ZedGraphTimer ticks instead of after each value batch.
        /// </summary>
        private bool drawUsingTimer;

        public const string TriggerKeyword = "Trigger";
        public const string PlotKeyword = "@Plot";

        #region MicroExtAssembInfo
        /// <summary>
        /// Lazily created placeholder, returned only while the base property is null.
        /// </summary>
        private MicroDebugDataExtensionAssemblyInfo microExtAssembInfoSurrogate;
        /// <summary>
        /// Hides the base property so callers such as LoadSettings and the settings form get a
        /// non-null info object even before the host supplies one.
        /// </summary>
        public new MicroDebugDataExtensionAssemblyInfo MicroExtAssembInfo
        {
            get
            {
                if (base.MicroExtAssembInfo == null)
                {
                    // The placeholder is built once and reused until a real value is assigned.
                    if(microExtAssembInfoSurrogate == null)
                    {
                        microExtAssembInfoSurrogate = CreateSurrogateMicroExtAssembInfo();
                    }
                    return microExtAssembInfoSurrogate;
                }

                return base.MicroExtAssembInfo;
            }
            set
            {
                base.MicroExtAssembInfo = value;

                // Dropping the placeholder once a real value arrives means a later null assignment
                // gets a fresh placeholder instead of a stale one.
                if (value != null)
                {
                    microExtAssembInfoSurrogate = null;
                }
            }
        }
        #endregion
        /// <summary>
        /// The order matters: settings before charts, chart controls before CreateCharts and
        /// layout, and the indicator timer before UpdateTriggerStateIndicator, which may start that
        /// timer.
        /// </summary>
        public MultiPlot()
        {
            InitializeComponent();


            drawUsingTimer = false;
            plotSettings = new PlotSettings();

            CreateChartControls();
            CreateCharts();
            LayoutChartControls();
            PrepareTrigIndicator();
            UpdateTriggerStateIndicator(VisualTriggerState.TrigSettingDependent);

            // Event handlers are attached only after all charts and the indicator exist.
            OnDebugStateChanged += onDebugStateChanged;
            OnDataExpressionValuesChanged += onExpressionValuesChanged;
            plotSettings.PropertyChanged += PlotSettings_PropertyChanged;
            OnDebugInit += onDebugInit;
        }

        private void onDebugInit(object sender, DebugInitEventArgs eValue)
        {
            InitOnDebugStart();
        }

        /// <summary>
        /// Clears the trigger latch so a new session waits for a fresh trigger, then reloads
        /// settings, which also relays out the charts and resets the indicator.
        /// </summary>
        public void InitOnDebugStart()
        {
            trigState = false;
            LoadSettings(); // initiates a settings reload in charts
            
        }

        // the ExpressionValuesArgs passed by VisualMicro contains values embedded in the expression
        // which is never desired.
        // Instead, we will pass one that has no embedded extra window settings.
        public string[] lastExpressionNames;


        /// <summary>
        /// Latched trigger flag: once a trigger value meets the condition it stays true until debug
        /// init, a trigger setting change, or a single-shot roll clears it.
        /// </summary>
        bool trigState;
        /// <summary>
        /// States shown by the trigger indicator; a value can also be named after a '&gt;' in an
        /// indicator resource string and parsed back by the blink timer.
        /// </summary>
        public enum VisualTriggerState
        {
            Unknown = 0,
            TrigSettingDependent,
            TrigWaiting,
            TrigTriggered,
            TrigSignalReceivedConditionMet,
            TrigSignalReceivedConditionFailed
        }

        /// <summary>
        /// Previous distinct indicator state, restored when a blink sequence ends with "&gt;prev".
        /// </summary>
        VisualTriggerState lastVisualTrigState;
        VisualTriggerState currVisualTrigState;
        Timer trigIndicatorTimer;
        /// <summary>
        /// Tick count when the blink timer was last started, used to drop ticks that arrive within
        /// 100 ms of a start.
        /// </summary>
        int lastTimerStartTickCount;
        /// <summary>
        /// Semicolon-separated indicator image names currently shown; the blink timer reads its
        /// second element.
        /// </summary>
        string trigIndicatorResourceString;
        /// <summary>
        /// Index into the split resource string, toggled between 0 and 1 while blinking.
        /// </summary>
        int trigIndicatorBlinkPhase;

        /// <summary>
        /// Pairs of image name and tooltip template, built on first use.
        /// </summary>
        Tuple<string, string>[] toolTipsForImages;
        /// <summary>
        /// Freeze button blink state: the timer, the image to restore when unfreezing, and which of
        /// the two images comes next.
        /// </summary>
        Timer freezeTimer;
        Image checkboxFreezeIdleImage;
        bool freezeIconState;

        /// <summary>
        /// The timer blinks every 500 ms but is only started when a multi-phase indicator string is
        /// shown.
        /// </summary>
        private void PrepareTrigIndicator()
        {
            
            trigIndicatorTimer = new Timer();
            trigIndicatorTimer.Interval = 500;
            trigIndicatorTimer.Tick += trigIndicatorTimer_Tick;

        }
        /// <summary>
        /// Re-raised debug state changes; each chart subscribes to it in CreateCharts.
        /// </summary>
        public event EventHandler<DebugStateChangedArgs> DebugStateChangedChanged;
        public event EventHandler<TriggerReceivedEventArgs> TrigValueReceived;
        public event EventHandler<TriggerStateEventArgs> TrigStateUpdated;
        /// <summary>
        /// Builds a placeholder info object whose RuntimeId is the marker that IsSurrogate checks,
        /// with an empty watch list and a fixed name and caption.
        /// </summary>
        private MicroDebugDataExtensionAssemblyInfo CreateSurrogateMicroExtAssembInfo()
        {
            var fake = new MicroDebugDataExtensionAssemblyInfo(null);
            fake.WatchExpressions = new System.Collections.Generic.List<string>();
            fake.RuntimeId = "QQPrivivioDebug";
            fake.Name = fake.Caption = "@Plot MultiPlotTest";
        
            return fake;
        }
        /// <summary>
        /// Compares against the same literal that CreateSurrogateMicroExtAssembInfo assigns, so
        /// only the placeholder matches.
        /// </summary>
        internal static bool IsSurrogate(MicroDebugDataExtensionAssemblyInfo assemInfo)
        {
            return assemInfo.RuntimeId == "QQPrivivioDebug";
        }


        // Gets the values that have the @Plot keyword  
        // and displays them in the plot window
        private void onExpressionValuesChanged(object sender, ExpressionValuesChangedArgs e)
        {
            SetData(e);
        }

        /// <summary>
        /// Only DebugStart causes work here; every state, handled or not, is then forwarded to the
        /// charts through DebugStateChangedChanged.
        /// </summary>
        private void onDebugStateChanged(object sender, DebugStateChangedArgs e)
        {
            switch (e.DebuggerState)
            {
                case MicroDebuggerStates.AboutToExitBreakState:
                    break;

                case MicroDebuggerStates.Paused:
                    break;
                case MicroDebuggerStates.Running:
                    break;
                case MicroDebuggerStates.DebugStart:
                    // Also occurs when debugging session changes
                    // when a sketch is uploaded. 
                    ResetData();
                    break;

            }
            if (DebugStateChangedChanged != null)
            {
                DebugStateChangedChanged(sender, e);
            }

        }

        /// <summary>
        /// Stacks the charts vertically. The number shown is the highest ChartAssignment among
        /// in-use curves plus one, capped at MaxCharts, and 1 when no curves are in use; for
        /// example, curves assigned to charts 0 and 2 give three charts, each one third of the
        /// panel height. The trigger source is excluded so it never claims a chart.
        /// </summary>
        private void LayoutChartControls()
        {
            // The array is null until CreateChartControls runs, so a resize before then does
            // nothing.
            if (charts == null) return;

            // Find number of charts currently open
            int numberCurrentlyOpen = charts.Count(c => c.Visible);

            // There's always at least one that's active
            
                    // Retrieving curves in use: do it once, it's expensive
                    List<CurveSettings> curvesInUse = plotSettings.GetCurvesInUse(excludeTriggerSource: true);

                    //  look for maximum chart assignment
                    int count = curvesInUse.Count==0?
                           1
                           :
                           Math.Min(curvesInUse.Max(c => c.ChartAssignment) + 1, MaxCharts);

                    // Top left
                    Point loc = new Point(0, 0);

                    //==================
                    // If you find that a 16-bit integer value is
                    // required in some place, don't use int16/short
                    // Instead, use System.Drawing.Size
                    // Same with Point and Bounds and Rectangle
                    //==================   

                    Size size =
                    new Size(
                        toolStripContainer1.ContentPanel.Size.Width,
                        toolStripContainer1.ContentPanel.Size.Height
                        / (count == 0 ? 1 : count));

                    
                    // The x-axis start is taken from the first visible chart only, floored at 0,
                    // so every visible chart starts from the same time origin.
                    var initialXAxisRange = 0.0;
                    foreach (var c in charts)
                    {
                        if (c.Visible)
                        {
                            initialXAxisRange = Math.Max(initialXAxisRange, c.XAxisTimeBegin);
                            break;
                        }
                    }
                    // Charts 0 to count-1 are placed top to bottom, each one moved down by the
                    // common height.
                    for (int i = 0; i < count; i++)
                    {
                        MultiPlotChart chart = charts[i];


                        chart.Location = loc;

                        chart.Size = size;

                        chart.Visible = true;

                        // Line width and chart type are reapplied on every layout, so a settings
                        // change takes effect on the next relayout.
                        chart.SetXAxisRangeFromSettings(initialXAxisRange);

                        chart.CurveLineWidth = plotSettings.LineWidths;
                        chart.CurveChartType = plotSettings.ChartType;

                        loc.Y += size.Height;

                        // Only when the number of visible charts changes is the stored pane image
                        // refreshed so the chart can be redrawn at its new size.
                        if (numberCurrentlyOpen != count)
                        {
                            // When applying new settings that involve rearrangement
                            // of the Charts, this will allow the chart to be
                            // rearranged correctly using its stored image
                            chart.RefreshStoredPaneImage();
                        }
                        

                    }
                    

                    // Hide rest
                    for (int i = count; i < MaxCharts; i++)
                    {
                        // Charts beyond the count are hidden but kept, with their curves, for
                        // later reuse.
                        charts[i].Visible = false;

                    }


        }
        /// <summary>
        /// Fixed upper bound for both the chart array and the number of charts layout can show.
        /// </summary>
        public const int MaxCharts = 20;
        private MultiPlotChart[] charts;
        /// <summary>
        /// All MaxCharts charts are created once and start hidden; they are named zg0 to zg19 and
        /// added to the content panel with zero scroll limits.
        /// </summary>
        private void CreateChartControls()
        {
            charts = new MultiPlotChart[MaxCharts];


            for (int i = 0; i < MaxCharts; i++)
            {
                charts[i] = new MultiPlotChart(i);
                MultiPlotChart chart = charts[i];
                chart.Location = new System.Drawing.Point(0, 0);
                chart.Name = $"zg{i}";
                chart.ScrollGrace = 0D;
                chart.ScrollMaxX = 0D;
                chart.ScrollMaxY = 0D;
                chart.ScrollMaxY2 = 0D;
                chart.ScrollMinX = 0D;
                chart.ScrollMinY = 0D;
                chart.ScrollMinY2 = 0D;
                chart.TabIndex = i;
                // Anchored left and right only, so width follows the panel while height and
                // position are set by LayoutChartControls.
                chart.Anchor = ((AnchorStyles.Left | AnchorStyles.Right));

                this.toolStripContainer1.ContentPanel.Controls.Add(chart);

                
                chart.Visible = false;
            }


        }

        // Create the charts for the first time
        public void CreateCharts()
        {
            // Every chart, visible or not, is given the shared settings and subscribed to the
            // forwarded debug-state event.
            foreach (MultiPlotChart chart in charts)
            {
                chart.CreateChart(plotSettings);
                DebugStateChangedChanged += chart.OnDebugStateChanged;
            }
        }

        /// <summary>
        /// Redraws the curves even if not triggered.
        /// Called by timer tick (only if timer in use)
        /// </summary>
        private void Redraw()
        {
            // While frozen, the timer-driven redraw leaves every chart untouched.
            if (!checkboxFreeze.Checked)
            {
                foreach(MultiPlotChart chart in charts)
                {
                    chart.Redraw();
                }

                

            }
            
        }


        // When sketch restarts, the plot needs to be completely
        // rebuilt.
        public void ResetData()
        {
            // Unfreezing first keeps a frozen state from carrying into the new session; clearing
            // ExpressionsInUse makes the next batch rediscover its curves through phase 2 of
            // SetData.
            FreezePlot(false);
            CreateCharts();

            // Remove block number #s and X values
            plotSettings.ExpressionsInUse.Clear();
        }

        /// <summary>
        /// Replays the last recorded expression names with an all-null value array, so curves are
        /// found or created from the current settings without adding points. Nothing happens before
        /// the first batch has been stored.
        /// </summary>
        public void RefreshCurves()
        {
            if (lastExpressionNames != null)
            {

                var lastEValues = new ExpressionValuesChangedArgs(lastExpressionNames, new string[lastExpressionNames.Count()]);

                // The surrogate flag stops SetData from overwriting lastExpressionNames and from
                // adding curve points.
                SetData(lastEValues, fromSurrogate:true);
                HandleCurvesThatHaveMoved();
                RefreshAllChartLabels();
            }

        }

        /// <summary>
        /// For each chart index, the curves whose settings assign them to that chart are removed
        /// from every other chart; a curve moved from chart 0 to chart 1 is thus dropped from chart
        /// 0.
        /// </summary>
        private void HandleCurvesThatHaveMoved()
        {
            // Remove curves that are no longer in specified Chart
            var chartId = 0;
            foreach(var targetChart in charts)
            {
               
                var curves = plotSettings.GetSettingsForChart(chartId);
                foreach (var otherChart in charts)
                {
                    if(otherChart==targetChart) continue;
                    foreach (var curve  in curves)
                    {
                        otherChart.RemoveCurve(curve.CurveId);
                    }
                }
                chartId++;
            }
        }

        /// <summary>
        /// Update chart labels (also updates visibility of curves, already implemented)
        /// </summary>
        private void RefreshAllChartLabels()
        {
            // The index is advanced for hidden charts too, so it always matches the chart's
            // position in the array.
            var chartId = 0;
            foreach (var chart in charts)
            {
                if (chart.Visible)
                {
                    var curves = plotSettings.GetSettingsForChart(chartId);
                    foreach (var curve in curves)
                    {
                                chart.RefreshAllChartLabels(curve);
                    }
                }
                chartId++;
            }
            
        }
        /// <summary>
        /// Takes in a set of expression names and values and plots them on the plot
        /// </summary>
        public void SetData(ExpressionValuesChangedArgs e, bool fromSurrogate = false)
        {
            
                // If a value is not numeric, returns a collection with just one entry, signifying
                // that there's nothing to plot.
                List<DecodedExpression> decodedExpressions =
                    ExpressionDecoder.DecodeExpressionStrings(this, e);

                // An empty decode result means nothing to plot, so nothing is stored or drawn.
                if (decodedExpressions.Count == 0)
                {
                    return;
                }

                // The trigger test gates everything below, including recording the names, so
                // batches before a trigger leave no trace.
                if (!testForTrigCondition(decodedExpressions))
                {
                    return;
                }

                // Replays pass the stored names back in, so only live batches update them.
                if (!fromSurrogate)
                {
                // store settings
                    lastExpressionNames = new string[e.ExpressionNames.Length];
                    e.ExpressionNames.CopyTo(lastExpressionNames, 0);
                }

                // Value ids already claimed by some chart, accumulated across charts in phase 1.
                List<string> alreadyMappedCurves = new List<string>();

                // Phase 1: absorb all curves already existing on the charts
                List<string> expressions = new List<string>();
            // Starts true so that phase 2 still runs if no chart claims every decoded id.
            bool shouldProcessPhase2 = true;
            // Each chart in FindOnly mode returns the expressions it already owns. For example,
            // with A, B and C decoded, chart 0 claiming A and B, and chart 1 claiming C, the loop
            // stops after chart 1 and phase 2 is skipped.
            foreach (MultiPlotChart chart in charts)
            {
                expressions = chart.SetData(this, decodedExpressions, PlotSettings.FindSettingMode.FindOnly, addCurvePoints: !fromSurrogate);
                alreadyMappedCurves.AddRange(expressions);

                plotSettings.AddNew(plotSettings.ExpressionsInUse, expressions);
                // if any extra expressions exist, we have to go through phase 2
                shouldProcessPhase2 =  decodedExpressions.Select(ex => ex.ValueId).Except(alreadyMappedCurves).Count()>0;
                if (!shouldProcessPhase2)
                { break; }
            }
            

                // Phase 2: go assign non-existent curves to new charts
            if (shouldProcessPhase2)
            {
                // Phase 2 visits every decoded expression but only acts on one that is neither the
                // trigger source nor already in ExpressionsInUse.
                foreach (DecodedExpression decoded in decodedExpressions)
                {
                    switch (decoded.ExtractResult)
                    {
                        case ExpressionDecoder.ExtractValueIdAndColorResult.OK:
                            
                            // Trigger expressions get no curve
                            if (!plotSettings.IsTrigger(decoded.ValueId))
                            {
                                
                                        // Ignore expressions we already have curves for
                                    if (!plotSettings.ExpressionsInUse.Contains(decoded.ValueId))
                                    {
                                            // Come here when a new expression is detected.
                                            // If we are in multiple curve mode, secure parent chart (lowest order chart with no curves)
                                            // If we are not in multiple curve mode, we want to
                                            // add all curves to chart zero
                                            int parentChartIndex = 0;
                                            // In multiple-chart mode the lowest chart with no
                                            // curves is picked; if charts 0 and 1 hold curves and
                                            // chart 2 is empty, chart 2 gets the new curve. If
                                            // none is empty the index stays 0.
                                            if (plotSettings.CurveDistributionMode ==
                                                PlotSettings.CurveDistribution.MultipleCharts)
                                            {
                                                // Find lowest chart that is currently empty
                                                for (int i = 0; i < charts.Count(); i++)
                                                {
                                                    if (charts[i].CurveCount == 0)
                                                    {
                                                        parentChartIndex = i;
                                                        break;
                                                    }
                                                }
                                            }
                                            // A non-null result is recorded so later batches treat
                                            // this curve as existing and do not create it again.
                                            var s = charts[parentChartIndex].SetData(this, decoded, PlotSettings.FindSettingMode.FindOrCreate, addCurvePoints: !fromSurrogate);
                                            if (s != null)
                                            {
                                                plotSettings.ExpressionsInUse.Add(s);
                                            }
                                    }
                            }
                            break;

                        case ExpressionDecoder.ExtractValueIdAndColorResult.SyntaxError:
                            // Syntax errors are always reported on chart 0, whatever the
                            // distribution mode.
                            charts[0].AddErrorText(string.Format("Syntax error in: '{0}'", decoded.PlotExpression));
                            break;
                    }
                }
            }

                // Lay out the charts again when a chart with curves is still hidden
                foreach(MultiPlotChart chart in charts)
                {
                    // A new curve may have landed on a hidden chart, so one relayout is enough to
                    // show it.
                    if (chart.CurveCount > 0 && chart.Visible == false)
                    {
                        LayoutChartControls();

                        break;
                    }
                }


                // Don't continually redraw if using a timer
                // Also don't redraw curves continuously if paused
                if (!drawUsingTimer && !checkboxFreeze.Checked)
                {
                    // Per-batch redraw is used only when no refresh timer is active and the plot
                    // is not frozen.
                    foreach (var chart in charts)
                    {
                        chart.Redraw();
                    }
                }


           
                plotSettings.ResetAllPropertyChangedFlags();


            
        }

        /// <summary>
        /// The settings file is named from the window name, falling back to "General" when the name
        /// is null, and passed through MakeSafeFilename.
        /// </summary>
        private void LoadSettings()
        {
            plotSettings.WindowName = MicroExtAssembInfo.Name;
            plotSettings.SettingsFilename = "Multiplot." + StringHelpers.MakeSafeFilename(MicroExtAssembInfo.Name ?? "General") + ".xml";

            // The persistence folder is set only for a real info object, never for the
            // placeholder.
            if( !MultiPlot.IsSurrogate(this.MicroExtAssembInfo))
            {
                plotSettings.SetPersistenceFolder(ExtensionUserSettingsFolder);
            }
            plotSettings.Load();


            // After loading, the timer, layout, toolbar button and indicator are all brought in
            // line with the loaded settings.
            SetDrawingTimer();

            LayoutChartControls();
            ShowToolstripButtonsCurveDistributionMode(plotSettings.CurveDistributionMode);
            UpdateTriggerStateIndicator(VisualTriggerState.TrigSettingDependent);

        }

        /// <summary>
        /// True when triggering is disabled or the latch is set; chartTimer_Tick redraws only then.
        /// </summary>
        private bool isTriggered
        {
            get
            {
                return trigState || !plotSettings.TriggerEnabled;
            }
        }

        /// <summary>
        /// Performs the conditional triggering per the user setup
        /// </summary>
        /// <param name="expressions"></param>
        /// <returns></returns>
        private bool testForTrigCondition(List<DecodedExpression> expressions)
        {
                // If triggering isn't enabled we're always in trigState
                if (!plotSettings.TriggerEnabled)
                {
                    // With triggering off every batch passes and the indicator shows the plain
                    // disabled image.
                    UpdateTriggerStateIndicator(VisualTriggerState.TrigSettingDependent);

                    return true;
                }

                // Check to see if we need to reset trigState
                
                if (charts[0].WillChartRoll())
                {
                    // In single-shot mode, when chart 0 is about to roll, a set latch is cleared
                    // and the indicator shows waiting, so the next sweep needs a new trigger.
                    if (plotSettings.TriggerMode ==
                        PlotSettings.TrigMode.SingleShot)
                    {
                        if (trigState)
                        {
                            UpdateTriggerStateIndicator(VisualTriggerState.TrigWaiting);
                            trigState = false;
                        }
                    }
                }

                 
                 // Every trigger-source expression in the batch is tested, and each one updates
                 // the indicator.
                 foreach( var expression in expressions)
                {
                    if (plotSettings.IsTrigger(expression.ValueId) )
                    {
                        bool prevTrigState = trigState;
                        // Listeners on TrigValueReceived get the raw value and this single test
                        // result, not the latched state.
                        bool currTrigState = TriggerConditionTest(expression.PointValue);

                        if(TrigValueReceived!=null)
                        {
                            var trigArgs = new TriggerReceivedEventArgs(expression.PointValue, currTrigState);
                            TrigValueReceived(this, trigArgs);
                        }


                        UpdateTriggerStateIndicator(currTrigState ? VisualTriggerState.TrigSignalReceivedConditionMet : VisualTriggerState.TrigSignalReceivedConditionFailed);

                        // The latch is ORed, so a later value that fails does not clear it.
                        trigState = trigState || currTrigState;

                        // On the false-to-true edge all charts restart their time origin and drop
                        // old points, so the sweep begins at the trigger.
                        if (trigState && !prevTrigState)
                        {
                            // This is a new curve entry, restart all charts from now
                            foreach( var chart in charts)
                            {
                                chart.SetChartTimeOriginToNow();
                                chart.RemoveAllCurvePoints();
                            }


                        }
                    }


                    

                }
                // A batch without a trigger expression passes only if the latch is already set.
                return trigState;

            
        }


        /// <summary>
        /// The previous state is recorded only when the state actually changes, so "&gt;prev"
        /// returns to a distinct earlier state rather than to itself.
        /// </summary>
        private void UpdateTriggerStateIndicator(VisualTriggerState newVisualTrigState = VisualTriggerState.TrigSettingDependent)
        {

            if (newVisualTrigState != currVisualTrigState)
            {
                lastVisualTrigState = currVisualTrigState;
                currVisualTrigState = newVisualTrigState;
            }

            // Default image string: with triggering enabled it is two phases, which the timer
            // alternates; disabled shows one still image.
            string s = plotSettings.TriggerEnabled ?
                        "TrigPlain_Q;TrigPlain" :
                        "TrigPlain_Disabled";

            // TrigWaiting and TrigSettingDependent keep the default string; the other states
            // replace it.
            switch (newVisualTrigState)
            {
                case VisualTriggerState.TrigTriggered:
                    s = "TrigTriggered";
                    break;
                case VisualTriggerState.TrigSignalReceivedConditionFailed:
                    s = "TrigUntriggered_Spark;>prev"; // indicate transient blink, then go back to prev state
                    break;
                case VisualTriggerState.TrigSignalReceivedConditionMet:
                    s = "TrigTriggered_Spark;>TrigTriggered"; // blink; then goto permanent triggered state
                    break;
                case VisualTriggerState.TrigWaiting:
                    // Default -- we are quiescently waiting for trigger signal, and don't want to repeat
                    // triggered activity
                    break;
            }
            // Any string with more than one phase starts the blink timer and records the start
            // time used by the 100 ms guard.
            if (s.Contains(";"))
            {
                trigIndicatorTimer.Start();
                lastTimerStartTickCount = Environment.TickCount;
                
            }
            // reset blink pattern when we start a new one
            trigIndicatorBlinkPhase = 0;
            string resourceName;
            ShowTrigIndicatorWithResource(s, out resourceName);
            // Listeners receive the new state and the name of the image actually shown.
            if(TrigStateUpdated!=null)
            {
                var trigStateArgs = new TriggerStateEventArgs( newVisualTrigState, resourceName);
                TrigStateUpdated(this, trigStateArgs);
            }
                    

        }

        /// <summary>
        /// Displays the trigger indicator with a progression of at most two images
        /// Special sequences are also possible, which require a timer.
        ///  >prev     -- goes back to previous state (when resource name starts with '>')
        /// If Timer is already running, when resource includes '>restorex', it stops
        /// and goes back to x state.
        /// </summary>
        /// <param name="resourceString">eg TrigPlain_HiRes -or- TrigPlain_HiRes;TrigPlain</param>
        /// <returns></returns>
        private string ShowTrigIndicatorWithResource(string resourceString, out string resourceName)
        {
            // Splits the string on ';', clamps the phase to 0 if out of range, shows that image
            // from the resource manager with the invariant culture and updates the tooltip. For
            // "TrigTriggered_Spark;>TrigTriggered" at phase 0 it shows TrigTriggered_Spark. It
            // returns the third element when present, otherwise null.
            resourceName = string.Empty;
            string[] resources = resourceString.Split(';');
            if (trigIndicatorBlinkPhase >= resources.Length)
            {
                trigIndicatorBlinkPhase = 0;
            }


            resourceName = resources[trigIndicatorBlinkPhase];

            System.Resources.ResourceManager rm = MultiPlotVisualization.Properties.Resources.ResourceManager;

            object myResourceImage = rm.GetObject(resourceName, System.Globalization.CultureInfo.InvariantCulture);
            TrigIndicator.Image = ((Image)(myResourceImage));

            UpdateToolTipText(resourceName);


            // Stored so the timer tick can read the second phase.
            trigIndicatorResourceString = resourceString;

            return resources.Length > 2 ? resources[2] : null;
        }

        /// <summary>
        /// Overload for callers that do not need the shown image name.
        /// </summary>
        private string ShowTrigIndicatorWithResource(string resourceString)
        {
            string resourceName;
            return ShowTrigIndicatorWithResource(resourceString, out resourceName);
        }
        private void trigIndicatorTimer_Tick(object sender, EventArgs e)
        {
            // Suppress blink faster than every 100 milliseconds
            if (Environment.TickCount - lastTimerStartTickCount < 100)
            {
                return;
            }
            string[] resources = trigIndicatorResourceString.Split(';');

            // A single-phase string has nothing to alternate with.
            if (resources.Length < 2) { return; }
            
            string resourceStringForPhase2 = resources[1];

            // If special commands, stop timer, interpret command and go into new state
            if (resourceStringForPhase2.StartsWith(">", StringComparison.InvariantCulture))
            {
                trigIndicatorTimer.Stop();

                // Restore previous state
                VisualTriggerState state;
                if (resourceStringForPhase2 == ">prev")
                {
                    state = lastVisualTrigState;
                }
                else
                {
                    state = (VisualTriggerState)Enum.Parse(typeof(VisualTriggerState),  resourceStringForPhase2.Substring(1));
                }

                UpdateTriggerStateIndicator(state);
            }
            else
            { 
                // Otherwise the phase flips between 0 and 1, so "TrigPlain_Q;TrigPlain" alternates
                // its two images on each tick.
                trigIndicatorBlinkPhase = 1 - trigIndicatorBlinkPhase;

                ShowTrigIndicatorWithResource(trigIndicatorResourceString);
            }
        }

        /// <summary>
        /// Looks up the tooltip template by exact image name and, when it contains a placeholder,
        /// fills it with the trigger condition text built from the condition and threshold
        /// settings.
        /// </summary>
        private void UpdateToolTipText(string resourceName)
        {
            if (toolTipsForImages == null)
            {
                toolTipsForImages = new[]
                {
                    new Tuple<string,string>
                    ("TrigPlain",
                        "Waiting for trigger signal" +
                            "\nTrigger condition: {0}"),

                    new Tuple<string,string>
                    ("TrigPlain_Q",
                        "Waiting for trigger signal" +
                            "\nTrigger condition: {0}"),

                    new Tuple<string,string>
                    ("TrigTriggered",
                        "Chart is triggered" +
                            "\nTrigger condition: {0}"),
                    new Tuple<string,string>
                    ("TrigTriggered_Spark",
                        "Chart is triggered" +
                            "\nTrigger condition: {0}"),
                    new Tuple<string,string>
                    ("TrigUntriggered_Spark",
                        "Trigger signal did not meet trigger condition:\n{0}"),

                    new Tuple<string,string>
                    ("TrigPlain_Disabled",
                        "Triggering is disabled,\nuse \"Settings\" to enable"),

                };
            }

            string toolTipText = (from t in toolTipsForImages
                          where t.Item1 == resourceName
                          select t.Item2).FirstOrDefault();

            if (toolTipText.Contains("{"))
            {
                toolTipText = string.Format(toolTipText,
                    SettingsTrigger.TrigConditionStringFromValues(
                        plotSettings.TriggerCondition,
                        plotSettings.TriggerThreshold));
            }

            TrigIndicator.ToolTipText = toolTipText;
        }

        /// <summary>
        /// Condition None passes any value. Otherwise the value and threshold are parsed with
        /// CurveValFromString, and an unparsable value fails every condition.
        /// </summary>
        private bool TriggerConditionTest(string expressionValue)
        {
            if (plotSettings.TriggerCondition == PlotSettings.TrigCondition.None)
            {
                return true;
            }

            double value = MultiPlotChart.CurveValFromString(expressionValue);

            double trigValue = MultiPlotChart.CurveValFromString(plotSettings.TriggerThreshold);

            bool result = false;

            // Check for bad values
            if (!Double.IsNaN(value))
            {
                switch (plotSettings.TriggerCondition)
                {
                    // Greater-than and less-than are inclusive: a value of 5 meets ">= 5"; an
                    // unparsable threshold leaves the result false.
                    case PlotSettings.TrigCondition.GreaterThan:
                        if (!Double.IsNaN(trigValue))
                        {
                            result = value >= trigValue;
                        }
                        break;

                    case PlotSettings.TrigCondition.LessThan:
                        if (!Double.IsNaN(trigValue))
                        {
                            result = value <= trigValue;
                        }
                        break;

                    // isHIGH means above 0.99999, so 1 passes; isLOW means below 0.00001, so 0 and
                    // negative values pass.
                    case PlotSettings.TrigCondition.isHIGH:
                        result = value > 1.0 - 1E-5;
                        break;

                    case PlotSettings.TrigCondition.isLOW:
                        result = value < 1E-5;
                        break;

                    default:
                        break;

                }
            }

            return result;
        }


        /// <summary>
        /// The timer redraws only in timer mode and only once triggered or with triggering off.
        /// </summary>
        private void chartTimer_Tick(object sender, EventArgs e)
        {
            // Only redraw when allowed to 
            if (drawUsingTimer && isTriggered)
            {
                Redraw();
            }
        }

        // When the window closes, shut down the timer cleanly before the form is disposed
        private void FormClosing(object sender, FormClosingEventArgs e)
        {
            // Stops the refresh timer so no further redraw ticks arrive.
            ZedGraphTimer.Stop();
        }


        /// <summary>
        /// Takes the first run of digits in the enum member's name as milliseconds; a name such as
        /// X250 gives 250. A name without digits returns false with an interval of 0, which keeps
        /// per-batch drawing.
        /// </summary>
        bool IntervalFromSetting(PlotSettings.DisplayRefreshRate refreshRate, out int interval)
        {
            Regex regex = new Regex(@"[^\d]*(?<val>\d+)");
            Match match = regex.Match(refreshRate.ToString());
            if (match.Success)
            {
                interval = Convert.ToInt32(match.Groups["val"].Value);
                return true;
            }
            interval = 0;
            return false;
        }

         /// <summary>
         /// CheckOnClick has already toggled Checked before Click fires, so Checked is the new
         /// state.
         /// </summary>
         private void cbFreeze_Click(object sender, EventArgs e)
        {
            FreezePlot(checkboxFreeze.Checked);
        }

        /// <summary>
        /// The checkbox is synced when called from code, such as ResetData, so the button matches
        /// the charts' IsFrozen flag.
        /// </summary>
        private void FreezePlot(bool freeze)
        {
            if (checkboxFreeze.Checked != freeze)
            {
                checkboxFreeze.Checked = freeze;
            }
            if (freeze)
            {
                StartFreezeButtonBlink();
                
                
            }
            else
            {
                StopFreezeButtonBlink();
                

            }

            foreach (MultiPlotChart chart in charts)
            {
                chart.IsFrozen = freeze;
            }
            

        }

        /// <summary>
        /// The timer is created and the idle image captured only once, before blinking replaces the
        /// image.
        /// </summary>
        private void StartFreezeButtonBlink()
        {
            if (freezeTimer == null)
            {
                freezeTimer = new Timer();
                checkboxFreezeIdleImage = checkboxFreeze.Image;
                
                freezeTimer.Tick += OnFreezeTimerTick;
            }
            freezeTimer.Interval = 500;
            freezeTimer.Start();
            // The first blink happens immediately instead of waiting 500 ms.
            BlinkFreezeIcon();
        }

        private void OnFreezeTimerTick(object sender, EventArgs e)
        {
            BlinkFreezeIcon();
        }

        /// <summary>
        /// Alternates the "frozen" and "empty16" resource images on each call.
        /// </summary>
        private void BlinkFreezeIcon()
        {
            string resourceName = freezeIconState ? "empty16" : "frozen";
            System.Resources.ResourceManager rm = MultiPlotVisualization.Properties.Resources.ResourceManager;
            object myResourceImage = rm.GetObject(resourceName, CultureInfo.InvariantCulture);
            checkboxFreeze.Image = ((Image)(myResourceImage));
            freezeIconState = !freezeIconState;

        }

        /// <summary>
        /// Restores the idle image and resets the phase so the next freeze starts with "frozen";
        /// does nothing if freezing never started.
        /// </summary>
        private void StopFreezeButtonBlink()
        {
            if (freezeTimer != null)
            {
                freezeTimer.Stop();

                checkboxFreeze.Image = checkboxFreezeIdleImage;
                freezeIconState = false;

            }
        }

        /// <summary>
        /// Each settings button carries the name of the tab page to open in its Tag.
        /// </summary>
        private void toolStripButtonSettings_Click(object sender, EventArgs e)
        {


            ToolStripButton clickedButton = sender as ToolStripButton;
            if (clickedButton != null)
            {
                OnSettingsToolbarButtonClick(sender, clickedButton.Tag as String);
            }

        }

        /// <summary>
        /// Positions the settings form so its right edge sits at the clicked button's left edge,
        /// just below it, clamped to the screen's left and bottom working-area edges. The form is
        /// modal; afterwards the refresh timer is reapplied from the possibly changed settings.
        /// </summary>
        private void OnSettingsToolbarButtonClick(object sender, string tabToActivate)
        {
            ToolStripButton toolStripButton = sender as ToolStripButton;

            ToolStrip parent = toolStripButton.GetCurrentParent();

            MultiPlotSettingsForm frm = new MultiPlotSettingsForm(plotSettings, MicroExtAssembInfo, this);
            frm.StartPosition = FormStartPosition.Manual;

            Point pos = parent.Location;
            pos.Offset(toolStripButton.Bounds.Left, toolStripButton.Bounds.Bottom);
            pos = PointToScreen(pos);

            var workingArea = Screen.FromHandle(Handle).WorkingArea;
            pos.X = Math.Max(workingArea.Left, pos.X - frm.Size.Width);
            pos.Y = Math.Min(workingArea.Bottom - frm.Height, pos.Y);
            pos = PointToClient(pos);
            frm.Location = PointToScreen(pos);

           
            frm.TabPageSelected = tabToActivate;

            frm.ShowDialog();

            SetDrawingTimer();
            
        }


        /// <summary>
        /// Starts ZedGraphTimer with the parsed interval, or stops it when the refresh rate has no
        /// number.
        /// </summary>
        private void SetDrawingTimer()
        {
            
            int refreshInterval;
            drawUsingTimer = IntervalFromSetting(plotSettings.RefreshRate, out refreshInterval);
            if (drawUsingTimer)
            {
                ZedGraphTimer.Interval = refreshInterval;
                ZedGraphTimer.Start();
            }
            else
            {
                ZedGraphTimer.Stop();
            }
        }
        /// <summary>
        /// Tells the toolstrip to show up with multiple charts button checked or unchecked
        /// depending on the mode
        /// </summary>
        /// <param name="mode"></param>
        public void ShowToolstripButtonsCurveDistributionMode(PlotSettings.CurveDistribution mode)
        {
            toolStripButtonMultipleCharts.Checked = mode == PlotSettings.CurveDistribution.MultipleCharts;
        }

        /// <summary>
        /// Switching modes rewrites the curve chart assignments, saves them and updates the button.
        /// </summary>
        private void toolStripButtonMultipleCharts_Click(object sender, EventArgs e)
        {
            if (plotSettings.CurveDistributionMode == PlotSettings.CurveDistribution.MultipleCharts)
            {
                plotSettings.CurveDistributionMode = PlotSettings.CurveDistribution.SingeChart;

                PutCurvesIntoChart0();
            }
            else
            {

                plotSettings.CurveDistributionMode = PlotSettings.CurveDistribution.MultipleCharts;
                PutCurvesIntoSeparateCharts();
            }

            ShowToolstripButtonsCurveDistributionMode(plotSettings.CurveDistributionMode);
        

        }

        /// <summary>
        /// Single curve mode
        /// </summary>
        private void PutCurvesIntoChart0()
        {

            // Every curve setting goes to chart 0, so layout shows only one chart.
            foreach (var c in this.plotSettings.GetSettingsForAllCharts())
            {
                c.ChartAssignment = 0;
            }
            LayoutChartControls();
            plotSettings.Save();
        }

        /// <summary>
        /// Multiple curves mode
        /// </summary>
        private void PutCurvesIntoSeparateCharts()
        {

            // For each chart, the first in-use curve stays and each further one moves to the first
            // later chart with no curves and no in-use assignment. If chart 0 holds A, B and C, A
            // stays, B goes to chart 1 and C to chart 2. With no free chart left, a curve stays
            // where it is.
            List<CurveSettings> settingsInUse = this.plotSettings.GetCurvesInUse(true);

            // For each chart 
             for (int j = 0; j < MultiPlot.MaxCharts; j++)
             {
                 IEnumerable<CurveSettings> settingsInChart =
                     this.plotSettings.GetSettingsForChart(j);

                 // Check each setting to see if it exists;
                 // if it exists, don't remove it;
                 // from the chart if it belongs in the chart.
                 // But if we already have a winner, get rid of the loser(s)
                 bool loserMode = false;
                 // Settings not in use are skipped and never count as the winner.
                 foreach (var s in settingsInChart)
                 {
                     if (!settingsInUse.Contains(s))
                     {
                         continue;
                     }
                     if (!loserMode)
                     {
                         loserMode = true;
                         continue;
                     }
                     // loser!! Find the first chart with no curves and put it into that chart
                     for (int i = j+1; i < MultiPlot.MaxCharts; i++)
                     {
                         // A chart given to an earlier loser has no curve yet, but is taken.
                         if (charts[i].CurveCount == 0 && !settingsInUse.Any(c => c.ChartAssignment == i))
                         {

                             charts[j].RemoveCurve(s.CurveId);
                             // works even if settings doesn't exist
                             s.ChartAssignment = i;
                             break;

                         }
                     }

                 }
             }
             // The layout then shows charts up to the highest new assignment, and the assignments
             // are saved.
             LayoutChartControls();
            plotSettings.Save();
        }

        #region Settings

        /// <summary>
        /// Reacts to changes in plot or curve settings, ignoring events whose sender has no change
        /// flags set. It relays out, restarts the timer on a refresh-rate change, replays the last
        /// curves, clears the trigger latch when the trigger condition or mode changed, and
        /// refreshes the indicator.
        /// </summary>
        private void PlotSettings_PropertyChanged(object sender, SettingsPropertyChangedEventArgs e)
        {
            bool isPlot = sender is PlotSettings;
            bool isCurve = sender is CurveSettings;
            if (isPlot || isCurve)
            {
                var settings  = (sender as Visual.Micro.Debugger.Extensions.Settings);
                if (settings.ChangedFlags == 0)
                {
                    return;
                }

                LayoutChartControls();
                if (isPlot)
                {
                    var flags = (PlotSettings.ChangedFlagValues)e.Flags;
                    if (flags.HasFlag(
                        PlotSettings.ChangedFlagValues.RefreshRateChanged))
                    {
                        SetDrawingTimer();
                    }
                }

                RefreshCurves();
                if (isPlot)
                {
                    var flags = (PlotSettings.ChangedFlagValues)e.Flags;
                    if (flags.HasFlag(PlotSettings.ChangedFlagValues.TriggerConditionChanged)
                        ||
                        flags.HasFlag(PlotSettings.ChangedFlagValues.TriggerModeChanged))
                    {
                        trigState = false;
                    }


                    UpdateTriggerStateIndicator();
                }
            }


        }

        #endregion Settings

       
        /// <summary>
        /// Resizing the panel relays out the charts so they fill the new height.
        /// </summary>
        private void toolStripContainer1_ContentPanel_SizeChanged(object sender, EventArgs e)
        {
            LayoutChartControls();
        }

        #region Component Designer generated code

        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// Releases designer components such as ZedGraphTimer, then defers to the base class.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        /// <summary>
        /// Builds the toolbar: four settings buttons with tab page names in their Tags, the
        /// right-aligned trigger indicator, the chart-mode toggle and the freeze button. It also
        /// wires the refresh timer tick and the content panel SizeChanged event.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MultiPlot));
            this.ZedGraphTimer = new System.Windows.Forms.Timer(this.components);
            this.toolStripContainer1 = new System.Windows.Forms.ToolStripContainer();
            this.toolStrip1 = new System.Windows.Forms.ToolStrip();
            this.toolStripButton3 = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton1 = new System.Windows.Forms.ToolStripButton();
            this.TrigIndicator = new System.Windows.Forms.ToolStripLabel();
            this.toolStripButton2 = new System.Windows.Forms.ToolStripButton();
            this.toolStripButton4 = new System.Windows.Forms.ToolStripButton();
            this.toolStripButtonMultipleCharts = new System.Windows.Forms.ToolStripButton();
            this.toolStripSeparator1 = new System.Windows.Forms.ToolStripSeparator();
            this.checkboxFreeze = new System.Windows.Forms.ToolStripButton();
            this.toolStripContainer1.TopToolStripPanel.SuspendLayout();
            this.toolStripContainer1.SuspendLayout();
            this.toolStrip1.SuspendLayout();
            this.SuspendLayout();
            // 
            // ZedGraphTimer
            // 
            this.ZedGraphTimer.Tick += new System.EventHandler(this.chartTimer_Tick);
            // 
            // toolStripContainer1
            // 
            // 
            // toolStripContainer1.ContentPanel
            // 
            this.toolStripContainer1.ContentPanel.Margin = new System.Windows.Forms.Padding(48, 22, 48, 22);
            this.toolStripContainer1.ContentPanel.Size = new System.Drawing.Size(21984, 4413);
            this.toolStripContainer1.ContentPanel.SizeChanged += new System.EventHandler(this.toolStripContainer1_ContentPanel_SizeChanged);
            this.toolStripContainer1.Dock = System.Windows.Forms.DockStyle.Fill;
            this.toolStripContainer1.Location = new System.Drawing.Point(0, 0);
            this.toolStripContainer1.Margin = new System.Windows.Forms.Padding(48, 22, 48, 22);
            this.toolStripContainer1.Name = "toolStripContainer1";
            this.toolStripContainer1.Size = new System.Drawing.Size(21984, 4438);
            this.toolStripContainer1.TabIndex = 1;
            this.toolStripContainer1.Text = "toolStripContainer1";
            // 
            // toolStripContainer1.TopToolStripPanel
            // 
            this.toolStripContainer1.TopToolStripPanel.Controls.Add(this.toolStrip1);
            this.toolStripContainer1.TopToolStripPanel.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            // 
            // toolStrip1
            // 
            this.toolStrip1.Dock = System.Windows.Forms.DockStyle.None;
            this.toolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden;
            this.toolStrip1.Items.AddRange(new System.Windows.Forms.ToolStripItem[] {
            this.toolStripButton3,
            this.toolStripButton1,
            this.TrigIndicator,
            this.toolStripButton2,
            this.toolStripButton4,
            this.toolStripButtonMultipleCharts,
            this.toolStripSeparator1,
            this.checkboxFreeze});
            this.toolStrip1.Location = new System.Drawing.Point(0, 0);
            this.toolStrip1.Name = "toolStrip1";
            this.toolStrip1.RenderMode = System.Windows.Forms.ToolStripRenderMode.System;
            this.toolStrip1.Size = new System.Drawing.Size(21984, 25);
            this.toolStrip1.Stretch = true;
            this.toolStrip1.TabIndex = 0;
            // 
            // toolStripButton3
            // 
            this.toolStripButton3.AutoSize = false;
            this.toolStripButton3.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButton3.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButton3.Image")));
            this.toolStripButton3.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButton3.Name = "toolStripButton3";
            this.toolStripButton3.Size = new System.Drawing.Size(24, 22);
            this.toolStripButton3.Tag = "tabPageDisplay";
            this.toolStripButton3.Text = "Display Settings";
            this.toolStripButton3.ToolTipText = "Display Settings:\r\nRefresh rate, curve type, line type";
            this.toolStripButton3.Click += new System.EventHandler(this.toolStripButtonSettings_Click);
            // 
            // toolStripButton1
            // 
            this.toolStripButton1.AutoSize = false;
            this.toolStripButton1.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButton1.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButton1.Image")));
            this.toolStripButton1.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButton1.Name = "toolStripButton1";
            this.toolStripButton1.Size = new System.Drawing.Size(24, 22);
            this.toolStripButton1.Tag = "tabPageCharts";
            this.toolStripButton1.Text = "Charts Settings";
            this.toolStripButton1.ToolTipText = "Curve Settings:\r\ncolors, line ticks, curve names";
            this.toolStripButton1.Click += new System.EventHandler(this.toolStripButtonSettings_Click);
            // 
            // TrigIndicator
            // 
            this.TrigIndicator.Alignment = System.Windows.Forms.ToolStripItemAlignment.Right;
            this.TrigIndicator.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.TrigIndicator.ImageScaling = System.Windows.Forms.ToolStripItemImageScaling.None;
            this.TrigIndicator.Name = "TrigIndicator";
            this.TrigIndicator.RightToLeft = System.Windows.Forms.RightToLeft.No;
            this.TrigIndicator.Size = new System.Drawing.Size(0, 22);
            this.TrigIndicator.ToolTipText = "Shows the trigger status";
            // 
            // toolStripButton2
            // 
            this.toolStripButton2.AutoSize = false;
            this.toolStripButton2.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButton2.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButton2.Image")));
            this.toolStripButton2.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButton2.Name = "toolStripButton2";
            this.toolStripButton2.Size = new System.Drawing.Size(24, 22);
            this.toolStripButton2.Tag = "tabPageXAxis";
            this.toolStripButton2.Text = "X Axis Settings";
            this.toolStripButton2.ToolTipText = "X Axis Settings:\r\nSweep time, time format";
            this.toolStripButton2.Click += new System.EventHandler(this.toolStripButtonSettings_Click);
            // 
            // toolStripButton4
            // 
            this.toolStripButton4.AutoSize = false;
            this.toolStripButton4.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButton4.Image = ((System.Drawing.Image)(resources.GetObject("toolStripButton4.Image")));
            this.toolStripButton4.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButton4.Name = "toolStripButton4";
            this.toolStripButton4.Size = new System.Drawing.Size(24, 22);
            this.toolStripButton4.Tag = "tabPageTrigger";
            this.toolStripButton4.Text = "Trigger Settings";
            this.toolStripButton4.Click += new System.EventHandler(this.toolStripButtonSettings_Click);
            // 
            // toolStripButtonMultipleCharts
            // 
            this.toolStripButtonMultipleCharts.AutoSize = false;
            this.toolStripButtonMultipleCharts.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Image;
            this.toolStripButtonMultipleCharts.Image = global::MultiPlotVisualization.Properties.Resources.Multiple_Charts;
            this.toolStripButtonMultipleCharts.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.toolStripButtonMultipleCharts.Name = "toolStripButtonMultipleCharts";
            this.toolStripButtonMultipleCharts.Size = new System.Drawing.Size(24, 22);
            this.toolStripButtonMultipleCharts.Text = "toolStripButton2";
            this.toolStripButtonMultipleCharts.ToolTipText = "When enabled, every curve will show in a separate chart.\r\nWhen disabled, all curves will be shown in one chart\r\n";
            this.toolStripButtonMultipleCharts.Click += new System.EventHandler(this.toolStripButtonMultipleCharts_Click);
            // 
            // toolStripSeparator1
            // 
            this.toolStripSeparator1.Name = "toolStripSeparator1";
            this.toolStripSeparator1.Size = new System.Drawing.Size(6, 25);
            // 
            // checkboxFreeze
            // 
            this.checkboxFreeze.CheckOnClick = true;
            this.checkboxFreeze.Image = global::MultiPlotVisualization.Properties.Resources.freeze;
            this.checkboxFreeze.ImageTransparentColor = System.Drawing.Color.Magenta;
            this.checkboxFreeze.Name = "checkboxFreeze";
            this.checkboxFreeze.Size = new System.Drawing.Size(60, 22);
            this.checkboxFreeze.Text = "Freeze";
            this.checkboxFreeze.ToolTipText = "Freezes the charts";
            this.checkboxFreeze.Click += new System.EventHandler(this.cbFreeze_Click);
            // 
            // MultiPlot
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(96F, 96F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi;
            this.Controls.Add(this.toolStripContainer1);
            this.Margin = new System.Windows.Forms.Padding(48, 22, 48, 22);
            this.Name = "MultiPlot";
            this.Size = new System.Drawing.Size(21984, 4438);
            this.toolStripContainer1.TopToolStripPanel.ResumeLayout(false);
            this.toolStripContainer1.TopToolStripPanel.PerformLayout();
            this.toolStripContainer1.ResumeLayout(false);
            this.toolStripContainer1.PerformLayout();
            this.toolStrip1.ResumeLayout(false);
            this.toolStrip1.PerformLayout();
            this.ResumeLayout(false);

        }

        /// <summary>
        /// Refresh timer whose interval SetDrawingTimer sets from the refresh-rate setting.
        /// </summary>
        private System.Windows.Forms.Timer ZedGraphTimer;
        private System.Windows.Forms.ToolStripContainer toolStripContainer1;
        private System.Windows.Forms.ToolStrip toolStrip1;
        /// <summary>
        /// A ToolStripButton with CheckOnClick used as the freeze checkbox.
        /// </summary>
        private System.Windows.Forms.ToolStripButton checkboxFreeze;
        private System.Windows.Forms.ToolStripLabel TrigIndicator;
        private System.Windows.Forms.ToolStripButton toolStripButtonMultipleCharts;
        private System.Windows.Forms.ToolStripButton toolStripButton1;
        private System.Windows.Forms.ToolStripButton toolStripButton2;
        private System.Windows.Forms.ToolStripButton toolStripButton3;
        private System.Windows.Forms.ToolStripButton toolStripButton4;
        private System.Windows.Forms.ToolStripSeparator toolStripSeparator1;

        #endregion
    }
}
