/*
 * Runs an external command and returns the text it wrote to standard error, one CRLF-terminated
 * line per line read. The first list element is the program and the rest become its arguments; the
 * command is echoed to the trace writer first. Standard output is not redirected. Any failure is
 * reported to the sketch editor and rethrown as a new exception.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace Visual.Micro.TorneZaAPI.Utils {

	static class IOProcessHelper {
		internal static String OnExecAsynchronouslyCapture(SketchBuilder sketch, List<String> commandList, StringWriter OutputTrace, bool verbose = false, bool MustSetWinPathForCommand = false) {

			SketchEditor sketchEditor = sketch.Editor;
			String capturedErrorOut = "";
			int exitCode = 0;

			String callingCommand = string.Join(" ", commandList.ToArray());
			OutputTrace.WriteLine(callingCommand);

			sketchEditor.RefreshDisplay();

			Process p = new Process();
			ProcessStartInfo pStartInfo = p.StartInfo;
			pStartInfo.CreateNoWindow = true;
			pStartInfo.ErrorDialog = false;
			// The program path has forward slashes turned into backslashes; an empty commandList
			// throws here.
			pStartInfo.FileName = commandList[0].Replace("/", "\\");
			pStartInfo.UseShellExecute = false;

			Visual.Micro.FileUtils.IOProcessUtils.SetOpSysPrefs(p, sketch.boardPreferences);

			// Arguments are joined with single spaces and no quoting, so an argument containing a
			// space becomes two; for ["gcc", "-E", "a.c"] this gives "-E a.c".
			String arguments = string.Join(" ", commandList.GetRange(1, commandList.Count - 1).ToArray());
			arguments = Visual.Micro.Utils.CompilerStringReplacer.deleteUnexpandedPropsFromString(arguments);

			if (verbose) {
				sketchEditor.PostStatusNotificationMessage(pStartInfo.FileName + " " + arguments);
			}

			pStartInfo.Arguments = arguments;
			if (MustSetWinPathForCommand) {
				if (!LibShared.AdjustProcessForArduino(sketchEditor.getBoardPreferences(), p))
					sketchEditor.PostStatusNotificationMessage("Unable to set win path for compiler: " + p.StartInfo.FileName);
			}

			pStartInfo.RedirectStandardOutput = false;
			pStartInfo.RedirectStandardError = true;

			try {
				Visual.Micro.FileUtils.IOProcessUtils.ForThisOs(pStartInfo);
				// p now refers to the started process rather than the Process created above.
				p = Process.Start(pStartInfo);
				// ReadLine returns null only once the process closes its error stream, so every
				// error line is read.
				String errLine;
				while ((errLine = p.StandardError.ReadLine()) != null)
					capturedErrorOut += errLine + "\r\n";

				// Stderr has already closed by this point, so this mostly waits for exit; if the
				// process is still running, Close frees the handle without stopping it.
				p.WaitForExit(5000); // wait 5 seconds then bail
				if (p.HasExited)
					exitCode = p.ExitCode;
				else
					p.Close();
			}
			catch (Exception ex) {
				if (verbose)
					sketchEditor.PostStatusNotificationMessage(ex.Message);

				sketchEditor.PostStatusNotificationMessage($"\tPreprocess: {pStartInfo.FileName} {pStartInfo.Arguments}");
				if (p != null) {
					p.Close();
				}

				// Only the original message is carried into the new exception.
				throw new Exception("Error running preprocessor recipes\r\n" + ex.Message);
			}

			return capturedErrorOut;
		}
	}
}
