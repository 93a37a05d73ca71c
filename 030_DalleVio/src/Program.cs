/*
 * Runs a command-line build tool: it parses the process arguments into a DalleVioArgs set,
 * optionally merges in more arguments read line by line from a file, then constructs a DalleVioer
 * with that set. It can then echo the arguments into the DalleVioer's message cache and write that
 * cache to a log beside the executable. The DalleVioer's error flags, or any exception, decide
 * whether the process exits with -1, waits for a key or continues. The close flags are read before
 * the try block so every exit path can use them.
 */
using System;
using System.IO;
using System.Text;
using Visual.Micro.Utils;

namespace DalleVio
{
    class Program
    {
        static DalleVioArgs vmArgs;

        static void Main(string[] args)
        {
            WindowsErrorMessageSupression.SuppressWindowsErrorDialogs();
            Console.OutputEncoding = Encoding.UTF8;
            vmArgs = new DalleVioArgs(args);
            bool errorClose = false;
            bool close = false;
            // Both the hyphen and the dot spellings are accepted, and a flag is set only when its
            // value equals the exact string "true".
            if (vmArgs.ContainsKey("builder-closeonerror") && vmArgs["builder-closeonerror"] == "true") { errorClose = true; }
            if (vmArgs.ContainsKey("builder.closeonerror") && vmArgs["builder.closeonerror"] == "true") { errorClose = true; }
            if (vmArgs.ContainsKey("builder-close") && vmArgs["builder-close"] == "true") { close = true; }
            if (vmArgs.ContainsKey("builder.close") && vmArgs["builder.close"] == "true") { close = true; }


            try
            {
                // Surrounding double quotes are stripped, so a quoted path such as "C:\a
                // b\args.txt" is checked by File.Exists without the quotes.
                string builder_args_file = vmArgs.get("builder.args_file").Trim(new char[] { '"' });
                if (!string.IsNullOrEmpty(builder_args_file))
                {
                    if (!File.Exists(builder_args_file))
                    {
                        Console.BackgroundColor = ConsoleColor.White;
                        Console.ForegroundColor = ConsoleColor.Red;
                        Console.Error.WriteLine("NOT FOUND: builder.args_file " + builder_args_file);
                        // With closeonerror the process exits with code -1; otherwise Main just
                        // returns, so a missing file is reported without any key prompt.
                        if (errorClose == true) { Environment.Exit(-1); }
                        return;
                    }
                    string[] lines = File.ReadAllLines(builder_args_file);
                    // The file's lines are added to the same argument set before the DalleVioer is
                    // constructed, so the DalleVioer receives them along with the command-line
                    // arguments.
                    vmArgs.Add(lines);
                }


                var dalleVioer = new DalleVioer(vmArgs);
                var outputCache = dalleVioer.BuilderMessageOutputCache;

                // Dump lines go both to the console and into the output cache, so they also appear
                // in the log written next.
                if (vmArgs.getBool("builder.dump_args"))
                {
                    outputCache.Add("# Command Args");
                    foreach (var kv in vmArgs)
                    {
                        var line = "# Arg: " + kv.Key + "=" + kv.Value;
                        Console.WriteLine(line);
                        outputCache.Add(line);
                    }
                }

                // The log is written before the error check, so a failed run still leaves its
                // cache on disk; a folder that can't be created is skipped without any message.
                if (vmArgs.getBool("builder.log"))
                {
                    string logFolder = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location) + "\\logs";
                    if (!Directory.Exists(logFolder))
                    {
                        try
                        {
                            Directory.CreateDirectory(logFolder);
                        }
                        catch { }
                    }
                    if (Directory.Exists(logFolder))
                    {
                        string logFile = logFolder + "\\vmBuilder.log";
                        try
                        {
                            // WriteAllLines replaces any earlier vmBuilder.log, so only the latest
                            // run is kept.
                            File.WriteAllLines(logFile, outputCache);
                        }
                        catch (Exception e)
                        {
                            Console.WriteLine("** Unable to write log: " + logFile + "\r\n" + e.ToString());
                        }
                    }
                }
                // Any one of the four flags counts as failure.
                if (dalleVioer.HasError || dalleVioer.hasCompileError || dalleVioer.hasLoaderError || dalleVioer.hasUploadError)
                {
                    Console.Error.Write("There was an error.");
                    if (errorClose == true) { Environment.Exit(-1); }
                    // Console.ReadKey throws when input is redirected, so the pause is only
                    // offered on an interactive console.
                    if (!Console.IsInputRedirected) { Console.WriteLine("Press any key to continue."); Console.ReadKey(); }
                    else { Console.WriteLine("Redirected Input - Continuing..."); }
                    return;
                }
            }
            catch (Exception e)
            {
                // Both the message and the full exception text go to stderr; the exit and pause
                // rules match the error-flag path.
                Console.Error.Write("The operation failed with exception: " + e.Message + "\r\n" + e.ToString());
                if (errorClose == true) { Environment.Exit(-1); }
                if (!Console.IsInputRedirected) { Console.WriteLine("Press any key to continue."); Console.ReadKey(); }
                else { Console.WriteLine("Redirected Input - Continuing..."); }
                return;
            }
            // On success, builder.close exits with code 0; otherwise the process pauses or
            // continues in the same way as on errors.
            if (close == true) { Environment.Exit(0); }
            if (!Console.IsInputRedirected) { Console.WriteLine("Press any key to continue."); Console.ReadKey(); }
            else { Console.WriteLine("Redirected Input - Continuing..."); }
        }
    }
}
