/*
 * Builds an XML "FileList" document describing every file under a source folder, and checks
 * whether compiled objects exist for its C, C++ and assembly sources. GetCompilerCacheFileList
 * creates the root element and hands it to AddFilesOfFolder. AddFilesOfFolder appends one FileInfo
 * element per file and recurses into subfolders, extending the output path by the same subfolder
 * name. The ref flag is shared across the whole recursion and is only ever cleared, so the caller
 * must set it to true beforehand.
 */
using System.IO;
using System;
using System.Xml;
using Visual.Micro.Xml;

namespace Visual.Micro.FileUtils
{
	public class FileUtils
	{
		internal struct XmlFileInfoPropertyNames
		{
			internal static string FileName="FileName";
			internal static string FileExt="FileExt";
			internal static string FileFullName="FileFullName";
			internal static string FileLastWriteTimeUtc="FileLastWriteTimeUtc";
			internal static string FileLastWriteFileTimeUtc="FileLastWriteFileTimeUtc";
		}
		       
       public static XmlDocument GetCompilerCacheFileList(DirectoryInfo dinfo, bool recursive,ref bool checkForObjectFiles, String outputPath)
	   {
		   var xdoc=new XmlDocument();
		   var xRootNode=xdoc.CreateElement("FileList");
		   xdoc.AppendChild(xRootNode);

		   AddFilesOfFolder(xRootNode,dinfo,recursive,ref checkForObjectFiles,outputPath);

		   return xdoc;
	   }

	   public static void AddFilesOfFolder(XmlNode xAddTo,DirectoryInfo dinfo, bool recursive,ref bool checkForObjectFiles, String outputPath)
	   {
		   var outputFolder=new DirectoryInfo(outputPath);
		   bool outputExists=outputFolder.Exists;

		   foreach(var fi in dinfo.GetFiles()) {
		   //create attributes and add
		   var x_fileInfo= xAddTo.OwnerDocument.CreateElement("FileInfo");
		   xAddTo.AppendChild(x_fileInfo);
		   XmlHelper.SetAttribute(x_fileInfo,XmlFileInfoPropertyNames.FileName,fi.Name);
		   XmlHelper.SetAttribute(x_fileInfo,XmlFileInfoPropertyNames.FileExt,fi.Extension);
		   XmlHelper.SetAttribute(x_fileInfo,XmlFileInfoPropertyNames.FileFullName,fi.FullName);
		   XmlHelper.SetAttribute(x_fileInfo,XmlFileInfoPropertyNames.FileLastWriteTimeUtc,fi.LastWriteTimeUtc.ToString());
		   // The same timestamp is stored twice: as culture-formatted text, and as a Windows file
		   // time (100-nanosecond ticks) written as an integer, which compares exactly.
		   XmlHelper.SetAttribute(x_fileInfo,XmlFileInfoPropertyNames.FileLastWriteFileTimeUtc,fi.LastWriteTimeUtc.ToFileTimeUtc().ToString());

		   try
			{
				if(outputExists)
				{
					// The extension test ignores case. For main.cpp the expected object is
					// <output>\main.cpp.o, which keeps the source extension. Any missing object
					// clears the flag, and errors here are swallowed so the listing still
					// completes.
					if(fi.Extension.ToLower()==".c" || fi.Extension.ToLower()==".cpp" || fi.Extension.ToLower()==".s")
					{
						var c=new FileInfo(outputFolder.FullName+@"\"+ fi.Name+".o");
						if(!c.Exists)
						{
							checkForObjectFiles=false;
						}
					}
				}
			}
			catch (Exception){
			}            
		   }
		   
		   if(recursive)
		   {
				foreach(var folder in dinfo.GetDirectories())
		        {
					if(folder.Name[0]=='.')
						continue; //no hidden files
					// The output path follows the source tree, so scanning subfolder lib checks
					// for objects in outputPath\lib.
					AddFilesOfFolder(xAddTo,folder,recursive,ref checkForObjectFiles,outputPath+@"\"+folder.Name);
		        }
		   }
	   }
	}
}
