// Stand-in for the ADODB COM library: Stream, as the callers use it, a text buffer that a Command
// run with adExecuteStream fills (its FOR XML output) and that is then read with ReadText.
using System;
using System.Text;

namespace ADODB
{
    public class Stream
    {
        readonly StringBuilder text = new StringBuilder();
        int position;
        bool open;

        public StreamTypeEnum Type { get; set; } = StreamTypeEnum.adTypeText;

        public int State => open ? (int)ObjectStateEnum.adStateOpen : (int)ObjectStateEnum.adStateClosed;

        public void Open()
        {
            if (open)
                throw AdoError.Make(3705, "Operation is not allowed when the object is open.");
            open = true;
            text.Clear();
            position = 0;
        }

        public void Close()
        {
            RequireOpen();
            open = false;
        }

        public bool EOS
        {
            get { RequireOpen(); return position >= text.Length; }
        }

        // In bytes: the text is held as Unicode (two bytes a character).
        public int Size
        {
            get { RequireOpen(); return text.Length * 2; }
        }

        // NumChars characters from the current position; adReadAll (-1) reads to the end, adReadLine
        // (-2) to the next line break.
        public string ReadText(int NumChars = (int)StreamReadEnum.adReadAll)
        {
            RequireOpen();
            var rest = text.Length - position;
            int count;
            if (NumChars == (int)StreamReadEnum.adReadLine)
            {
                var end = text.ToString(position, rest).IndexOf("\r\n", StringComparison.Ordinal);
                count = end < 0 ? rest : end;
                var line = text.ToString(position, count);
                position += end < 0 ? count : count + 2;
                return line;
            }
            count = NumChars < 0 ? rest : Math.Min(NumChars, rest);
            var result = text.ToString(position, count);
            position += count;
            return result;
        }

        // Command.Execute with adExecuteStream: the output is written and the stream is read from its start.
        internal void Write(string output)
        {
            RequireOpen();
            text.Append(output);
            position = 0;
        }

        void RequireOpen()
        {
            if (!open)
                throw AdoError.Make(3704, "Operation is not allowed when the object is closed.");
        }
    }

    // Only its type is used (016 Utility.Main.ProvideCustomLicenseContext registers a licence key
    // for it); no member of a Record is called.
    public class Record
    {
    }
}
