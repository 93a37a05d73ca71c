/*
 * Draws a grid of numbered squares, one per bit of the digital port values that the debugger
 * reports under the "@ReportDigital" expression, and lets a click on a square send a toggle
 * command for that pin to the debugger's serial port. Each incoming string is a decimal byte that
 * gives eight pins. SetData stores the strings and sets refreshRequired, and the Paint handler,
 * also fired by the timer, sizes the cells with getSizeOfSquaresInRect and draws every bit.
 * DrawPins records each square in recList, so the click handler can map the cursor back to a pin
 * and its last drawn state. A DebugStart state change applies the theme colours and brings back
 * the waiting text.
 */
using System;
using System.Drawing;
using System.Collections;
using System.Windows.Forms;
using Visual.Micro.Debugger.Extensions;
using System.Collections.Generic;

namespace VisualizationExamples
{
    public partial class DigitalPinsControl : MicroDebugDataVisualizationControlBase
    {
        public String[] sData;
        private Brush brBack;
        private Brush brFore;

        /// <summary>
        /// One drawn pin cell: state is 1 when the bit was set at the last draw and 0 otherwise,
        /// and rectangle is the filled area that clicks are tested against.
        /// </summary>
        private class PinRectangle
        {
            public int state;
            public Rectangle rectangle;
            public PinRectangle(Rectangle rects, int state)
            {
                this.state = state;
                this.rectangle = rects;


            }


        }
        /// <summary>
        /// Reaches the serial port through the last debugger object seen in an event, using late
        /// binding; any exception while resolving it gives null.
        /// </summary>
        private dynamic Transport
        {
            get
            {
                try
                {
                    if (DebuggerObj != null)
                        return DebuggerObj.ParentSerialViewer.SerialPort;
                }
                catch { }
                return null;
            }
        }

        /// <summary>
        /// Any exception from the write is swallowed, including the one raised when Transport is
        /// null before any event has arrived.
        /// </summary>
        private void TransportWrite(string s)
        {
            try
            {
                Transport.Write(s);
            }
            catch (Exception) { }

        }

        private dynamic DebuggerObj = null;
        public string lastDrawnData = "";
        public bool refreshRequired = false;

        Brush brusON = Brushes.Gray;
        Brush brusOFF = Brushes.Silver;
        Brush brusForeColON = Brushes.White;
        Brush brusForeColOFF = Brushes.Gray;

        /// <summary>
        /// Maps each pin number to its drawn cell. DrawPins rebuilds it on every pass, and the
        /// click handler reads it.
        /// </summary>
        Dictionary<int, PinRectangle> recList = new Dictionary<int, PinRectangle>();
        short iMode = 0;

        public DigitalPinsControl()
        {
            InitializeComponent();

            // Double buffering stops the 50 ms repaints from flickering.
            this.DoubleBuffered = true;

            OnDataExpressionValuesChanged += new ExpressionValuesChanged(onExpressionValuesChanged);
            OnDebugStateChanged += new DebugStateChanged(onDebugStateChanged);

            // This 50 ms replaces the designer's 120 ms.
            UIRefreshTimer.Interval = 50; // 20 per sec
            UIRefreshTimer.Enabled = true;
        }


        private void onExpressionValuesChanged(object sender, ExpressionValuesChangedArgs e)
        {
            DebuggerObj = sender;
            SetData(e);
        }


        /// <summary>
        /// Only DebugStart does anything here: it re-themes the control and puts it back into the
        /// waiting state.
        /// </summary>
        private void onDebugStateChanged(object sender, DebugStateChangedArgs e)
        {
            DebuggerObj = sender;
            switch (e.DebuggerState)
            {
                case MicroDebuggerStates.DebugStart:

                    initTheme();
                    ResetData();

                    break;


                default:
                    break;

            }
        }
      

        private void MicroDebugDigitalPinVisualizer_Paint(object sender, PaintEventArgs e)
        {
            Graphics g = e.Graphics;

            // iMode 0 shows the waiting text for exactly one paint. After that, pins are drawn
            // only once refreshRequired is true, and nothing in this class sets it back to false,
            // so every later timer tick repaints.
            if (iMode == 0)
            {
                // DEFAULT Drawing
                g.DrawString("Digital visualization waiting ...", new Font("Arial", 12), new SolidBrush(ForeColor), 10, 10);
                iMode = 1;
            }
            else if (refreshRequired)
            {
                // Live drawing
                DrawPins(g, ClientSize.Width, ClientSize.Height);
            }
        }

