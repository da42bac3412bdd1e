// Stand-in for PowerShell's parser, for a script of one command: the command name, then
// "-Name:value", "-Name value", switches and positional arguments; values bare, 'single-quoted'
// ('' is one quote) or "double-quoted" ("" or `" is one quote, `n `t `0 escapes), and $true, $false,
// $null. Anything more (pipes, statements, variables) is refused rather than run half-way.
using System;
using System.Collections.Generic;
using System.Text;

namespace System.Management.Automation.Runspaces
{
    sealed class CommandElement
    {
        public string ParameterName;   // set for "-Name" and "-Name:value"
        public bool HasColonValue;
        public object Value;           // the argument, or the colon value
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
            object name = line.ReadValue();
            if (!(name is string))
                throw new NotSupportedException("The PowerShell stand-in runs a script of one command.");
            line.Name = (string)name;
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
                        throw new ParameterBindingException(string.Format("Missing an argument for parameter '{0}'.", p.ParameterName));
                    p.HasColonValue = true;
                    p.Value = ReadValue();
                }
                return p;
            }
            return new CommandElement { Value = ReadValue() };
        }

        object ReadValue()
        {
            char c = text[pos];
            if (c == '\'')
                return ReadQuoted('\'');
            if (c == '"')
                return ReadQuoted('"');
            StringBuilder sb = new StringBuilder();
            while (pos < text.Length && !char.IsWhiteSpace(text[pos]))
            {
                c = text[pos];
                if ("|;&(){}@,<>\"'".IndexOf(c) >= 0)
                    throw new NotSupportedException(string.Format("The PowerShell stand-in does not run '{0}' in a script: {1}", c, text));
                if (c == '`' && pos + 1 < text.Length)
                    c = Escape(text[++pos]);
                sb.Append(c);
                pos++;
            }
            string word = sb.ToString();
            if (word.StartsWith("$"))
            {
                switch (word.ToLowerInvariant())
                {
                    case "$true": return true;
                    case "$false": return false;
                    case "$null": return null;
                }
                throw new NotSupportedException("The PowerShell stand-in has no variables: " + word);
            }
            return word;
        }

        string ReadQuoted(char quote)
        {
            StringBuilder sb = new StringBuilder();
            pos++;
            while (true)
            {
                if (pos >= text.Length)
                    throw new ParseException(string.Format("The string is missing the terminator: {0}.", quote));
                char c = text[pos++];
                if (c == quote)
                {
                    if (pos < text.Length && text[pos] == quote)
                    {
                        sb.Append(quote);
                        pos++;
                        continue;
                    }
                    return sb.ToString();
                }
                if (quote == '"' && c == '`' && pos < text.Length)
                    c = Escape(text[pos++]);
                else if (quote == '"' && c == '$')
                    throw new NotSupportedException("The PowerShell stand-in has no variables: " + text);
                sb.Append(c);
            }
        }

        static char Escape(char c)
        {
            switch (c)
            {
                case 'n': return '\n';
                case 't': return '\t';
                case 'r': return '\r';
                case '0': return '\0';
                default: return c;
            }
        }
    }
}
