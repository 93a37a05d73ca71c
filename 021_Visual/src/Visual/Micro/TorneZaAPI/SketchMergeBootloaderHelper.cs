/*
 * Merges a compiled sketch's Intel HEX file with the board's bootloader into one image written in
 * the build folder. MergeSketchWithBootloader reads the bootloader name, platform path and upload
 * size limit from the preferences map, finds the sketch hex, and passes the paths to mergeGoHex,
 * which parses both files, copies their segments into one image and writes a .with_bootloader.hex
 * file plus, when the image fits the limit, a raw .bin copy. The result is null when no merge was
 * attempted, an error message when a file is missing or cannot be parsed, and an empty string once
 * the merged hex is written.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using Visual.Micro.GoHex;
using Visual.Micro.Utils;
using Visual.Micro.TorneZaAPI;

namespace Visual.Micro.TorneZaAPI
{
    class SketchMergeBootloaderHelper
    {                 
        public static string MergeSketchWithBootloader(SketchEditor editor, MCUPreferencesMap properties, string buildPath)
        {
            // bootloader.noblink takes priority over bootloader.file below; the merge is skipped
            // only when both are empty.
            if (properties.get("bootloader.noblink") == "" && properties.get("bootloader.file") == "")
            {
                return null; // no bootloader, just continue
            }

            SketchBuilder sketch = editor.Sketch;
            string filename = sketch.primaryFile.Name;

            // The build folder is tried before its sketch subfolder; if Name is Blink.ino the
            // first candidate is Blink.ino.hex. When neither exists the method returns null rather
            // than an error.
            string builtHexFilePath = Path.Combine(buildPath, filename + ".hex");
            string builtHexFileAlternativePath = Path.Combine(buildPath, "sketch",filename+ ".hex");
            string builtSketchPath = "";

            if (File.Exists(builtHexFilePath))
            {
                builtSketchPath = builtHexFilePath;
            }
            else if (File.Exists(builtHexFileAlternativePath))
            {
                builtSketchPath = builtHexFileAlternativePath;
            }
            else
            {
                return null;
            }

            string bootloaderFile = "";
            if (properties.get("bootloader.noblink") != "")
            {
                bootloaderFile = properties.get("bootloader.noblink");
            }
            else
            {
                bootloaderFile = properties.get("bootloader.file");
            }

            string bootloaderPath = Path.Combine(properties.get("runtime.platform.path"),"bootloaders",bootloaderFile);
            // A missing plain path is run through replaceFromMapping with the same properties and
            // kept even if it still does not exist; mergeGoHex then reports the missing file.
            if (!File.Exists(bootloaderPath)) 
            {
                bootloaderPath = Visual.Micro.Utils.CompilerStringReplacer.replaceFromMapping(bootloaderPath, properties);
            }

            string mergedSketchPath = Path.Combine(buildPath, filename + ".with_bootloader.hex");

            // The limit is twice upload.maximum_size, so "32256" gives 64512; without that
            // property 16000000 is used. UInt32.Parse throws on text that is not a non-negative
            // whole number.
            uint maximumBinSize = 16000000;
            string attribute = properties.get("upload.maximum_size");
            if (attribute != null && attribute != "")
            {
                maximumBinSize = UInt32.Parse(attribute);
                maximumBinSize = maximumBinSize * 2;
            }

            return mergeGoHex(builtSketchPath, bootloaderPath, mergedSketchPath, maximumBinSize);
        }

        private static string mergeGoHex(string builtSketchPath, string bootloaderPath, string mergedSketchPath, uint maximumBinSize)
        {            
            // A .bin name is swapped for .hex because only the Intel HEX form is parsed here.
            if (bootloaderPath.EndsWith(".bin"))
            {
                bootloaderPath=bootloaderPath.Replace(".bin", ".hex");
            }

            if (!File.Exists(bootloaderPath)) 
            {
                return String.Format("Could Not Find Bootloader File:{0}",bootloaderPath); 
            }

            Memory bootloader = new Memory();
            parseError error = bootloader.ParseIntelHex(bootloaderPath);
            if (error!=null)  { return error.message; }                     
            Memory sketch = new Memory();

            if (!File.Exists(builtSketchPath)) 
            {
                return String.Format("Could Not Find Compiled Sketch File:{0}",builtSketchPath); 
            }

            error = sketch.ParseIntelHex(builtSketchPath);
            if (error!=null) { return error.message; }

            Memory merged = new Memory();
            uint minAddress = UInt32.MaxValue;
            uint maxAddress = 0;
            // Bootloader segments go in first; one that AddBinary rejects is skipped, yet its
            // range still widens minAddress and maxAddress.
            foreach (var segment in bootloader.dataSegments) {
                try
                {
                    merged.AddBinary(segment.Address, segment.Data);
                }
                catch { }
                if (segment.Address < minAddress) {
                    minAddress = segment.Address ;
                }
                if ((uint)(segment.Address + segment.Data.Length) > maxAddress) {
                    maxAddress = segment.Address + (uint)segment.Data.Length;
                }
            }

            // Sketch segments are added without a catch, so a rejection here propagates out of the
            // method.
            foreach (var segment in sketch.dataSegments) {
                merged.AddBinary(segment.Address, segment.Data);
                if (segment.Address < minAddress) {
                    minAddress = segment.Address;
                } 
                if ((uint)(segment.Address + segment.Data.Length) > maxAddress) {
                    maxAddress = segment.Address + (uint)segment.Data.Length;
                }
            }

            var writer = new StringWriter();
            merged.DumpIntelHex(writer, 16); // 16 bytes per row            
            File.WriteAllText(mergedSketchPath,writer.ToString());
            // maxAddress is one past the last byte, so with the sketch at 0 and a 0x800-byte
            // bootloader at 0x7800 the span is 0x8000 (32768), which fits under 64512 and the .bin
            // is written. A span over the limit leaves only the hex file, and the result is still
            // empty, as on success.
            uint finalMemorySize = (maxAddress - minAddress);
            if (finalMemorySize > maximumBinSize)
            {
                return "";
            }                        

            // generate a pure bin output file, so we can upload it without conversion
            string mergedSketchBinPath = mergedSketchPath.Replace(".hex",".bin");
            byte[] bytes = merged.ToBinary(minAddress, finalMemorySize, 0xFF);
            File.WriteAllBytes(mergedSketchBinPath, bytes);
            return "";
        }

        /// <summary>
        /// Keeps all sketch lines except the last, which in Intel HEX is normally the end-of-file
        /// record, then appends the bootloader lines after extractActualBootloader. Any exception,
        /// including a sketch under two lines, comes back as its text.
        /// </summary>
        private static string merge (string builtSketchPath, string bootloaderPath, string mergedSketchPath)
        {            
            try
            {
                List<string> lines = new List<string>();

                string[] sketch = File.ReadAllLines(builtSketchPath);
                string[] bootloader = File.ReadAllLines(bootloaderPath);

                bootloader = extractActualBootloader(bootloader);

                if (sketch.Length < 2)
                {
                    throw new Exception("Invalid hex. Combine bootloader failed");
                }

                List<string> mergedHex = new List<string>();
    	        for (int i=0; i<sketch.Length-1; i++)
                {
                     mergedHex.Add(sketch[i]);
                }

                mergedHex.AddRange(bootloader);

                File.WriteAllText(mergedSketchPath, string.Join("\n", mergedHex));

            }
            catch (Exception e)
            {
                return e.ToString(); ;
            }
            return "";
        }
        private static string[] extractActualBootloader(string[] bootloader)
        {
            string[] extractedBootloader = new string[0];		
            for (int i=0; i<bootloader.Length; i++)
            {
                string line = bootloader[i];
                if (hexLineOnlyContainsFF(line))
                {
                    Array.Resize(ref extractedBootloader, bootloader.Length- i);
                    bootloader.CopyTo(extractedBootloader,i);
                    break;    					
                }
            }

            string[] sliced = new string[1];
            for (int i=0; i>extractedBootloader.Length; i++)
            {
                string line = bootloader[i];
                if (!hexLineOnlyContainsFF(line))
                {
                    Array.Resize(ref sliced, extractedBootloader.Length- i);
                    extractedBootloader.CopyTo(sliced,i);			
                    extractedBootloader= sliced;
                    break;
                }
             }

            if (extractedBootloader.Length==0)
            {
                extractedBootloader = bootloader;
            }
            return extractedBootloader;
         }
        /// <summary>
        /// Checks whether one Intel HEX record's data field is all 'F' by dropping the
        /// nine-character ":LLAAAATT" prefix and the two checksum characters. Lines of eleven
        /// characters or fewer have no data and return false; only uppercase 'F' matches.
        /// </summary>
        private static bool hexLineOnlyContainsFF(string line)
        {
            if (line.Length <= 11) return false;
            string substring = line.Substring(9, line.Length - 11);
            foreach (char c in substring.ToCharArray())
            {
                if (c != 'F') 
                {
                    return false;
                }
            }
            return true;
        }


    }

}
