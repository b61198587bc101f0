// ClassLog: the log writer that kabucomRTD and ObtaTra (through its reference on kabucomRTD) share, on log4net.
// One instance per process; lines go to <temp folder>/<assembly name>.log while logging is active.
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.CompilerServices;
using log4net;
using log4net.Appender;
using log4net.Layout;
using log4net.Repository.Hierarchy;

namespace kabucomRTD
{
    public class ClassLog
    {
        /// <summary>
        /// Guards only the creation of the single instance in GetInstance; the five log methods
        /// take no lock of their own.
        /// </summary>
        private static readonly object m_lock = new object();
        private static ClassLog m_instance;
        /// <summary>
        /// This flag is static and starts true, so lines are written until SetActive(false) is
        /// called. After that call, every log call made through the instance is dropped.
        /// </summary>
        private static bool m_active = true;
        private readonly ILog m_log;

        private ClassLog()
        {
            string name = typeof(ClassLog).Assembly.GetName().Name;
            // The cast assumes the repository for this assembly is a log4net Hierarchy, which is
            // log4net's default repository type.
            Hierarchy hierarchy = (Hierarchy)LogManager.GetRepository(typeof(ClassLog).Assembly);
            // Skipping this block when the repository is already configured keeps any existing
            // setup and avoids adding a second file appender.
            if (!hierarchy.Configured)
            {
                PatternLayout layout = new PatternLayout("%date [%thread] %-5level %message%newline");
                layout.ActivateOptions();
                FileAppender appender = new FileAppender();
                appender.File = Path.Combine(Path.GetTempPath(), name + ".log");
                appender.AppendToFile = true;
                // MinimalLock holds the file open only while each line is written, so the file is
                // not kept locked between writes.
                appender.LockingModel = new FileAppender.MinimalLock();
                appender.Layout = layout;
                appender.ActivateOptions();
                hierarchy.Root.AddAppender(appender);
                // Level.All lets every level through, so the only filtering left is the SetActive
                // flag.
                hierarchy.Root.Level = log4net.Core.Level.All;
                hierarchy.Configured = true;
            }
            m_log = LogManager.GetLogger(typeof(ClassLog).Assembly, name);
        }

        public static ClassLog GetInstance()
        {
            lock (m_lock)
            {
                if (m_instance == null)
                {
                    m_instance = new ClassLog();
                }
                return m_instance;
            }
        }

        public static void SetActive(bool active)
        {
            m_active = active;
        }

        /// <summary>The source file of the line that reads it (empty where no debug symbols are at hand).</summary>
        public string ThisSourceFile
        {
            // NoInlining keeps this getter as its own stack frame. That makes frame 1 the code
            // that read the property; if the getter were inlined, frame 1 would point one call too
            // high.
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return new StackFrame(1, true).GetFileName() ?? ""; }
        }

        /// <summary>The line number of the line that reads it (0 where no debug symbols are at hand).</summary>
        public int ThisLine
        {
            [MethodImpl(MethodImplOptions.NoInlining)]
            get { return new StackFrame(1, true).GetFileLineNumber(); }
        }

        /// <summary>
        /// Passing ThisSourceFile and ThisLine as file and line makes a call record its own
        /// location.
        /// </summary>
        public void Debug(string message, string where = "", string file = "", int line = 0)
        {
            if (m_active) m_log.Debug(Format(message, where, file, line));
        }

        public void Info(string message, string where = "", string file = "", int line = 0)
        {
            if (m_active) m_log.Info(Format(message, where, file, line));
        }

        public void Warn(string message, string where = "", string file = "", int line = 0)
        {
            if (m_active) m_log.Warn(Format(message, where, file, line));
        }

        public void Error(string message, string where = "", string file = "", int line = 0)
        {
            if (m_active) m_log.Error(Format(message, where, file, line));
        }

        public void Fatal(string message, string where = "", string file = "", int line = 0)
        {
            if (m_active) m_log.Fatal(Format(message, where, file, line));
        }

        /// <summary>
        /// Example: Format("start", "Init", "C:\\src\\A.cs", 42) gives "[Init] start (A.cs:42)".
        /// With where and file both empty, the message is returned unchanged. When a file is given,
        /// a line of 0 is still printed.
        /// </summary>
        private static string Format(string message, string where, string file, int line)
        {
            string text = string.IsNullOrEmpty(where) ? message : "[" + where + "] " + message;
            if (!string.IsNullOrEmpty(file))
            {
                text += " (" + Path.GetFileName(file) + ":" + line + ")";
            }
            return text;
        }
    }
}
