using System;
using System.Collections.Generic;
using System.IO;
using System.Windows.Forms;

namespace Visual.Micro.Utils
{
    class StringUtils
    {
        public static bool stringContainsOneOf(string input, List<string> listOfStrings)
        {
            foreach (string str in listOfStrings)
            {
                if (input.Contains(str))
                {
                    return true;
                }
            }
            return false;
        }
    }

    class CodeTextManipluation
    {
        public static bool stripComments(ref String sIn)
        {
            return CodeTextCommentStripper.cppCommentStripper(ref sIn);
        }

        public static bool oldstripComments(ref String sIn)
        {
            int i1 = -1;
            int i2 = -1;

            // look for and replace single line comments first
            if (sIn.IndexOf("//") > -1)
            {
                string[] lines = sIn.Split('\n');
                StringWriter output = new StringWriter();
                int lnum = 0;
                foreach (string line in lines)
                {
                    string line_out = line.TrimEnd();
                    int j1 = line_out.IndexOf("//");
                    int j2 = line_out.IndexOf("*/");
                    if (!(j2 > j1))
                    {
                        // A line that starts with // is replaced by one space instead of an empty
                        // string.
                        if (line_out.IndexOf("//") == 0) line_out = " ";
                        if (line_out.IndexOf("//") > -1)
                            line_out = line_out.Substring(0, line_out.IndexOf("//"));
                    }
                    output.Write(line_out);
                    if (lnum < lines.Length - 1)
                        output.Write("\n");
                    lnum++;

                }
                sIn = output.ToString();
            }

            i1 = -1;
            i2 = -1;
            i1 = sIn.IndexOf("/*");
            while (i1 > -1)
            {
                // looking for multiLineComment
                i2 = sIn.IndexOf("*/");
                if (i2 == -1)
                {
                    MessageBox.Show("Helios Debug: Unterminated comment in program source " + sIn);
                    return false;
                }
                string a = sIn.Substring(i1, (i2 - (i1 - 1) + 1));
                string[] lines = a.Split('\n');
                StringWriter output = new StringWriter();
                int lnum = 0;
                foreach (string line in lines)
                {
                    string line_out = " ";
                    // PadLeft keeps the blanked text the same length as the comment line, so
                    // character positions on that line do not shift.
                    line_out = line_out.PadLeft(line.Length, ' ');
                    output.Write(line_out);
                    if (lnum < lines.Length - 1)
                        output.Write("\n");
                    lnum++;
                }
                // Replace changes every copy of the comment text, not only the first one found.
                sIn = sIn.Replace(a, output.ToString());
                i1 = sIn.IndexOf("/*");
            }
            return true;
        }

        // drop the lines of rawliteral( ... )rawliteral blocks so these don't confuse C++ parser
        public static bool stripStrings(ref String sIn)
        {
            return CodeTextCommentStripper.cppStringStripper(ref sIn);
        }
    }
    class CodeTextCommentStripper
    {
        enum states
        {
            code,                   // in code
            slash,                  // slash: state entered when code sees /, we know next char determines if this is a comment
            star1,                  // star1: state entered when /* is seen. 
            star2,                  // star 2: state entered when * is seen inside a comment
            singleLineComment,      // singleLineComment: state enter when second / is seen
            multiLineComment,       // multiLineComment /* inside a comment
            stringLiteral,          // stringLiteral inside quotes
            escape,                 // escape state, we just saw a backslash in the string literal
        }
        // states:
        //   CODE
        //       "\""                                -> stringLiteral
        //       "/"                                 -> slash
        //       EOF                                 -> END
        //       normally                            -> CODE
        //  slash
        //      "*"                                  -> star1
        //      "/"                                  -> singleLineComment
        //      EOF                                  -> END
        //      normally                             -> CODE
        //  star1
        //      EOF                                  -> END
        //      "*'                                  -> star2
        //      normally                             -> multiLineComment
        //  star2
        //      "/"                                  ->    CODE
        //      EOF                                  -> END
        //      "*"                                  -> star2
        //      normally                             -> multiLineComment
        //  singleLineComment
        //      "\n"                                 ->    CODE
        //      EOF                                  -> END
        //      normally                             -> singleLineComment
        //  multiLineComment
        //      "*"                                  -> star2
        //      EOF                                  -> END
        //      normally                             -> multiLineComment
        //  stringLiteral
        //      "\""                                 -> CODE
        //      "\\"                                 -> escape
        //      EOF                                  -> END
        //      normally                             -> stringLiteral
        //  escape
        //      EOF                                  -> END
        //      normally                             -> stringLiteral
        // 

