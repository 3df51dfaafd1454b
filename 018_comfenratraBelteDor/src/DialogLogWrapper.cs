/*
 * Writes levelled, timestamped log lines to a file chosen by a configuration field. The
 * constructor takes the path from the field, creates the folder, empties the file, and reads an
 * optional LogLevel attribute. Each public Write method checks Enabled and its own level
 * threshold, then adds the calling type and method name. It passes the text to WriteLogMessage,
 * which appends one UTC line per call. File errors never reach callers; a failed setup just turns
 * logging off.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Reflection;

namespace com.fenratra.BelteDor
{
    public class DialogLogWrapper
    {
        public DialogLogWrapper()
        {
        }

        public DialogLogWrapper(XPlmComDataTypes.IField logfile)
        {
            // A null field gives a null path, so the blank check below disables logging without
            // touching the file system.
            FilePath = logfile?.StringValue;
            if (string.IsNullOrWhiteSpace(FilePath))
            {
                Enabled = false;
                return;
            }
            try
            {
                if (!Directory.Exists(Path.GetDirectoryName(FilePath)))
                {
                    Directory.CreateDirectory(Path.GetDirectoryName(FilePath));
                }

                // Opening without append truncates any existing file, so each new wrapper starts
                // with an empty log.
                using (StreamWriter writer = new StreamWriter(FilePath))
                {
                    writer.Flush();
                    writer.Close();
                }
                Enabled = true;
                // If the attribute is missing or not numeric, Level keeps its default of 1000; for
                // example "150" passes info, warning and error but not debug.
                if (int.TryParse(logfile.Attributes?.getItemByName2("LogLevel"), out int level))
                {
                    Level = level;
                }
            }
            catch (Exception)
            {
                // Any failure while creating the folder or file leaves the wrapper disabled
                // instead of throwing.
                Enabled = false;
            }
        }

        public void WriteDebug(string aLogMessage)
        {
            if (!Enabled)
            {
                return;
            }
            if (Level < 300)
            {
                return;
            }
            // Frame 1 is the caller of WriteDebug, so the line names that method, e.g. "DEBUG -->
            // [Form::Load] - text".
            StackFrame frame = new StackTrace().GetFrame(1);
            MethodBase method = frame.GetMethod();
            WriteLogMessage($"DEBUG --> [{method.ReflectedType.Name}::{method.Name}] - {aLogMessage}");
        }

        public void WriteInfo(string aLogMessage)
        {
            if (!Enabled)
            {
                return;
            }
            if (Level < 100)
            {
                return;
            }
            StackFrame frame = new StackTrace().GetFrame(1);
            MethodBase method = frame.GetMethod();
            WriteLogMessage($"INFO --> [{method.ReflectedType.Name}::{method.Name}] - {aLogMessage}");
        }

        public void WriteWarning(string aLogMessage)
        {
            if (!Enabled)
            {
                return;
            }
            // Warnings need Level 10 or more, so a level of 5 still passes errors but drops
            // warnings, info and debug.
            if (Level < 10)
            {
                return;
            }
            StackFrame frame = new StackTrace().GetFrame(1);
            MethodBase method = frame.GetMethod();
            WriteLogMessage($"WARNING --> [{method.ReflectedType.Name}::{method.Name}] - {aLogMessage}");
        }

        /// <summary>
        /// Errors have no level threshold; only Enabled can suppress them.
        /// </summary>
        public void WriteError(string aLogMessage)
        {
            if (!Enabled)
            {
                return;
            }
            StackFrame frame = new StackTrace().GetFrame(1);
            MethodBase method = frame.GetMethod();
            WriteLogMessage($"ERROR --> [{method.ReflectedType.Name}::{method.Name}] - {aLogMessage}");
        }

        private void WriteLogMessage(string aLogMessage)
        {
            try
            {
                if (!Enabled)
                {
                    return;
                }
                // The file is reopened in append mode for every message, so no handle stays open
                // between calls.
                using (StreamWriter writer = new StreamWriter(FilePath, true))
                {
                    // The time is UTC with millisecond precision, giving lines like "2000-01-31
                    // 13:05:09.042: INFO --> ...".
                    writer.WriteLine($"{DateTime.UtcNow.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)}: {aLogMessage}");
                    writer.Flush();
                    writer.Close();
                }
            }
            catch (Exception)
            {
            }
        }

        public bool Enabled { get; set; }

        /// <summary>
        /// The default of 1000 is above every threshold, so an unconfigured level logs all four
        /// kinds.
        /// </summary>
        public int Level { get; set; } = 1000;

        public string FilePath { get; set; }
    }
}
