/*
 * Stores an IDE name, an architecture name and an empty list of library paths, all private and set
 * only by the constructor.
 */
using Newtonsoft.Json.Linq;
using System;
using System.Collections.Generic;

namespace Visual.Micro.TorneZaAPI {
   public class McuArchitecture {
      private String IdeName;
      private String ArchitectureName;
      private List<String> LibPaths;
      public McuArchitecture(String ideName, String architectureName) {
         IdeName = ideName;
         ArchitectureName = architectureName;
         LibPaths = new List<string>();
      }

   }
}
