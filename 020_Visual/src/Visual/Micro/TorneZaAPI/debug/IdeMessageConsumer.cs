/*
 * Callback contract through which an IDE receives status text with optional highlight and progress
 * values, disassembly results, and builder, compiler and uploader messages. Some of these messages
 * are tied to a folder, a file or a RunnerException.
 */
using System.Runtime.InteropServices.ComTypes;
using Visual.Micro.TorneZaAPI.debug;

namespace Visual.Micro.TorneZaAPI.debug
{
    public interface IdeMessageConsumer
    {
        void statusMessage(string s);
        void statusMessage(string msg, bool highlight);
        void statusMessage(string msg, bool highlight, bool progressState);
        void statusMessage(string msg, bool highlight, bool progressState, string progressLabel, short progressAmount, short progressTotal);
        void disassemblyViewResult(string s);
        void disassemblyViewResult(string s, string fileOrpath);
        void builderMessage(string s);
        void builderFolderMessage(string s, string pn);
        void builderFileMessage(string s, string fn);
        /// <summary>
        /// The exception overloads pass a RunnerException, which carries a code index, line and
        /// column.
        /// </summary>
        void builderFileExceptionMessage(string s, RunnerException re);
        void compilerMessage(string s);
        void compilerFileMessage(string s);
        void compilerFileMessage(string s, string filePath);
        void compilerFileExceptionMessage(string s, RunnerException re);
        void uploaderMessage(string s);
        void uploaderExceptionMessage(string s, RunnerException re);
    }
}
