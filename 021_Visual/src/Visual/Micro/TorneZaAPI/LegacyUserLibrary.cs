/*
 * Builds a library object for a folder in the older user-library layout. It gives fixed
 * placeholder values for every descriptive field and derives only the name and source folders from
 * the folder itself. The create method marks the object as installed and legacy, then picks the
 * root or the src subfolder as the source folder. Last, it fills the properties from a default
 * properties string.
 */
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Runtime.ConstrainedExecution;
using System.Security.Cryptography;
using Newtonsoft.Json.Linq;
using Visual.Micro.ContentAPI.contributions.libraries;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.TorneZaAPI.debug;

namespace Visual.Micro.TorneZaAPI
{
    /// <summary>
    /// library as defined by the 1.5 specs 
    /// </summary>
    public class LegacyUserLibrary : SketchLibrary
    {
        /// <summary>
        /// creates a User lib from a folder
        /// </summary>
        public static LegacyUserLibrary create(DirectoryInfo libFolder)
        {
            LegacyUserLibrary lib = new LegacyUserLibrary();
            lib.setInstalledFolder(libFolder);
            lib.setInstalled(true);
            lib.setLegacy(true);

            lib.name = libFolder.Name;
            lib.caption = libFolder.Name;
            lib.name = libFolder.Name;

            lib.folder = libFolder;
            lib.architectures = new List<string>(new string[] { "*" });

            // The paths are built by joining strings with a backslash, so they assume Windows path
            // separators.
            var srcFolder = new DirectoryInfo(libFolder.FullName + "\\src");
            var oldLibProperties = new FileInfo(libFolder.FullName + "\\library.properties");
            bool isOldLibrary = false;
            // Without library.properties, the folder counts as old-style unless the root has no .h
            // or .hpp header and a src folder exists. With library.properties, it counts as
            // old-style only when src is missing.
            if (!oldLibProperties.Exists)
            {
                //liberlia1.4 is a lib if one of the header file in the root folder
                isOldLibrary = true;
                if (libFolder.GetFiles("*.h").Length == 0 && libFolder.GetFiles("*.hpp").Length == 0)
                {
                    if (srcFolder.Exists) isOldLibrary = false;
                }
            }
            else
            {
                //liberlia1.5 is a lib if there exist a src subfolder
                if (!srcFolder.Exists) isOldLibrary = true;
            }


            //liberlia1.0+ is a lib if all the *.h file are in the root folder
            if (isOldLibrary)
            {
                // Old-style libraries compile straight from the root folder, and no arch folder is
                // set for them.
                lib.srcFolder = libFolder;
                lib.pre15Lib = true;
            }
            else
            {
                //1.5 library
                lib.srcFolder = srcFolder;
                // Only the newer layout gets an arch folder path, and nothing here checks that it
                // exists.
                lib.archFolder = new DirectoryInfo(libFolder + "\\arch");
                lib.pre15Lib = false;
            }
            // This runs after all folders and flags are set, so the default properties string is
            // built from the final state.
            lib.PopulateLibProperties(lib.makeDefaultLibPropertiesString());
            return lib;
        }

        public override List<string> getArchitectures()
        {
            // Every call returns a new wildcard list, so callers can change it without touching
            // other results.
            return new List<string>(new string[] { "*" });
        }

        public override string getAuthor()
        {
            return "Legacy";
        }

        public override string getParagraph()
        {
            return "";
        }

        public override string getSentence()
        {
            return "";
        }

        public override string getWebsite()
        {
            return "";
        }

        public override string getCategory()
        {
            // Every legacy library falls into the "Uncategorized" category, since there is no
            // metadata to read a category from.
            return "Uncategorized";
        }

        public override string getLicense()
        {
            return "";
        }

        public override string getVersion()
        {
            return "0.0";
        }

        public override string getMaintainer()
        {
            return "Legacy";
        }

        public override string getChecksum()
        {
            return "";
        }

        public override long getSize()
        {
            return 0;
        }

        public override string getUrl()
        {
            return "";
        }

        public override List<ContributedLibraryReference> getRequires()
        {
            // This returns null rather than an empty list, so callers must check for null before
            // they loop over dependencies.
            return null;
        }

        public override string toString()
        {
            return "LegacyLibrary:" + name + "\n";
        }

    }
}
