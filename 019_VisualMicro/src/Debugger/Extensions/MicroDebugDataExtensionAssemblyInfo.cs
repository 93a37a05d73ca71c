using System;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using System.Windows.Forms;

namespace Visual.Micro.Debugger.Extensions
{
    public class MicroDebugDataExtensionAssemblyInfo
    {
        public enum StartupType
        {
            WhenHit,
            WhenDebugStarts,
            WhenUserDemands,
        }

        public string FullAssemblyName;
        public string FullTypeName;

        public bool HasError;
        public Exception LastException;

        /// <summary>
        /// Xml document that contains the Extension config data
        /// </summary>
        private XmlDocument _ConfigXml = null;

        /// <summary>
        /// Xml document filename on file
        /// </summary>
        private string _ConfigXmlFullFileName = null;



        /// <summary>
        /// the visualization extension full file name
        /// </summary>
        public string ConfigXmlFullFileName
        {
            get { return _ConfigXmlFullFileName; }
            set { _ConfigXmlFullFileName = value; }
        }


        public string RuntimeId;

        /// <summary>
        /// list of watch expressions this extension will monitor
        /// </summary>
        private List<string> _WatchExpressions;

        /// <summary>
        /// List of the watch expressions
        /// </summary>
        public List<string> WatchExpressions
        {
            get { return _WatchExpressions; }
            set { _WatchExpressions = value; }
        }

        public bool Enabled = true;



        /// <summary>
        /// Constructor
        /// </summary>
        /// <param name="fi">Extension configuration xml document located on disk</param>
        public MicroDebugDataExtensionAssemblyInfo(FileInfo fi)
        {

            try
            {
                _ConfigXml = new XmlDocument();
                _ConfigXml.XmlResolver = null;
                if (fi == null)
                {
                    // No file: an in-memory config (no Visualization section) whose root
                    // properties can still be set, e.g. a visualization run without the debugger.
                    _ConfigXml.AppendChild(_ConfigXml.CreateElement("MicroExtension"));
                    this.Enabled = false;
                    return;
                }
                _ConfigXml.Load ( fi.FullName);
                _ConfigXmlFullFileName = fi.FullName;

                //are we enabled? - no - then exit  - may as well exit here with out fear
                if (!this.HasVisualizationConfig)
                {
                    HasError = true;
                    LastException = new Exception("The extension configuration xml is missing the 'Visualization' section");
                    this.Enabled = false;
                    return;
                }
                if (this.GetConfigDocumentProperty("Enabled") != "1")
                {
                    this.Enabled = false;
                    return;
                }

                //get the dll name and the fully qualified type name
                FullAssemblyName = this.GetConfigProperty("Visualization", "AssemblyName");
                FullAssemblyName = Path.Combine(fi.Directory.FullName, FullAssemblyName);
                FullTypeName = this.GetConfigProperty("Visualization", "FullTypeName");

                // setup our watch expressions
                this.LoadWatchExpressions();
            }
            catch (Exception ex)
            {
                this.Enabled = false;
                HasError = true;
                LastException = ex;
                return;
            }
        }