        /// <summary>
        /// Keeps sData and refreshRequired as they are, so after the waiting text the next paints
        /// draw the old data again.
        /// </summary>
        public void ResetData()
        {
            this.iMode = 0;
            this.Refresh();
        }
        /// <summary>
        /// Only marks the data as stale, leaving the repaint to the next timer tick.
        /// </summary>
        public void SetData(ref String[] s)
        {
            sData = s;
            // DON'T REFRESH!!!

            refreshRequired = true;
        }

        public void SetData(ExpressionValuesChangedArgs e)
        {
            // A result of -1 means the expression is absent from this update, and the pins already
            // shown stay as they are.
            int iExpression = e.ExpressionExists("@ReportDigital");

            if (iExpression == -1)
            {
                
                return;
            }

            sData = e.GetExpressionValues(iExpression);

            refreshRequired = true;
            this.Refresh();
        }

        int getSizeOfSquaresInRect(int x, int y, int n, out int sx, out int sy)
        {
            double trow, tcol;
            // Example x=280, y=60, n=16: 4480/60 = 74.7, sqrt 8.6, so 9 columns; 9 columns fit
            // only 1 row, so the width becomes 60/2 = 30. A zero x or y throws.
            trow = Math.Ceiling(Math.Sqrt((double)n * x / y));
            // We may be able to fit one less column, and still get them all in ...
            if (Math.Floor(trow * y / x) * trow < n)
                sx = (int)(y / Math.Ceiling(trow * y / x));
            else
                sx = (int)(x / trow);
            // We may be able to fit one less row, and still get them all in ...

            tcol = Math.Ceiling(Math.Sqrt((double)n * y / x));
            // This mirrors the column pass with rows. For the example above, tcol =
            // ceil(sqrt(16*60/280)) = 2, and floor(2*280/60)*2 = 18 >= 16, so sy = 60/2 = 30.
            if (Math.Floor(tcol * x / y) * tcol < n)
                sy = (int)(x / Math.Ceiling(x * tcol / y));
            else
                sy = (int)(y / tcol);
            // The result is always 0; callers use only the out sizes.
            return 0;
        }

        private void DrawPins(Graphics graphics, int w, int h)
        {
            try
            {
                string[] PinData = sData;
                Brush brushFore = null;
                Brush brushBack = null;
                int nBits = 0;

                int imargin = 2;
             

                Rectangle rect = ClientRectangle;
                rect.X = rect.X + imargin;
                rect.Y = rect.Y + imargin;

                int currWidth = 0; // Width
                int currHeight = 0; // Height
                // Empty groups still count in this total, so the layout leaves room for them even
                // though they are skipped below.
                int numPins = PinData.Length * 8;


                this.getSizeOfSquaresInRect(w, h, numPins, out currWidth, out currHeight);

                // Reserves the gap between cells, so a 30-pixel cell becomes 28 wide and advances
                // by 30.
                currWidth = currWidth - imargin;
                currHeight = currHeight - imargin;

                rect.Width = currWidth;
                rect.Height = currHeight;

                int fontSize;
                // The label size grows with the cell: a width of 28 gives 6 + 24/8 = 9 points.
                fontSize = 6 + (currWidth - imargin * 2) / 8;

                StringFormat format = new StringFormat();
                format.LineAlignment = StringAlignment.Center;
                format.Alignment = StringAlignment.Center;

                int smallmargin = 3;
                Int16 cycle = 0;
                
                // Now develop array data starting from unit id = 0
                recList.Clear();
                // nBits advances only for drawn bits, so a skipped group takes no pin numbers.
                for (int i = 0; i <= PinData.Length - 1; i++)
                {
                    String pinGroup = PinData[i];

                    if (string.IsNullOrEmpty(pinGroup))
                        continue;

                    // Convert.ToByte parses the string as 0 to 255. A value outside that range or
                    // a non-number throws, which ends the pass in the catch block with the cells
                    // drawn so far left on screen. Bit index 0 is the least significant bit.
                    BitArray b = new BitArray(BitConverter.GetBytes((Int16)Convert.ToByte(pinGroup)));


                    for (int j = 0; j <= 7; j++)
                    {
                        if (b.Get(j))
                        {
                            brushBack = brusON;
                        }
                        else
                        {
                            brushBack = brusOFF;
                        }



                        if (b.Get(j))
                        {
                            brushFore = brusForeColON;
                        }
                        else
                        {
                            brushFore = brusForeColOFF;
                        }



                        // The fill is inset 3 pixels at the top and left inside the cell slot,
                        // while the label is centred in the full slot rect.
                        Rectangle r = new Rectangle(rect.X + smallmargin, rect.Y + smallmargin, rect.Width - smallmargin, rect.Height - smallmargin);
                        graphics.FillRectangle(brushBack, r);


                        // Add would throw on a repeated key, but nBits is unique within a pass
                        // because the list was cleared before the loop.
                        recList.Add(nBits, new PinRectangle(r, b.Get(j) ? 1 : 0));

                        Rectangle txtRect = new Rectangle(r.X, r.Y, r.Width, r.Height);
                        graphics.DrawString(nBits.ToString(), new Font("Arial", fontSize), brushFore, rect, format);

                        rect.X = rect.X + currWidth + imargin;
                        nBits = nBits + 1;

                        cycle = (Int16)(cycle + 1);
                        // Wraps to a new row when the next cell would reach the right edge. With w
                        // = 280 and a 30-pixel step, this happens after the ninth cell.
                        if ((rect.X + currWidth) >= w)
                        {
                            rect.X = imargin;
                            rect.Y = rect.Y + currHeight + imargin;
                            cycle = 0;
                        }
                    }
                }
            }
            catch (Exception e)
            {
                try
                {

                    // Marks the failed pass on top of whatever was drawn before the exception.
                    graphics.DrawString("Digital Pins Error", new Font("Arial", 10), Brushes.BlueViolet, 5, 5);

                }
                catch (Exception e1)
                {
                }
            }
        }
        private void UIRefreshTimer_Tick(object sender, EventArgs e)
        {

            if (refreshRequired)
            {
                this.Refresh();
            }
        }


