/*
 * Keeps one process-wide list of loaded visualization extensions and works out which of them want
 * a breakpoint's values. AddFromPath fills the list from extension folders, and ClearAll starts it
 * over. GetExtensionsOfBreakpointVars matches breakpoint variable names against each extension's
 * watch expressions; for '@' names it rewrites those expressions and may add copies of
 * multi-instance extensions to the list. The two startup-type properties filter the same list, so
 * every lookup sees only what earlier AddFromPath calls and lookups have put there.
 */
using System;
using System.Windows.Forms;
using System.IO;

using System.Collections.Generic;

namespace Visual.Micro.Debugger.Extensions
{
	public static class MicroDebugDataExtensionsFinder
	{
	    /// <summary>
	    /// Shared by every member: AddFromPath appends to it, and the multi-instance branch of the
	    /// lookup appends fresh copies.
	    /// </summary>
	    internal static List<MicroDebugDataExtensionAssemblyInfo> _DataExtensions = new List<MicroDebugDataExtensionAssemblyInfo>();

        public static void ClearAll()
        {
            // Swaps in a new list instead of emptying the old one, so a list already taken from
            // DataExtensions keeps its entries.
            _DataExtensions = new List<MicroDebugDataExtensionAssemblyInfo>();
        }

        public static List<MicroDebugDataExtensionAssemblyInfo> DataExtensions
	    {
            get { return _DataExtensions; }
	    }

        public static List<MicroDebugDataExtensionAssemblyInfo> GetExtensionsOfBreakpointVar(string varName)
        {
            return GetExtensionsOfBreakpointVars(new List<string> { varName });
        }

        /// <summary>
        /// Returns each matching extension once, in order of first match. A name first matches by
        /// case-insensitive equality with a watch expression. An '@' name with no such match is
        /// then tried as a class name, and then as a project name. Every name must be non-empty,
        /// because vName[0] is read for any name without a direct match and an empty name throws
        /// IndexOutOfRangeException.
        /// </summary>
        public static List<MicroDebugDataExtensionAssemblyInfo> GetExtensionsOfBreakpointVars(List<string> bVars)
        {
            List<MicroDebugDataExtensionAssemblyInfo> rList = new List<MicroDebugDataExtensionAssemblyInfo>();


            foreach (string vName in bVars)
            {
                bool Found = false;
                foreach (MicroDebugDataExtensionAssemblyInfo dInfo in DataExtensions)
                {
                    if (dInfo.WatchExpressions != null)

                        foreach (string exp in new List<string>(dInfo.WatchExpressions))
                        {
                            if (vName.ToLower() == exp.ToLower())
                            {
                                // Several variables of one breakpoint may match one extension; it
                                // is listed once, so it gets each batch of values once.
                                if (!rList.Contains(dInfo)) rList.Add(dInfo);
                                Found = true;
                                // The break only leaves this extension's expressions; later
                                // extensions are still checked, so one name can select several.
                                break;
                            }

                        }
                }

                //we are a special project class
                if ((vName[0] == '@') &&  (!Found))
                {
                    string ClassName = "";


                    string ProjectName = "";
                    try
                    {
                        // Example: '@Proj.Cls x' gives the first token '@Proj.Cls', so ProjectName
                        // is '@Proj.' and ClassName is '@Proj.Cls'; '@Proj x' gives ProjectName
                        // '@Proj' and ClassName '@Proj.General'.
                        string[] s = vName.Split(' ')[0].Split('.');
					    
						ProjectName = s[0];
						if (s.Length >= 2)
                            ProjectName += ".";
                        if (s.Length >= 2)
						    ClassName = s[0] + "." + s[1];
						else
                            ClassName = s[0] + ".General";
					}
					catch
					{
					}

                    foreach (MicroDebugDataExtensionAssemblyInfo dInfo in DataExtensions)
                    {
                        if (dInfo.WatchExpressions != null)

                            foreach (string exp in new List<string>(dInfo.WatchExpressions))
                            {
                                if (ClassName.ToLower() == exp.ToLower())
                                {
                                    if (!rList.Contains(dInfo)) rList.Add(dInfo);
                                    Found = true;
                                    break;
                                }
                            }
                    }
                    //extensions/leds/leds.cpp.General-- sub name is project and never sub class
                    if (!Found)
                    {

                        // New copies are held here and appended after the scan, because adding to
                        // DataExtensions while it is being enumerated would throw.
                        List<MicroDebugDataExtensionAssemblyInfo> NewBits = new List<MicroDebugDataExtensionAssemblyInfo>();
                        foreach (MicroDebugDataExtensionAssemblyInfo dInfo in DataExtensions)
                        {
                            // The loop below walks a copy of the watch list because the branches
                            // inside remove from and add to the live list.
                            if (dInfo.WatchExpressions != null)

                                foreach (string exp in new List<string>(dInfo.WatchExpressions))
                                {

                                    if (ProjectName.ToLower() == exp.ToLower())
                                    {
                                        //extensions has mult=true so should be added more than once
                                        //as part  has already found me make another and regsiter to list
                                        if (dInfo.GetConfigDocumentProperty("MultiInstance") == "true")
                                        {
                                            // The first class of a project claims a multi-instance
                                            // extension: its project expression is replaced by the
                                            // class name, and its Caption and Name take that
                                            // class. A fresh instance loaded from the same config
                                            // file goes on watching the project name. Example: an
                                            // extension named 'Leds' watching '@Proj.', hit by
                                            // '@Proj.A v', ends up watching '@Proj.A' and named
                                            // 'Leds:@Proj.A', while the copy still watches
                                            // '@Proj.' for the next class.
                                            if (!rList.Contains(dInfo))
                                            {
                                                MicroDebugDataExtensionAssemblyInfo newbits = new MicroDebugDataExtensionAssemblyInfo(new FileInfo(dInfo.ConfigXmlFullFileName));

                                                NewBits.Add(newbits);
                                                rList.Add(dInfo);
                                                dInfo.WatchExpressions.Remove(exp);

                                                dInfo.WatchExpressions.Add(ClassName);
                                                dInfo.Caption = ClassName;
                                                dInfo.Name = dInfo.Name + ":" + ClassName;

                                            }

                                        }
										
                                        else
										{
                                            try
                                            {
                                                if (!rList.Contains(dInfo))
                                                {
                                                    rList.Add(dInfo);
                                                }
                                                // A single-instance extension keeps its project
                                                // expression and also watches the class, so later
                                                // names from that class match in the class-name
                                                // pass.
                                                dInfo.WatchExpressions.Add(ClassName);

                                            }
                                            catch{}
                                        }
                                    }

                                }
                        }
                        if (NewBits.Count > 0)
                        {
                            // Added before the next name is checked, so later names in this call
                            // can match the copies, as can later calls.
                            DataExtensions.AddRange(NewBits);
                        }
                    }
                }

            }

            return rList;
        }