        /// <summary>
        /// Does the configuration file have a watch section?
        /// </summary>
        public bool HasWatchConfig
        {
            get
            {
                if (WatchXmlNode != null)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Does the configuration file have a visualization section?
        /// </summary>
        public bool HasVisualizationConfig
        {
            get
            {
                if (VisualizationXmlNode != null)
                    return true;
                return false;
            }
        }

        /// <summary>
        /// Get the vizualization Startup type
        /// </summary>
        public MicroDebugDataExtensionAssemblyInfo.StartupType VisualizationStartupType
        {
            get
            {
                switch(this.GetConfigProperty(this.VisualizationXmlNode, "Startup") )
                {
                    case ("WhenHit"):
                    {
                        return StartupType.WhenHit;
                    }
                    case ("WhenDebugStarts"):
                    {
                        return StartupType.WhenDebugStarts;
                    }
                    case ("WhenUserDemands"):
                    {
                        return StartupType.WhenUserDemands;
                    }
                }
                return StartupType.WhenHit;
            }
        }

        /// <summary>
        /// returns the visualization section xml node of the extension configuration xml document on file
        /// </summary>
        public XmlNode VisualizationXmlNode
        {
            get
            {
                return this._ConfigXml.DocumentElement.SelectSingleNode("//Visualization");
            }
        }


        /// <summary>
        /// returns the watch section xml node of the extension configuration xml document on file
        /// </summary>
        public XmlNode WatchXmlNode
        {
            get
            {
                return VisualizationXmlNode.SelectSingleNode("Watch");
            }
        }
        
        /// <summary>
        /// Gets whether the watch section is set to show all break points
        /// </summary>
        public bool WatchAllBreakpoints
        {
            get
            {
                if (this.GetConfigProperty(this.WatchXmlNode, "AllBreakpoints") != "1")
                    return false;
                return true;
            }
        }

        /// <summary>
        /// Loads the watch expressions from the xml document
        /// </summary>
        public void LoadWatchExpressions()
        {
            this._WatchExpressions = new List<string>();
            try
            {

                if (!HasWatchConfig)
                {
                    this.Enabled = false;

                    if (!this.WatchAllBreakpoints)
                    {
                        HasError = true;
                        LastException = new Exception("Watch expressions have not been configured for this visualization");
                    }
                    return;
                }

                this._WatchExpressions = new List<string>();
                if (WatchAllBreakpoints)
                {
                    return;
                }

                XmlNodeList WatchNodes = WatchXmlNode.SelectNodes("Expressions/Expression");
                if (WatchNodes.Count == 0)
                {
                    this.Enabled = false;
                    return;
                }
                foreach (XmlNode node in WatchNodes)
                {
                    this._WatchExpressions.Add(node.InnerText);
                }

            }
            catch
            {
                this.Enabled = false;
                HasError = true;
                LastException = new Exception("Error in watch expression configuration xml");
                return;
            }
        }

        /// <summary>
        /// Gets or sets visualization name property 
        /// </summary>
        public string Name
        {
            get
            {
                return this.GetConfigDocumentProperty("Name");
            }
            set
            {
                this.SetConfigDocumentProperty("Name", value);
            }
        }

        /// <summary>
        /// Gets or sets visualization caption property 
        /// </summary>
        public string Caption
        {
            get
            {
                return this.GetConfigDocumentProperty("Caption");
            }
            set
            {
                this.SetConfigDocumentProperty("Caption", value);
            }
        }


        /// <summary>
        /// Gets an xml configuration document property  by its name
        /// </summary>
        /// <param name="propertyName">property name</param>
        /// <returns>property value</returns>
        public string GetConfigDocumentProperty(string propertyName)
        {
            try
            {
                return this._ConfigXml.DocumentElement.Attributes.GetNamedItem(propertyName).InnerText;
            }
            catch {}
            return "";
            
        }
        /// <summary>
        /// Sets an xml configuration document property  by its name
        /// </summary>
        /// <param name="propertyName">property name</param>
        /// <param name="value">property value</param>
        public void SetConfigDocumentProperty(string propertyName, string value)
        {
            try
            {
                Visual.Micro.Xml.XmlHelper.SetAttribute(this._ConfigXml.DocumentElement, propertyName, value);
            }
            catch {}
        }

	    /// <summary>
	    /// Gets an xml configuration section property  by its name
	    /// </summary>
	    /// <param name="sectionXml">section xml node</param>
	    /// <param name="propertyName">property name</param>
	    /// <returns>property value</returns>
	    public string GetConfigProperty(XmlNode sectionXml, string propertyName)
        {
            try
            {
                if (sectionXml!=null)
                    if (sectionXml.Attributes.GetNamedItem(propertyName) != null)
                    {
                        return sectionXml.Attributes.GetNamedItem(propertyName).InnerText;
                    }
            }
			catch {}
			return "";
        }
        /// <summary>
        /// Sets an xml configuration section property  by its name
        /// </summary>
        /// <param name="sectionXml">section xml node</param>
        /// <param name="propertyName">property name</param>
        /// <param name="value">property value</param>
        public void SetConfigProperty(XmlNode sectionXml, string propertyName, string value)
        {
            try
            {
                if (sectionXml != null)
                        sectionXml.Attributes.GetNamedItem(propertyName).InnerText = value;
            }
			catch{}
        }

        
        
        /// <summary>
        /// Gets an xml configuration section property  by its name
        /// </summary>
        /// <param name="sectionName">section name</param>
        /// <param name="propertyName">property name</param>
        /// <returns>property value</returns>
        public string GetConfigProperty(string sectionName, string propertyName)
        {
            try
            {
                XmlNode xNode = _ConfigXml.DocumentElement;
                xNode = _ConfigXml.DocumentElement.SelectSingleNode(sectionName);
                return GetConfigProperty(xNode, propertyName);
             }
            catch{}
            return "";
        }
    }
}
