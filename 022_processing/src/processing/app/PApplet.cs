/*
 * Sets up the shared application state and opens sketch editors. The constructor fills the static
 * SketchBase slots in order: global properties, platform, then preferences. `EditorOpen` hands
 * this instance to each new editor.
 */
using System.Drawing.Imaging;
using System.IO.Ports;
using System.Resources;
using System.Windows.Forms;
using Visual.Micro.ApplicationProperties;

using processing.app.debug;

using processing.app;

using Visual.Micro;
using Visual.Micro.Processing;
using Visual.Micro.Utils;

namespace processing.app 
{
    public class PApplet
    {
        object _app;

        /// <summary>
        /// Reads and writes the static SketchBase value, so every instance shares one set of global
        /// properties.
        /// </summary>
        public GlobalProperties GlobalProperties { get { return SketchBase.GlobalProperties; } set { SketchBase.GlobalProperties = value; } }

        public PApplet(object lapp)
        {
            _app = lapp;
            
            SketchBase.GlobalProperties = new GlobalProperties();  

            SketchBase.platform         = new Platform();
            

            SketchBase.Preferences      = new Preferences();
            // Returns early when preferences report an install error.
            if (SketchBase.Preferences.systemDisabledBecauseOfInstallError) return;
        }

        public SketchEditor EditorOpen(IdeMessageConsumer messageConsumer)
        {
            // Each call creates a new editor bound to this instance.
            return new SketchEditor(messageConsumer, this);
        }

        private void OnConfigPropsChanged(object sender, ConfigSettingsChangedEventArgs e)
        {
            MessageBox.Show("Config properties changed");
        }
    }
}
