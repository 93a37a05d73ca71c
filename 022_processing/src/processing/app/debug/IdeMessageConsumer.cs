/*
 * Callback contract for an IDE to receive status, disassembly, builder, compiler and uploader
 * messages. Some methods also carry a file or folder name, or a RunnerException for the step that
 * failed.
 */
namespace processing.app.debug
{
    public interface IdeMessageConsumer
    {
        void statusMessage(string s);
        void disassemblyViewResult(string s);
        void disassemblyViewResult(string s,string fileOrpath);

        void builderMessage(string s);
        void builderFolderMessage(string s, string pn);
        void builderFileMessage(string s, string fn);
        void builderFileExceptionMessage(string s, RunnerException re);

        void compilerMessage(string s);
        void compilerFileMessage(string s);
        void compilerFileExceptionMessage(string s, RunnerException re);

        void uploaderMessage(string s);
        void uploaderExceptionMessage(string s, RunnerException re);
    }
}
