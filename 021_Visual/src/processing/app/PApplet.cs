/*
 * Wraps a host application object and opens sketch editors. GlobalProperties reads and writes the
 * static SketchBase.GlobalProperties, so every PApplet shares one settings object. Each
 * construction replaces it with a fresh GlobalProperties. EditorOpen builds a SketchEditor from a
 * message consumer and this instance.
 */
using System.Windows.Forms;
using System.IO.Compression;
using cc.arduino.contributions.libraries.ui;
using cc.arduino.contributions.libraries;
using cc.arduino.contributions.ui;
using cc.arduino.contributions;
using Visual.Micro.Processing;
using processing.app.syntax;
using cc.arduino.contributions.packages;
using cc.arduino.packages.uploaders;
using cc.arduino.packages;
using Visual.Micro.Processing.Properties;
using Visual.Micro.Utils;
using cc.arduino.packages.debugging;
using ICSharpCode.NRefactory.PrettyPrinter;
using Visual.Micro.Processing.Sketch.Utils;
using cc.arduino.contributions.local;
using Visual.Micro.Tasks;
using Visual.Micro.Debugger.Extensions.Attached;
using Visual.Micro.SourceFileParser;
using cc.arduino.ui;
using cc.arduino.files;
using processing.app.debug;
using Visual.Micro.Debugger.Data.Extensions.Visualizer;
using ICSharpCode.NRefactory.CSharp;
using ICSharpCode.NRefactory;
using ICSharpCode.NRefactory.Dom;
using processing.app.helpers;
using Visual.Micro.Sketch;
using Visual.Micro.FileUtils;
using cc.arduino.ui.preferences;
using cc.arduino.ui.tests;
using Visual.Micro.McuUtils;
using Visual.Micro.MCU;
using Visual.Micro.MessageBox;

namespace processing.app
{
    public class PApplet
    {
        private object _app;
        public Visual.Micro.Processing.GlobalProperties GlobalProperties
        {
            get { return SketchBase.GlobalProperties; }
            set { SketchBase.GlobalProperties = value; }
        }


        /// <summary>
        /// Stores the host object and replaces the shared global properties, which drops any values
        /// set before this instance was created.
        /// </summary>
        public PApplet(object lapp)
        {
            _app = lapp;
            SketchBase.GlobalProperties = new Visual.Micro.Processing.GlobalProperties();
        }

        public SketchEditor EditorOpen( processing.app.debug.IdeMessageConsumer messageConsumer)
        {
            return new SketchEditor(messageConsumer, this);
        }

        /// <summary>
        /// Only shows a fixed message box, whatever changed.
        /// </summary>
        private void OnConfigPropsChanged(object sender, Visual.Micro.ApplicationProperties.ConfigSettingsChangedEventArgs e)
        {
            MessageBox.Show("Config properties changed");
        }
    }
}
