// Stand-in for PowerShell's parser, for a script of one command: the command name, then
// "-Name:value", "-Name value", switches and positional arguments; values bare or 'single-quoted'
// ('' is one quote). Anything more (pipes, statements, variables) is refused rather than run half-way.
using System;
using System.Collections.Generic;
using System.Text;

namespace System.Management.Automation.Runspaces
{
    sealed class CommandElement
    {
        public string ParameterName;   // set for "-Name" and "-Name:value"
        public bool HasColonValue;
        public string Value;           // the argument, or the colon value
    }

    sealed class CommandLine
    {
        public string Name;
        public readonly List<CommandElement> Elements = new List<CommandElement>();

        string text;
        int pos;

        public static CommandLine Parse(string script)
        {
            CommandLine line = new CommandLine { text = script ?? "" };
            line.SkipSpace();
            if (line.AtEnd)
                return line;
            line.Name = line.ReadValue();
            while (true)
            {
                line.SkipSpace();
                if (line.AtEnd)
                    return line;
                line.Elements.Add(line.ReadElement());
            }
        }

        bool AtEnd
        {
            get { return pos >= text.Length || text[pos] == '#'; }
        }

        void SkipSpace()
        {
            while (pos < text.Length && char.IsWhiteSpace(text[pos]))
                pos++;
        }

        CommandElement ReadElement()
        {
            if (text[pos] == '-' && pos + 1 < text.Length && (char.IsLetter(text[pos + 1]) || text[pos + 1] == '_'))
            {
                int start = ++pos;
                while (pos < text.Length && (char.IsLetterOrDigit(text[pos]) || text[pos] == '_'))
                    pos++;
                CommandElement p = new CommandElement { ParameterName = text.Substring(start, pos - start) };
                if (pos < text.Length && text[pos] == ':')
                {
                    pos++;
                    SkipSpace();
                    if (AtEnd)
                        throw new RuntimeException(string.Format("Missing an argument for parameter '{0}'.", p.ParameterName));
                    p.HasColonValue = true;
                    p.Value = ReadValue();
                }
                return p;
            }
            return new CommandElement { Value = ReadValue() };
        }

        string ReadValue()
        {
            // Only the ASCII apostrophe opens a quoted value here, whereas PowerShell also takes
            // the typographic single quotes as quotes; this stub reads them as ordinary characters
            // of a bare value.
            if (text[pos] == '\'')
                return ReadQuoted();
            int start = pos;
            while (pos < text.Length && !char.IsWhiteSpace(text[pos]))
            {
                if ("|;&(){}@,<>\"'`$".IndexOf(text[pos]) >= 0)
                    throw new NotSupportedException(string.Format("The PowerShell stand-in does not run '{0}' in a script: {1}", text[pos], text));
                pos++;
            }
            return text.Substring(start, pos - start);
        }

        string ReadQuoted()
        {
            StringBuilder sb = new StringBuilder();
            pos++;
            while (true)
            {
                if (pos >= text.Length)
                    throw new RuntimeException("The string is missing the terminator: '.");
                char c = text[pos++];
                if (c == '\'')
                {
                    if (pos < text.Length && text[pos] == '\'')
                    {
                        sb.Append(c);
                        pos++;
                        continue;
                    }
                    return sb.ToString();
                }
                sb.Append(c);
            }
        }
    }
}