        internal static bool cppCommentStripper(ref string inputText)
        {
            StringWriter output = new StringWriter();
            string[] lines = inputText.Split('\n');

            bool inMultiLineComment = false;
            int in_a_string = 0;

            for (int i = 0; i < lines.Length; ++i)
            {
                // The string state from the previous line is passed in and the updated state comes
                // back through the out parameter, so each line sees how the one before it ended.
                inMultiLineComment = cppLineCommentStripper(ref lines[i], output, inMultiLineComment, in_a_string, out in_a_string);
                // A newline is written after every line, including the last, so the result always
                // ends with one more '\n' than the input had.
                output.Write('\n');
                // A value of 2 means the line ended inside a double-quoted string and is carried
                // over; any other value, including an unclosed single quote, is reset so one stray
                // apostrophe cannot swallow the following lines.
                if (in_a_string < 2)  // not inside a comment
                {
                    in_a_string = 0;  // allow missing ' or "
                }
            }
            inputText = output.ToString();
            return true;
        }
        // strips comments from inputText
        // it does this a line at a time.
        // 
        // Set inMultiLineComment true if a line starts inside a multi-line comment. Returns true if the
        // line ends in a multi-line commnet
        //
        // output: actual text for the line
        // inString set true if a line starts inside a string. out Returns true if line finished inside a string
        //
        // also note that though strings generally exist with double quotes, e.g. "This is a string"
        // they can also exist with single quotes e.g. 'c' (single characters). Thus "can't ignore apostrophes"
        // is a possible string. there's a check to ensure inside string is compatable with the preceeding quote


