/*
 * Declares two callback interfaces. One receives status, disassembly, builder, compiler and
 * uploader messages, some paired with a file or folder name or a RunnerException. The other has a
 * single message method.
 */
namespace Visual.Micro.TorneZaAPI.debug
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

	public interface MessageConsumer
	{
		void message(string s);
	}
}
