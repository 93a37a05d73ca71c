/*
 * Provides an exception base that carries only a message, and a dictionary of SketchLibraryList
 * objects keyed by platform name.
 */
using System;

namespace processing.app
{
    public class MCUSimpleExceptionBase : Exception
    {
        public MCUSimpleExceptionBase(string msg)
            : base(msg)
        {
        }
    }

    public class SketchLibraryPoolItemNotFoundException : MCUSimpleExceptionBase
    {
        public SketchLibraryPoolItemNotFoundException(string msg) : base(msg){}
    }

    class SketchLibraryListPool : System.Collections.Generic.Dictionary<string,SketchLibraryList>
    {
        /// <summary>
        /// Throws instead of returning null when no entry exists, so each platform must be added
        /// before get is called.
        /// </summary>
        public SketchLibraryList get(string platformName)
        {
            if (ContainsKey(platformName))
                return  base[platformName] ;
            else
                throw new SketchLibraryPoolItemNotFoundException("Library platform must be loaded prior to use");
        }
    }
}
