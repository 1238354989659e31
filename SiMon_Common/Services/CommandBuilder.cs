/*
 * Builds a command line in one shared StringBuilder through chained calls, each returning the same
 * instance, and GetCommand returns the text built so far. AppendCommand, AppendSwitch and
 * AppendProperty each end with a space.
 */
using System.Diagnostics;
using System.Text;

namespace SiMon_Common.Services
{
    public class CommandBuilder
    {
        public StringBuilder Builder { get; } = new();

        public string GetCommand()
        {
            return Builder.ToString();
        }

        public CommandBuilder AppendCommand(string command)
        {
            Builder.Append(command)
                .Append(' ');

            return this;
        }

        public CommandBuilder AppendSwitch(string @switch)
        {
            Builder.Append(@switch)
                .Append(' ');

            return this;
        }

        public CommandBuilder AppendProperty(string flag, string value)
        {
            Debug.Assert(string.IsNullOrWhiteSpace(value) is false);
            Builder.Append(flag)
                .Append(' ');

            // A value holding a space or double quote is wrapped in quotes, and every inner quote
            // is escaped with a backslash either way; for flag -m and value a "b" the output is -m
            // "a \"b\"" followed by a space.
            bool needsQuotes = value.Contains(' ') || value.Contains('"');
            if (needsQuotes)
            {
                Builder.Append('"');
            }

            Builder.Append(value.Replace("\"", "\\\""));

            if (needsQuotes)
            {
                Builder.Append('"');
            }

            Builder.Append(' ');

            return this;
        }

        /// <summary>
        /// Append and AppendLine add no trailing space, so callers must supply the spacing around
        /// them.
        /// </summary>
        public CommandBuilder Append<T>(T value)
        {
            Builder.Append(value);

            return this;
        }

        public CommandBuilder AppendLine(string value)
        {
            Builder.AppendLine(value);

            return this;
        }

    }
}