        private static bool cppLineCommentStripper(ref string inputTextLine, StringWriter output, bool inMultiLineComment, int IsInString, out int inString)
        {
            inString = IsInString;
            states state = inMultiLineComment ? states.multiLineComment : states.code;

            for (int pos = 0; pos < inputTextLine.Length; pos++)
            {
                char ch = inputTextLine[pos];
                switch (state)
                {

                    case states.code:
                        switch (ch)
                        {
                            case '/':
                                // A slash that is the last character of the line, or that appears
                                // while inString is nonzero, cannot start a comment and is written
                                // as ordinary text.
                                if (inString == 0 && pos < inputTextLine.Length - 1)
                                {
                                    state = states.slash;
                                }
                                else
                                {
                                    state = states.stringLiteral;
                                    output.Write(ch);
                                }
                                break;

                            case '\"':
                                state = states.stringLiteral;
                                if (inString == 0)
                                {
                                    inString = 2;
                                }
                                else
                                {
                                    if (inString == 1)
                                    {
                                        // continue
                                    }
                                    else
                                    {
                                        // A double quote seen while inString is 1 keeps inString
                                        // at 1; the else branch only runs for other nonzero
                                        // values, and there it clears the count so a mixed pair
                                        // such as 'O"Reilley' does not leave the stripper stuck
                                        // inside a string.
                                        inString = 0;        // so 'O"Reilley' doesn't confuse things
                                    }
                                }
                                output.Write(ch);
                                break;

                            case '\'':
                                state = states.stringLiteral;
                                if (inString == 0)
                                {
                                    inString = 1;
                                }
                                else if (inString == 1)
                                {
                                    // A second single quote closes the single-quoted run, so an
                                    // apostrophe in "can't" does not open a string that never
                                    // ends.
                                    inString = 0;       // allow "can't ignore apostrophes"
                                }
                                else if (inString == 2)
                                {
                                    // just keep on goin' we're inside a string
                                }
                                output.Write(ch);
                                break;

                            case '\\':
                                state = states.escape;
                                output.Write(ch);
                                break;

                            default:
                                output.Write(ch);
                                break;
                        }
                        break;

                    case states.slash:
                        switch (ch)
                        {
                            case '*':
                                if (inString == 0)
                                {
                                    state = states.star1;
                                }
                                else
                                {
                                    output.Write(ch);
                                }
                                break;
                            case '/':
                                if (inString == 0)
                                {
                                    state = states.singleLineComment;
                                }
                                else
                                {
                                    output.Write(ch);
                                }
                                break;
                            default:
                                state = states.code;
                                // The slash was held back when entering the slash state, so it is
                                // written here together with the character that proved it was not
                                // a comment.
                                output.Write('/');
                                output.Write(ch);
                                break;
                        }
                        break;

                    case states.star1:
                        if (ch == '*')
                            state = states.star2;
                        else
                            state = states.multiLineComment;

                        break;

                    case states.star2:
                        if (ch == '/')
                        {
                            // end of multi-line comment detected
                            state = states.code;
                        }
                        else if (ch == '*')
                        {
                            state = states.star2;
                        }
                        else
                        {
                            state = states.multiLineComment;
                        }
                        break;

                    case states.singleLineComment:
                        // Reaching this state means the second slash was seen; with no open string
                        // the rest of the line is dropped and false is returned because no
                        // multi-line comment is open.
                        if (inString == 0)
                        {
                            // single line comment detected, the rest of the line is dropped
                            return false;
                        }
                        else
                        {
                            // this single line comment contains an unterminated string 
                            //   therefore we are still writing this line
                            //   and must ignore entire comment otherwise we'll be inside a string for the next line
                            inString = 0;  // reset - just allow it
                            output.Write(ch);
                        }
                        break;

                    case states.multiLineComment:
                        if (ch == '*')
                        {
                            state = states.star2;
                        }
                        break;

                    case states.stringLiteral:
                        switch (ch)
                        {
                            // A double quote always returns to code, but inString is cleared only
                            // when it was 2, so a single-quoted run stays open across it.
                            case '\"':
                                state = states.code;
                                if (inString == 2)
                                {
                                    inString = 0;
                                }
                                break;
                            case '\'':
                                if (inString == 1)
                                {
                                    inString = 0;
                                    state = states.code;
                                }
                                else if (inString == 2)
                                {
                                    // do nothing - we're inside a quote already so keep going
                                }
                                else
                                {
                                    // With inString at 0 a single quote ends the literal and
                                    // returns to code.
                                    state = states.code;
                                }
                                break;
                            case '\\':
                                state = states.escape;
                                break;
                        }
                        output.Write(ch);
                        break;

                    case states.escape:
                        // The character after a backslash is written unchanged and never ends the
                        // literal, so \" stays inside the string.
                        state = states.stringLiteral;
                        output.Write(ch);
                        break;
                }
            }
            return state == states.multiLineComment
                || state == states.star1
                || state == states.star2;

        }

        internal static bool cppStringStripper(ref string inputText)
        {
            StringWriter output = new StringWriter();
            string[] lines = inputText.Split('\n');

            bool inString = false;

            for (int i = 0; i < lines.Length; ++i)
            {
                inString = cppLineStringStripper(ref lines[i], output, inString);
            }
            inputText = output.ToString();
            return true;
        }

        private static bool cppLineStringStripper(ref string inputTextLine, StringWriter output, bool inMultiLineString)
        {
            // lines from rawliteral( up to )rawliteral are dropped, a closing ';' is kept
            if (inputTextLine.Contains("rawliteral("))
            {
                // The line containing rawliteral( is itself dropped, because the flag is set
                // before the line would be written.
                inMultiLineString = true;
            }
            if (!inMultiLineString)
            {
                output.WriteLine(inputTextLine);
            }

            // The closing check runs after the write decision, so a line with )rawliteral is
            // dropped as well; only a single ';' is written in its place.
            if (inputTextLine.Contains(")rawliteral"))
            {
                inMultiLineString = false;
                if (inputTextLine.Contains(";"))
                {
                    // Write rather than WriteLine is used here, so the ';' shares a line with
                    // whatever line is written next.
                    output.Write(";");
                }
            }
            return inMultiLineString;
        }
    }
}