	    public static List<MicroDebugDataExtensionAssemblyInfo> GetWhenUserDemandsExtensionList
	    {
	        get
	        {
	            List<MicroDebugDataExtensionAssemblyInfo> rList = new List<MicroDebugDataExtensionAssemblyInfo>();

                foreach (MicroDebugDataExtensionAssemblyInfo dInfo in DataExtensions)
                {
                    // Rebuilt on each read. An extension whose Startup setting is missing or
                    // unknown counts as WhenHit, so it is in neither this list nor the
                    // WhenDebugStarts list.
                    if (dInfo.VisualizationStartupType == MicroDebugDataExtensionAssemblyInfo.StartupType.WhenUserDemands)
                    {
                        rList.Add(dInfo);
                    }
                }

	            return rList;
	        }
	    }

        public static List<MicroDebugDataExtensionAssemblyInfo> GetWhenDebugStartsExtensionList
        {
            get
            {
                List<MicroDebugDataExtensionAssemblyInfo> rList = new List<MicroDebugDataExtensionAssemblyInfo>();

                foreach (MicroDebugDataExtensionAssemblyInfo dInfo in DataExtensions)
                {
                    if (dInfo.VisualizationStartupType == MicroDebugDataExtensionAssemblyInfo.StartupType.WhenDebugStarts)
                    {
                        rList.Add(dInfo);
                    }
                }

                return rList;
            }
        }

		/// <summary>
		/// Looks for MicroExtension.xml only in the immediate subfolders of pn and keeps an
		/// extension only if its config loaded as enabled. Returns false only when pn does not
		/// exist. Nothing is removed first, so scanning the same folder twice lists its extensions
		/// twice.
		/// </summary>
		public static bool AddFromPath(string pn)
		{
            //root dir
            DirectoryInfo dInfo = new DirectoryInfo(pn);
            if (!dInfo.Exists)
                return false;
            DirectoryInfo[] Dirs = dInfo.GetDirectories();
            foreach (DirectoryInfo isubDir in Dirs)
            {
                FileInfo fXmlInfo = new FileInfo(isubDir.FullName+"\\MicroExtension.xml");
                if (fXmlInfo.Exists)
                {
                    MicroDebugDataExtensionAssemblyInfo assemblyInfo = new MicroDebugDataExtensionAssemblyInfo(fXmlInfo);
                    if (assemblyInfo.Enabled)
                        _DataExtensions.Add(assemblyInfo);
                }
            }
            return true;
		}
	}
        

}
