/*
 * Holds a named package's platforms in a dictionary keyed by name and can build them from a
 * boards.txt file by grouping the file's board entries on the value of a configured key. Entries
 * with no value for that key are treated as shared defaults and copied into every platform
 * created. The board count is summed across platforms once and cached.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Windows;
using System.Windows.Forms;
using Visual.Micro.ContentAPI;
using Visual.Micro.ContentAPI.contributions.packages;
using Visual.Micro.TorneZaAPI;
using Visual.Micro.Utils;

namespace Visual.Micro.TorneZaAPI {
   public class MCUTargetPackage {

      internal HashSet<ContributedTool> installedTools = null;

      private String name;
      internal DirectoryInfo folder;
      internal MCUApplication mcuApplication;

      public String Name { get { return name; } set { this.name = value; } }

      public String getId() {
         return name;
      }

      public override string ToString() {
         return name;
      }

      /// <summary>
      /// -1 means not yet counted; after the first read the sum is reused, so platforms added later
      /// do not change it.
      /// </summary>
      int _countBoards = -1;
      public int CountBoards {
         get {
            if (_countBoards == -1) {
               _countBoards = 0;
               foreach (MCUTargetPlatform z in this.platforms) {
                  _countBoards += z.getBoards().Count;
               }
            }
            return _countBoards;
         }
      }

      public bool HasBoards {
         get {
            if (CountBoards > 0) return true;

            return false;
         }
      }

      public Dictionary<String, MCUTargetPlatform> getPlatforms() {
         return _platforms;
      }
      /// <summary>
      /// Builds a new array from the dictionary values on every read.
      /// </summary>
      public MCUTargetPlatform[] platforms { get { return _platforms.Values.ToArray(); } }

      internal Dictionary<String, MCUTargetPlatform> _platforms = new Dictionary<String, MCUTargetPlatform>();

      /// <summary>
      /// Returns null when the key is absent or null, because the lookup's exception is caught.
      /// </summary>
      public MCUTargetPlatform get(string platform) {
         try {
            return _platforms[platform];
         } catch (Exception) {
            return null;
         }
      }
      public String getName() {
         return name;
      }

      /// <summary>
      /// Returns true only if at least one new platform was added; a missing boards.txt or only
      /// already-known keys gives false.
      /// </summary>
      public bool LoadPlatformsByBoardFlavour(DirectoryInfo platformFolder) {
         bool b = false;
         var EntryName = platformFolder.Name;
         var f = new FileInfo(Path.Combine(platformFolder.FullName, "boards.txt"));
         if (f.Exists) {
            var split = new Dictionary<String, Dictionary<string, MCUPreferencesMap>>();
            // The grouping key's name is read from application settings under an entry suffixed
            // with this package's name.
            var tagName = mcuApplication.get("create_platforms_from_boardsTXT." + this.Name);
            var mapFile = new MCUPreferencesMap();
            mapFile.load(f);
            var defaults = new Dictionary<String, MCUPreferencesMap>();
            var boardFiles = mapFile.createFirstLevelMap();
            foreach (var kv in boardFiles) {
               MCUPreferencesMap v = kv.Value;
               String vendor = v.get(tagName);
               // Example: boards A and B with value "x" and board C with none give split {x: {A,
               // B}} and defaults {C}.
               if (!String.IsNullOrEmpty(vendor)) {
                  if (!split.ContainsKey(vendor))
                  {
                     split.Add(vendor, new Dictionary<string, MCUPreferencesMap>());
                  }
                  split[vendor].Add(kv.Key, kv.Value);
               } else {
                  defaults.Add(kv.Key, kv.Value);
               }
            }
            foreach (var kv in split) {
               String vendor = kv.Key;
               // A platform that already exists under that key is left as it is and not rebuilt.
               if (!_platforms.ContainsKey(vendor)) {
                  var v = kv.Value;
                  // Defaults and the group come from disjoint first-level entries, so the merged
                  // dictionary has no duplicate keys.
                  var p = new MCUTargetPlatform(this, vendor, platformFolder, EntryName, defaults.Concat(v).ToDictionary(x => x.Key, x => x.Value));
                  p.setVersion(mcuApplication.getIdeVersion());
                  _platforms.Add(vendor, p);
                  b = true;
               }
            }
         }
         return b;
      }


   }
}