        private void initTheme()
        {
          
                // Without the runtime package the control turns gray and keeps the default pin
                // brushes.
                if (VMRuntimePackage != null)
                {
                try
                {
                    Color colFore;
                    Color colBack;
                    // Do all you need to do to theme the visualizer and and only when
                    // either of the below External Theme Color Reports present ( VMRuntimePackage != null ) is true

                    // System.Drawing.Color     VMRuntimePackage.ThemeColorToolWindowBackground
                    // System.Drawing.Color     VMRuntimePackage.ThemeColorToolWindowForeground
                    // System.Drawing.Color     VMRuntimePackage.ThemeColorBarBackground
                    // System.Drawing.Color     VMRuntimePackage.ThemeColorTabSelectedForeground
                    // System.Drawing.Color     VMRuntimePackage.ThemeColorTabSelectedBackground

                    colFore = VMRuntimePackage.ThemeColorToolWindowForeground;
                    colBack = VMRuntimePackage.ThemeColorBarBackground;

                    this.BackColor = colBack;
                    this.ForeColor = colFore;
                    // The colours are swapped between states: a set pin fills with the
                    // selected-tab foreground colour and labels with the selected-tab background
                    // colour.
                    brusON = new SolidBrush(VMRuntimePackage.ThemeColorTabSelectedForeground);
                    brusForeColON = new SolidBrush(VMRuntimePackage.ThemeColorTabSelectedBackground);
                    brusOFF = new SolidBrush(VMRuntimePackage.ThemeColorToolWindowBackground);
                    brusForeColOFF = new SolidBrush(VMRuntimePackage.ThemeColorTabSelectedForeground);



                }
                catch { }
            }
            else
            {
                this.BackColor = Color.Gray;
            }
            brBack = new SolidBrush(this.BackColor);
            brFore = new SolidBrush(this.ForeColor);
        }



        private void DigitalPinsControl_Resize(object sender, EventArgs e)
        {
        }

        private void DigitalPinsControl_Click(object sender, EventArgs e)
        {
            // Reads the cursor at the time the event is handled and converts it to control
            // coordinates, to match the rectangles stored in recList.
            Point p = PointToClient(Cursor.Position);

            foreach (KeyValuePair<int, PinRectangle> rec in recList)
            {
                Rectangle k = rec.Value.rectangle;

                if (k.Contains(p))
                {
                    // Sends the opposite of the last drawn state. For pin 5 drawn as on, this
                    // writes "d5:0\r\n". The square changes only when new data arrives.
                    TransportWrite(String.Format("d{0}:{1}\r\n", rec.Key, ((rec.Value.state + 1) % 2).ToString())); //toggle Digital PinData
                    break;
                }
            }
        }

    }
}
