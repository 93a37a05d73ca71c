namespace Visual.Micro.Processing.Sketch.MicroCompile
{
    /// <summary>
    /// Used to determine whether a source file is a sketch, library or other forms of code.
    /// </summary>
    internal enum DeepSeachSourceFileType {
        INOFile,
        /// <summary>
        /// A code file located within the same directory as the current sketch.
        /// </summary>
        RootFile,
        SrcFile,
        OtherFile
    }

    /// <summary>
    /// Unlike source files, library files treat root and src files as one kind.
    /// </summary>
    internal enum DeepSearchLibraryFileType {
        RootOrSrcFile,
        OtherFile
    }
}
