/*
 * Removes C and C++ comments from source text passed by reference and returns true on success.
 * stripComments delegates to the character state machine in CodeTextCommentStripper. That machine
 * walks the text line by line and carries into the next line whether a block comment is still
 * open. oldstripComments works differently: it first cuts line comments, then overwrites each
 * block comment with spaces so positions are kept. Both keep every newline, so line numbers in the
 * result match the input.
 */
using System;
using System.Resources;

namespace Visual.Micro.Utils
{
    class CodeTextManipluation
    {
        // Function to remove C comments
        public static bool stripComments(ref string sIn)
        {
            // The result has comments removed outright rather than padded, and it gains one
            // trailing newline.
            return CodeTextCommentStripper.cppCommentStripper(ref sIn);
        }

        // Function to remove C comments
        public static bool oldstripComments(ref string sIn)
        {
            // The line pass runs only when the text contains //.
            if (sIn.IndexOf("//") > -1)
            {
                //assumeing end of line comments cannot possible use block comment!
                string[] Lines = sIn.Split('\n');
                System.IO.StringWriter result = new System.IO.StringWriter();
                int n = 0;
                foreach (string line in Lines)
                {
                    // TrimEnd also removes a trailing carriage return, so CRLF text comes back
                    // with LF endings.
                    string linetemp = line.TrimEnd();
                    int index = linetemp.IndexOf("//");
                    int endBraceIndex = linetemp.IndexOf("*/");
                    if (!(endBraceIndex > index)) //we havent found the end of a block comment in this line. therefore we can process the comments as normal
                    {
                        // A line that starts with // becomes a single space rather than an empty
                        // line.
                        if (linetemp.IndexOf("//") == 0)
                            linetemp = " ";  //leave it so that it retains the same line position
                        if (linetemp.IndexOf("//") > -1)
                            linetemp = linetemp.Substring(0, linetemp.IndexOf("//"));
                    }
                    result.Write(linetemp);
                    if (n < Lines.Length - 1)
                        result.Write("\n");
                    n++;

                }
                sIn = result.ToString();
            }
             

            int startPos = -1;
            int endPos = -1;

            startPos = sIn.IndexOf("/*"); //will remove all block comments first 
            while(startPos >-1)
            {
                endPos = sIn.IndexOf("*/");
                if (endPos == -1)
                {
                    System.Windows.Forms.MessageBox.Show("Northwind IDE Debug: Unterminated comment in program source "+ sIn);
                    return false;
                }
                string s = sIn.Substring(startPos, endPos + 1 - (startPos - 1));
                string[] Lines = s.Split('\n');
                System.IO.StringWriter result = new System.IO.StringWriter();
                int n = 0;
                foreach (string line in Lines)
                {                   
                   
                        //leave it so that it retains the same line position
                        string replacementline = " ";
                        // Each line of the span becomes spaces of the same length, with a minimum
                        // of one space, and the newlines between lines are kept.
                        replacementline = replacementline.PadLeft(line.Length, ' ');
                        result.Write(replacementline);
                    
                    if (n < Lines.Length - 1)
                        result.Write("\n");
                    n++;

                }
                // Replace swaps every occurrence of the span text, not only the one just found.
                sIn = sIn.Replace(s, result.ToString());
                startPos = sIn.IndexOf("/*");
            }



            return true;
        }
    }


    class CodeTextCommentStripper
    {
        // Function to remove C comments
        internal static bool cppCommentStripper(ref string inputText)
        {
            // Runs cppLineCommentStripper over each line split at \n and feeds each line's
            // returned block-comment flag into the next. It writes \n after every line, so a\nb
            // becomes a\nb\n. Comment text is dropped, not replaced by spaces. Always returns
            // true; an unterminated block comment simply removes the rest of the text.
            System.IO.StringWriter result = new System.IO.StringWriter();

            string[] Lines = inputText.Split('\n');
            bool inMultiLineComment = false;
            for (int i = 0; i < Lines.Length; i++)
            {
                inMultiLineComment = cppLineCommentStripper(ref Lines[i], result, inMultiLineComment);
                result.Write("\n");
            }
            inputText = result.ToString();
            return true;

        }

        private enum states { code, slash, star1, star2, singleLineComment, multiLineComment, stringLiteral, escape };
        /**
        * returns <code>true</code> if the next line of input would also occur
        * within a multi-line comment.
        *
        * pump out the non-comment parts of the line to output.
        */
        private static bool cppLineCommentStripper(ref string inputTextLine, System.IO.StringWriter output, bool inMultiLineComment)
        {
            // Scans one line and writes its non-comment characters to output. It starts in
            // multiLineComment when the previous line ended inside a block comment.
            states state = (states)(inMultiLineComment ? states.multiLineComment : states.code);


            for (int i = 0; i < inputTextLine.Length; i++)
            {
                char c = inputTextLine[i];
                switch (state)
                {
                    case states.code:
                        switch (c)
                        {
                            case '/':
                                // The / is not written yet; the slash state writes it out if no
                                // comment follows.
                                state = CodeTextCommentStripper.states.slash;
                                break;
                            case '"':
                                state = CodeTextCommentStripper.states.stringLiteral;
                                output.Write(c);
                                break;
                            default:
                                output.Write(c);
                                break;
                        } // end switch
                        break;
                    case states.slash:
                        switch (c)
                        {
                            case '*':
                                state = CodeTextCommentStripper.states.star1;
                                break;
                            case '/':
                                state = CodeTextCommentStripper.states.singleLineComment;
                                break;
                            default:
                                state = CodeTextCommentStripper.states.code;
                                output.Write('/');
                                output.Write(c);
                                break;
                        } // end switch
                        break;

                    case states.star1:
                        if (c == '*')
                            state = CodeTextCommentStripper.states.star2;
                        else
                            state = CodeTextCommentStripper.states.multiLineComment;
                        break;

                    case states.star2:
                        if (c == '/')
                            state = CodeTextCommentStripper.states.code;
                        else if (c == '*')
                            state = CodeTextCommentStripper.states.star2;
                        else
                            state = CodeTextCommentStripper.states.multiLineComment;
                        break;
                    case states.singleLineComment:
                        // Reached on the first character after //. Returning here drops the rest
                        // of the line, and the result is false because a line comment never spans
                        // lines.
                        return false;  //ignore EOL comments
                    case states.multiLineComment:
                        if (c == '*')
                            state = CodeTextCommentStripper.states.star2;
                        break;
                    case states.stringLiteral:
                        switch (c)
                        {
                            case '"':
                                state = CodeTextCommentStripper.states.code;
                                break;
                            // A backslash makes the next character be written without being
                            // checked, so \" does not end the literal.
                            case '\\':
                                state = CodeTextCommentStripper.states.escape;
                                break;
                        } // end switch
                        output.Write(c);
                        break;

                    case states.escape:
                        state = CodeTextCommentStripper.states.stringLiteral;
                        output.Write(c);
                        break;
                } // end switch
            } // end for

            // The string state is not reported, so a literal left open at the end of a line does
            // not carry into the next line.
            return state == CodeTextCommentStripper.states.multiLineComment
                || state == CodeTextCommentStripper.states.star1
                || state == CodeTextCommentStripper.states.star2;
        } // end cppComments
    }
}
