/*
 * Holds programmer preference entries and a name-keyed collection of them. The collection builds a
 * new list of its values on each access and finds a programmer's position by comparing each
 * entry's Name in that list's order.
 */
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Collections;
using Visual.Micro.Utils;
namespace processing.app {
public class MCUProgrammer : MCUPreferencesMap 
{
    public SortedList Properties;
    private List<string> _Src;
    private StringWriter _txt;
    public string ToString { get{ return _txt.ToString(); }}
    public string Desc { get { return _Desc; } }
    public string Name { get { return _Name; } }
    private string _Name = "";
    private string _Desc = "";
    public  MCUProgrammer () 
    {
    }
}
public class MCUProgrammers : Dictionary<string, MCUProgrammer> {
    private List<MCUProgrammer> _programmerList;
    public List<MCUProgrammer> ProgrammerList
    {
        get
        {
            return Values.Cast<MCUProgrammer>().ToList();
        }
    }
    /// <summary>
    /// The position counts entries in the order of the Values enumeration, which is rebuilt on
    /// every call. A result of -1 means no entry has that name.
    /// </summary>
    public int IndexOf(string name) 
    {
        int i = 0;
        foreach (MCUProgrammer m in ProgrammerList) 
        {
            if (m.Name == name) return i;
            i++;
        }
        return -1;
    }
}
}
