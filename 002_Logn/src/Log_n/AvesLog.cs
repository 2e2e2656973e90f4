/*
 * Sets up the log from settings under a current-user registry key, keeping the default for each
 * value that is absent. It then turns the configured path into a folder, creates that folder and
 * opens the log file through the inherited Open. When both the enabled and auto-off bits are set,
 * a stored cutoff stamp can clear the enabled bit, both here and in the registry, before the file
 * is opened. AvesLogInstance_c holds one shared instance. Until logInit runs on it, its flags are
 * zero, so Append on it is skipped and returns LOG_OK.
 */
using ConfigurazioneSql_n;
using Microsoft.Win32;
using System;
using System.Data;
using System.IO;
using System.Linq;

namespace Log_n
{
    public class AvesLog : log2File
    {
        String m_logPath;

        public String logPath
        {
            get { return m_logPath; }
        }

        public Int32 logInit()
        {
            return logInit("AvesNetLog");
        }

        public Int32 logInit(String logBaseFileName)
        {
            int res;
            LogCfg_s logCfg = new LogCfg_s();
            logCfg.SetDefault();

            /* Read cfg from the current user's registry */
            RegistryKey sqlKey = Registry.CurrentUser.OpenSubKey(@"Software\Braranex\Aves\Sql", true);
            object valueReg;

            // The key is opened writable because the auto-off step may write SqlLogFlags back.
            // When the key is missing, every setting keeps its default.
            if (sqlKey != null)
            {
                valueReg = sqlKey.GetValue("SqlLogLevel");
                if (valueReg != null)
                {
                    // The unboxing cast requires a DWORD value; a value of another registry type
                    // throws InvalidCastException.
                    logCfg.level = (Int32)valueReg;
                }
                valueReg = sqlKey.GetValue("SqlLogFlags");
                if (valueReg != null)
                {
                    logCfg.flags = (Int32)valueReg;
                }
                valueReg = sqlKey.GetValue("SqlLogKeepDays");
                if (valueReg != null)
                {
                    logCfg.keepDays = (Int32)valueReg;
                }
                valueReg = sqlKey.GetValue("SqlLogSizeLimitLines");
                if (valueReg != null)
                {
                    logCfg.sizeLimitLines = (Int32)valueReg;
                }
                valueReg = sqlKey.GetValue("SqlLogPath");
                if (valueReg != null)
                {
                    logCfg.path = (String)valueReg;
                }
            }

            String curDir;
            int nc;
            // Example: with current folder C:\App\Bin.Net and path .\Log, the folder ends with
            // net, so its last component is dropped and the log goes to C:\App\Log.
            if (logCfg.path.StartsWith("./") ||
                logCfg.path.StartsWith(@".\"))
            {
                curDir = Environment.CurrentDirectory;
                if (curDir.ToLower().EndsWith("net") || curDir.ToLower().EndsWith("net.test"))
                {
                    nc = curDir.LastIndexOf("\\");
                    if (nc > 0)
                    {
                        curDir = curDir.Substring(0, nc);
                    }
                }
                m_logPath = curDir + @"\" + logCfg.path.Substring(2);
            }
            else if (logCfg.path.StartsWith("../") ||
                logCfg.path.StartsWith(@"..\"))
            {
                // Parent-relative paths drop the current folder's last component and the path's
                // three leading characters, so C:\App\Bin with ..\Logs gives C:\App\Logs.
                curDir = Environment.CurrentDirectory;
                nc = curDir.LastIndexOf("\\");
                if (nc > 0)
                {
                    curDir = curDir.Substring(0, nc);
                }
                m_logPath = curDir + @"\" + logCfg.path.Substring(3);
            }
            else
            {
                m_logPath = logCfg.path;
            }

            try
            {
                Directory.CreateDirectory(m_logPath);
            }
            catch
            {
                if (sqlKey != null)
                {
                    sqlKey.Close();
                }
                // Failure to create the folder ends setup before any file is opened.
                return LOG_OPEN_ERROR;
            }

            if ((logCfg.flags & (LogCfg_s.LOGCFG_LOG_ENABLED | LogCfg_s.LOGCFG_AUTO_OFF)) == (LogCfg_s.LOGCFG_LOG_ENABLED | LogCfg_s.LOGCFG_AUTO_OFF))
            {
                String cTimeStamp, cNow;
                Object valueObj;

                if (sqlKey != null)
                {
                    // Stamps are yyyyMMddHHmm strings of equal width, so the string comparison
                    // follows time order. With no stored stamp the cutoff is now, which disables
                    // logging at once.
                    valueObj = sqlKey.GetValue("SqlLogAutoOffDate");
                    if (valueObj != null)
                    {
                        cTimeStamp = (String)valueObj;
                    }
                    else
                    {
                        DateTime dt = System.DateTime.Now;
                        cTimeStamp = dt.ToString("yyyyMMddHHmm");
                    }
                }
                else
                {
                    DateTime dt = System.DateTime.Now;
                    cTimeStamp = dt.ToString("yyyyMMddHHmm");
                }

                cNow = DateTime.Now.ToString("yyyyMMddHHmm");
                if (cTimeStamp.CompareTo(cNow) <= 0)
                {
                    // Clearing the bit in logCfg.flags makes the later Open return LOG_OK without
                    // a file. Writing it back keeps later runs disabled too.
                    logCfg.flags &= ~(LogCfg_s.LOGCFG_LOG_ENABLED);
                    valueReg = logCfg.flags;
                    try
                    {
                        if (sqlKey != null)
                        {
                            sqlKey.SetValue("SqlLogFlags", valueReg);
                        }
                    }
                    catch
                    {
                        throw new Exception("Errore in scrittura registry");
                    }
                }
            }

            if (sqlKey != null)
            {
                sqlKey.Close();
            }

            res = Open(m_logPath, logBaseFileName, logCfg.level, logCfg.flags, logCfg.keepDays, logCfg.sizeLimitLines, ';');
            if (res == LOG_OK)
            {
                // Level 9999 passes any configured threshold up to 9999, and -1 leaves the
                // profiler column empty.
                Append(9999, -1, "DEBUG", "logInit", res, "", "checkPoint");
            }
            return res;
        }
    }

    public static class AvesLogInstance_c
    {
        public static AvesLog m_gLog = new AvesLog();

        public static AvesLog gLog
        {
            get
            {
                AvesLog gLoc;
                // The lock covers only reading the reference; it does not serialize writes made
                // through the returned instance.
                lock (m_gLog)
                {
                    gLoc = m_gLog;
                }
                return gLoc;
            }
        }
    }

}
