/*
 * Reads an MSBuild project XML file into the reader's property table, its shared project and
 * shared library references, and its source file list. Two passes run over the root element's
 * children. The first copies the UserProperties attributes and follows each "Shared" import into a
 * nested reader of the same kind, built by the same constructor. The second collects ClCompile,
 * ClInclude and None items from ItemGroups, resolves them against the project folder and filters
 * them by folder and extension.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Xml;
using Visual.Micro.Xml;

namespace DalleVio
{
    public class DalleVioerProjectReaderVcx : DalleVioerProjectReaderBase
    {
        public DalleVioerProjectReaderVcx(string fileOrFolder) : base(fileOrFolder)
        {
            var projectFolder = Path.GetDirectoryName(fileOrFolder);

            var doc = new XmlDocument();
            doc.Load(fileOrFolder);

            // grab all project properties
            GlobalVariables = new SortedList<string, string>();

            foreach (XmlNode node in doc.DocumentElement.ChildNodes)
            {
                if (node.LocalName == "ProjectExtensions")
                {
                    foreach (XmlNode subNode in node.ChildNodes)
                    {
                        if (subNode.LocalName == "VisualStudio")
                        {
                            foreach (XmlNode subsubNode in subNode.ChildNodes)
                            {
                                if (subsubNode.LocalName == "UserProperties")
                                {
                                    foreach (XmlAttribute item in subsubNode.Attributes)
                                    {
                                        GlobalVariables.Add(item.Name, item.InnerText);
                                    }
                                    // Only the first UserProperties element is read, and the break
                                    // at the VisualStudio level stops after the first VisualStudio
                                    // element.
                                    break;
                                }
                            }
                            break;
                        }
                    }
                }
                else if (node.LocalName == "ImportGroup")
                {
                    // Both the ImportGroup and each child Import must carry Label="Shared"; other
                    // import groups and children are ignored.
                    if (XmlHelper.GetAttribute(node, "Label") == "Shared")
                    {
                        foreach (XmlNode subNode in node.ChildNodes)
                        {
                            if (XmlHelper.GetAttribute(subNode, "Label") != "Shared") continue;
                            var refProject = "";
                            refProject = XmlHelper.GetAttribute(subNode, "Project");
                            if (!string.IsNullOrEmpty(refProject))
                            {
                                // A relative Project path is resolved against this project's
                                // folder, so both dictionaries are keyed by the full path of the
                                // referenced project file.
                                refProject = new FileInfo(Path.Combine(projectFolder, refProject)).FullName;
                                var proj = Path.GetDirectoryName(refProject);
                                // A library.properties file next to the referenced project decides
                                // the kind: with it the reference is a shared library, without it
                                // a shared project.
                                var reslib = File.Exists(Path.Combine(proj, "library.properties"));
                                if (reslib)
                                {
                                    SharedLibraries.Add(refProject, new DalleVioerProjectReaderVcx(refProject));
                                    // The library folder is stored lowercased, so callers
                                    // comparing against this list have to lowercase too.
                                    SharedLibrariesPathList.Add(Path.GetDirectoryName(refProject).ToLower());
                                }
                                else
                                {
                                    SharedProjects.Add(refProject, new DalleVioerProjectReaderVcx(refProject));
                                }
                            }
                        }
                    }
                }
            }

            // grab all project source files
            foreach (XmlNode node in doc.DocumentElement.ChildNodes)
            {
                if (node.LocalName != "ItemGroup")
                {
                    continue;
                }
                foreach (XmlNode subNode in node.ChildNodes)
                {
                    // Only these three item kinds can add sources; every other item element in an
                    // ItemGroup is skipped.
                    if (subNode.LocalName != "ClCompile" && subNode.LocalName != "ClInclude" && subNode.LocalName != "None")
                    {
                        continue;
                    }

                    var fileName = "";
                    fileName = XmlHelper.GetAttribute(subNode, "Include");
                    if (!string.IsNullOrEmpty(fileName))
                    {
                        fileName = fileName.Replace("$(MSBuildThisFileFullPath)", projectFolder);
                        // The directory macro gets a trailing separator, so
                        // "$(MSBuildThisFileDirectory)src\a.cpp" with folder C:\p becomes
                        // C:\p\src\a.cpp.
                        fileName = fileName.Replace("$(MSBuildThisFileDirectory)", projectFolder + Path.DirectorySeparatorChar);
                        // Path.Combine keeps an absolute Include as it is, and FullName folds
                        // "..", so "..\lib\x.cpp" in C:\p becomes C:\lib\x.cpp.
                        fileName = new FileInfo(Path.Combine(projectFolder, fileName)).FullName;
                        var fileNameInLower = fileName.ToLower();

                        // apply any filters
                        if (fileName.StartsWith(".")) //ignore hidden folders
                        {
                            continue;
                        }

                        // These folder checks match lowercased backslash-delimited names, so they
                        // apply to Windows-style paths in any casing.
                        if (fileNameInLower.IndexOf("\\_core\\") > -1)
                        {
                            continue;
                        }
                        if (fileNameInLower.IndexOf("\\_libraries\\") > -1)
                        {
                            continue;
                        }
                        if (fileNameInLower.IndexOf("\\_micro-api\\") > -1)
                        {
                            continue;
                        }
                        if (fileNameInLower.IndexOf("\\__vm\\") > -1)
                        {
                            continue;
                        }
                        if (fileNameInLower.IndexOf("\\visual micro\\") > -1)
                        {
                            continue;
                        }
                        if (!validSourceExtensions.Contains(Path.GetExtension(fileNameInLower)))
                        {
                            continue;
                        }
                        // None items must pass both the general extension list and this narrower
                        // list of .ino, .pde and .s; a None file with an already-listed name makes
                        // Add throw out of the constructor.
                        if (subNode.LocalName == "None")
                        {
                            // do not allow non source code files into the compilation process
                            string ext = Path.GetExtension(fileName);
                            // if it ends in an .s allow it as it could be a ASM binding to 64bit code
                            if (string.Equals(ext, ".ino", StringComparison.OrdinalIgnoreCase) || string.Equals(ext, ".pde", StringComparison.OrdinalIgnoreCase) || string.Equals(ext, ".s", StringComparison.OrdinalIgnoreCase))
                            {
                                SourceFileNameList.Add(Path.GetFileName(fileName), fileName);
                            }
                        }
                        else if (subNode.LocalName == "ClCompile" || subNode.LocalName == "ClInclude")
                        {
                            try
                            {
                                // Keys are bare file names, so a second file with the same name in
                                // another folder makes Add throw; the empty catch drops it and the
                                // first entry stays.
                                SourceFileNameList.Add(Path.GetFileName(fileName), fileName);
                            }
                            catch (Exception)
                            {
                            }

                        }
                    }
                }
            }
        }
    }
}
