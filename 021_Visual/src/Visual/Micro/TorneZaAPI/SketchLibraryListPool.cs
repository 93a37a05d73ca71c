/*
 * Holds loaded library lists by platform name; get returns the stored list or throws
 * SketchLibraryPoolItemNotFoundException, so a platform's list must be added to the pool before it
 * is requested.
 */
using System;
using System.Collections.Generic;

namespace Visual.Micro.TorneZaAPI
{
    public class MCUSimpleExceptionBase : Exception {
        public MCUSimpleExceptionBase(string msg):base(msg) {}
    }
    public class SketchLibraryPoolItemNotFoundException : MCUSimpleExceptionBase {
        public SketchLibraryPoolItemNotFoundException(string msg) : base(msg) { }
    }
    class SketchLibraryListPool : Dictionary<string,SketchLibraryList>
    {
        public SketchLibraryList get(string platformName)
        {
            if (ContainsKey(platformName)) return this[platformName];
            else throw new SketchLibraryPoolItemNotFoundException("Library platform must be loaded prior to use");
        }

    }
}
