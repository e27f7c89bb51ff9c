using System;
using System.Linq;
using System.Text;

namespace AutoGasLib
{
    /// <summary>
    /// A class to facilitate printing to 58mm thermal printer
    /// </summary>
    public class ThermalReport
    {
        /// <summary>
        /// Lines are split and joined on this single character, so it must match NEWLINE_CHR.
        /// </summary>
        public static string NEWLINE = "\n";
        public static char NEWLINE_CHR = '\n';

        /// <summary>
        /// Characters per printed line; Append wraps at this width.
        /// </summary>
        public static int LINEWIDTH = 32;

        // report type
        private ThermalReportType type;

        // storage
        private StringBuilder buffer;

        private StringBuilder currentLine;
		
        public ThermalReport(ThermalReportType type)
        {
            this.type = type;
            Clear(); // call clear
        }

        /// <summary>
        /// Clear and construct everything
        /// </summary>
        public void Clear()
        {
            buffer = new StringBuilder();
            currentLine = new StringBuilder();
        }

        /// <summary>
        /// Convert to string array
        /// </summary>
        /// <param name="appendNewLineChar"></param>
        /// <returns></returns>
        public string[] ToLines(bool appendNewLineChar)
        {
            // A buffer ending in a newline yields a trailing empty entry, and text still in
            // currentLine that was never flushed is not included.
            string[] lines = buffer.ToString().Split(NEWLINE_CHR);
            if (appendNewLineChar)
                for (int i = 0; i < lines.Length; i++)
                    lines[i] += NEWLINE;
            return lines;
        }

        /// <summary>
        /// Append new line (the posix/unix way)
        /// </summary>
        public void AppendLine()
        {
            Append(NEWLINE);
        }

        /// <summary>
        /// Append next line if current line is not empty
        /// </summary>
        public void AppendNextLine()
        {
            // Avoids blank lines when the current line is already empty, e.g. right after an
            // automatic wrap.
            if (Position < 1)
                return; // skip this: already empty
            Append(NEWLINE);
        }

        /// <summary>
        /// Add a new line after text
        /// </summary>
        /// <param name="text"></param>
        public void AppendLine(string text)
        {
            Append(text + NEWLINE);
        }

        /// <summary>
        /// Append text
        /// </summary>
        /// <param name="text"></param>
        public void Append(string text)
        {
            char[] chars = text.ToCharArray();
            for (int i = 0; i < chars.Length; i++)
                Append(chars[i]);
        }

        /// <summary>
        /// Right-aligns text, leaving two spare columns: with 10 characters on an empty line, 20
        /// spaces are added before it. Text that would overflow starts a new line first.
        /// </summary>
        public void AppendRight(string text)
        {
            int len_text = text.Length;
            int pos = currentLine.Length;

            if (len_text + pos > LINEWIDTH)
            {
                AppendNextLine();
                pos = currentLine.Length;
            }

            int diff = LINEWIDTH - pos - len_text - 2; // 2 for safety 

            for (int i = diff; i > 0; i--)
                Append(' ');

            Append(text);

            AppendNextLine();
        }

        public void AppendCenterLine(string text)
        {
            int len_text = text.Length;
            // Start column is half the width minus half the text length, e.g. 16 - 5 = 11 for a
            // 10-character text. Text of the full width or wider gets no padding.
            int pos_start =(int)( (int) (LINEWIDTH / 2.0) - (int) (len_text / 2.0) );
            if (pos_start > 0)
            {
                while (Position < pos_start)
                    Append(' ');
            }
            AppendLine(text);
        }

        /// <summary>
        /// Append a single character
        /// </summary>
        /// <param name="c"></param>
        public void Append(char c)
        {
            // simply stuffs everything in
            currentLine.Append(c);
            // A newline ends the line at once, so the width check below then sees an empty line.
            if (c == NEWLINE_CHR)
                FlushLine();

            // check current level
            if (currentLine.Length >= LINEWIDTH)
            {
                // complete line found
                currentLine.Append(NEWLINE_CHR);
                FlushLine();
            }

        }

        /// <summary>
        /// Finish the current line
        /// </summary>
        private void FlushLine()
        {
            buffer.Append(currentLine.ToString());
            currentLine.Length = 0;
        }

        public int Position
        {
            get
            {
                if (currentLine == null)
                    return 0;
                return currentLine.Length;
            }
        }

        public void AppendHLine()
        {
            AppendHLine('-');
        }

        /// <summary>
        /// Draws LINEWIDTH - 1 symbols so the rule never triggers the auto-wrap, then ends the
        /// line.
        /// </summary>
        public void AppendHLine(char symbol)
        {
            AppendNextLine();
            for (int i = 0; i < LINEWIDTH - 1; i++)
                Append(symbol);
            AppendLine();
        }

        public ThermalReportType Type
        {
            get { return type; }
            set { type = value; }
        }
    }
}
