/*
 * Holds the fields shared by indexers and reduces free-form version strings to three integers.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Linq.Expressions;
using System.IO;
using Newtonsoft.Json;
using processing.app;

namespace cc.pelranor.contributions
{
  public class MicroComponentsIndexerBase
  {
    public MCUApplication mcuApp;
    public DirectoryInfo stagingFolder;
    public FileInfo indexFile;
  }

  public class VersionHelper
  {
    /// <summary>
    /// Keeps the digits and dots before any other character and pads to three parts: "1.2.3-beta"
    /// gives "1.2.3" and "1.2" gives "1.2.0". A null version throws and yields "0.0.0".
    /// </summary>
    public static string getParsedVersion(string ver)
    {
      string result;
      try
      {
        result = string.Join(".", Enumerable.ToArray<string>(Enumerable.Select<int, string>(getVersionIntegers(ver),
          x => x.ToString())));
      }
      catch
      {
        result = "0.0.0";
      }
      return result;
    }

    public static int valueOf(string ver)
    {
      if (string.IsNullOrEmpty(ver)) return 0;
      List<int> versionIntegers = getVersionIntegers(ver);
      // Weights major by 100, minor by 10 and patch by 1, so "1.2.3" gives 123.
      return (versionIntegers[0]*100 + versionIntegers[1]*10 + versionIntegers[2]);
    }

    private static string clearVerTrailingRubbish(string ver)
    {
      var version = string.Empty;
      foreach(var ch in ver)
      {
        // Stops at the first character that is not a digit or dot, so "v1.2" keeps nothing.
        if(ch >= '0' && ch <= '9' || ch == '.')
          version += ch;
        else
        {
          break;
        }
      }
      return version.Trim(". ".ToCharArray());
    }

    private static List<int> getVersionIntegers(string ver)
    {
      ver = clearVerTrailingRubbish(ver);

      List<int> verInts = new List<int>();

      string[] toks = ver.Split(new [] {'.'});
      int tmp = 0;
      // Missing or unparsable parts become 0, because TryParse leaves tmp at 0 on failure; e.g.
      // "1..3" gives 1, 0, 3.
      if (toks.Length >= 1)
        int.TryParse(toks[0], out tmp);
      verInts.Add(tmp);

      tmp = 0;
      if (toks.Length >= 2)
        int.TryParse(toks[1], out tmp);
      verInts.Add(tmp);

      tmp = 0;
      if (toks.Length >= 3)
        int.TryParse(toks[2], out tmp);
      verInts.Add(tmp);
      return verInts;
    }
  }

}
