/*
 * Writes separator-delimited log lines to a UTF-8 file. Open stores the settings, may delete old
 * logs, builds the file name from the flags, opens the writer in append mode and writes a header
 * row. Append and Dump first ask WriteEnabled whether logging is on, the level passes and a file
 * is open. _Append then writes the optional columns turned on by flags (log ID, timestamp, global
 * counter, profiler), followed by six fixed fields with separators and line breaks replaced. With
 * LIMIT_FILE_SIZE, reaching the line limit moves the file to a single backup and reopens the same
 * name.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace Log_n
{
    public class log2File
    {
        public const int LOG_OK = 0;
        public const int LOG_OPEN_ERROR = 1;
        public const int LOG_FILE_NOT_OPEN = 2;
        public const int LOG_READ_ERROR = 3;
        public const int LOG_WRITE_ERROR = 4;
        public const int LOG_NOMEM_ERROR = 5;
        public const int LOG_LEVEL_SKIP = 6;

        public const int LOGCFG_LOG_ENABLED = 0x00000001;
        public const int LOGCFG_OPEN_NEW_FILE_TIMESTAMP = 0x00000002;
        public const int LOGCFG_OPEN_NEW_FILE_PID = 0x00000004;
        public const int LOGCFG_FLUSH = 0x00000008;
        public const int LOGCFG_DELETE_OLD_LOGS = 0x00000010;
        public const int LOGCFG_LIMIT_FILE_SIZE = 0x00000020;
        public const int LOGCFG_AUTO_OFF = 0x00000040;
        public const int LOGCFG_OPEN_NEW_FILE_TIMESTAMP2 = 0x00000080;
        public const int LOGCFG_APPEND_SAME_FILE = 0x00000100;

        public const int LOGCFG_TIMESTAMP = 0x00010000;
        public const int LOGCFG_HEADER = 0x00020000;
        public const int LOGCFG_LOG_ID = 0x00040000;
        public const int LOGCFG_PROFILER = 0x00080000;
        public const int LOGCFG_DUMP = 0x00100000;
        public const int LOGCFG_GLOBALCOUNTER = 0x00200000;
        /// <summary>
        /// 0x00030036 sets OPEN_NEW_FILE_TIMESTAMP, OPEN_NEW_FILE_PID, DELETE_OLD_LOGS,
        /// LIMIT_FILE_SIZE, TIMESTAMP and HEADER, but not LOG_ENABLED. Open substitutes it when
        /// given negative flags.
        /// </summary>
        public const int LOGCFG_DEFAULT = 0x00030036;

        private const int LOGCFG_DELETE_OLD_LOGS_QT_DAYS = 21;
        private const int LOGCFG_LIMIT_FILE_SIZE_LINES = 1000;

        /// <summary>
        /// Null whenever no file is open; WriteEnabled relies on this.
        /// </summary>
        private StreamWriter m_fh;
        private Int32 m_level;
        private Int32 m_flags;
        private Char m_sep;
        private String m_fName;
        /// <summary>
        /// The single backup used by limitFileSize: the log name plus -1.csv, for example
        /// AvesNetLog.csv-1.csv.
        /// </summary>
        private String m_fNameTmp;
        /// <summary>
        /// Counts lines written since the last successful rotation; only limitFileSize resets it.
        /// </summary>
        private Int32 m_qtLogLines;
        private Int32 m_MaxqtLogLines;
        private Int32 m_delOldLogsDays;
        /// <summary>
        /// Incremented on every _Append and not reset by Open, so IDs continue across reopening.
        /// </summary>
        private Int32 m_logID;

        /// <summary>
        /// Slot 0 serves the profiler column and slot 1 the global counter column.
        /// </summary>
        counter_c cnt;

        public Int32 Flags { get { return m_flags; } }


        public log2File()
        {
            m_fh = null;
            m_level = 0;
            m_flags = 0;
            m_sep = ';';
            m_fName = null;
            m_fNameTmp = null;
            m_logID = 0;
            m_delOldLogsDays = LOGCFG_DELETE_OLD_LOGS_QT_DAYS;
            m_qtLogLines = 0;
            m_MaxqtLogLines = LOGCFG_LIMIT_FILE_SIZE_LINES;

            cnt = new counter_c();
            // Slot 1 is never started, so after this reset its start stays 0 and the global
            // counter column shows the raw counter value.
            cnt.initCounters(out _, out _, out _);
        }

        public void Dispose()
        {
            Close();
        }

        /// <summary>
        /// Formats 1 and 2 end with the separator because they fill a column. Formats 0, 10 and 11
        /// have none because they go into file names. Other values give an empty string.
        /// </summary>
        private void getTimeStamp(Int32 tFormat, out String strTimeStamp)
        {
            switch (tFormat)
            {
                case 2:     // yyyy/MM/dd HH:mm:ss.fff
                    strTimeStamp = string.Format("{0:yyyy/MM/dd HH:mm:ss.fff}", System.DateTime.Now) + m_sep;
                    break;
                case 1:     // yyyy/MM/dd HH:mm:ss
                    strTimeStamp = string.Format("{0:yyyy/MM/dd HH:mm:ss}", System.DateTime.Now) + m_sep;
                    break;
                case 0:     // yyyyMMddHHmmss
                    strTimeStamp = string.Format("{0:yyyyMMddHHmmss}", System.DateTime.Now);
                    break;
                case 10:    // yyyyMMdd
                    strTimeStamp = string.Format("{0:yyyyMMdd}", System.DateTime.Now);
                    break;
                case 11:    // yyyyMM
                    strTimeStamp = string.Format("{0:yyyyMM}", System.DateTime.Now);
                    break;
                default:
                    strTimeStamp = "";
                    break;
            }
        }

        private void getPid(out String strPid)
        {
            strPid = System.Diagnostics.Process.GetCurrentProcess().Id.ToString();
        }

        public Int32 Open(String path, String fileName, Int32 level, Int32 flags, Int32 logKeepQtDays, Int32 logLimitSizeLines, Char sep)
        {
            // A placeholder file name is added so GetDirectoryName returns the folder itself, with
            // or without a trailing slash; any folder in fileName is dropped. Example: C:\Logs and
            // AvesNetLog give C:\Logs\AvesNetLog.csv, with .csv used when fileName has no
            // extension.
            String fullFileName = path;
            if (!fullFileName.EndsWith("\\") &&
                !fullFileName.EndsWith("/"))
            {
                fullFileName = fullFileName + "\\";
            }
            fullFileName += "$$fname$$.csv";
            String dirName = Path.GetDirectoryName(fullFileName);
            String nameWOExt = Path.GetFileNameWithoutExtension(fileName);
            String extChars = Path.GetExtension(fileName);

            if (extChars.Length == 0)
            {
                extChars = ".csv";
            }

            fullFileName = dirName + "\\" + nameWOExt + extChars;

            return Open(fullFileName, level, flags, logKeepQtDays, logLimitSizeLines, sep);
        }

        public Int32 Open(String fullFileName, Int32 level, Int32 flags, Int32 logKeepQtDays, Int32 logLimitSizeLines, Char sep)
        {
            // Settings are stored before the enabled check. A call without LOG_ENABLED therefore
            // still turns writing off through WriteEnabled, even though it returns LOG_OK without
            // opening or closing a file.
            m_level = level;
            m_flags = flags;
            m_delOldLogsDays = logKeepQtDays;
            m_MaxqtLogLines = logLimitSizeLines;
            m_sep = sep;

            if (m_flags < 0)
            {
                m_flags = LOGCFG_DEFAULT;   // == default flags
            }
            if (m_delOldLogsDays < 0)
            {
                m_delOldLogsDays = LOGCFG_DELETE_OLD_LOGS_QT_DAYS;
            }
            if (m_MaxqtLogLines < 0)
            {
                m_MaxqtLogLines = LOGCFG_LIMIT_FILE_SIZE_LINES;
            }


            if ((m_flags & LOGCFG_LOG_ENABLED) == 0)
            {
                return LOG_OK;
            }

            // Old logs are deleted before the new file exists, matching the base name followed by
            // any suffix.
            if ((flags & LOGCFG_DELETE_OLD_LOGS) != 0)
            {
                deleteOldLogs(fullFileName, m_delOldLogsDays);
            }

            // Close runs before the new writer is created, so the earlier writer is released
            // first.
            Close(); // just in case...

            String strTS, strPid, nFilename, finalName;
            String dirName, nameWOExt, extChars;


            // Name rules: TIMESTAMP alone adds _yyyyMMddHHmmss, TIMESTAMP2 alone adds _yyyyMM, and
            // both add _yyyyMMdd. PID adds the process ID, joined by another underscore after a
            // stamp. Example with PID only and process 1234: AvesNetLog_1234.csv.
            if ((m_flags & (LOGCFG_OPEN_NEW_FILE_TIMESTAMP | LOGCFG_OPEN_NEW_FILE_TIMESTAMP2 | LOGCFG_OPEN_NEW_FILE_PID)) != 0)
            {
                // NEW FILE:

                dirName = Path.GetDirectoryName(fullFileName);
                nameWOExt = Path.GetFileNameWithoutExtension(fullFileName);
                extChars = Path.GetExtension(fullFileName);
                nFilename = nameWOExt + "_";

                switch (m_flags & (LOGCFG_OPEN_NEW_FILE_TIMESTAMP | LOGCFG_OPEN_NEW_FILE_TIMESTAMP2))
                {
                    case LOGCFG_OPEN_NEW_FILE_TIMESTAMP:
                        getTimeStamp(0, out strTS);
                        nFilename += strTS;
                        break;
                    case LOGCFG_OPEN_NEW_FILE_TIMESTAMP2:
                        getTimeStamp(11, out strTS);
                        nFilename += strTS;
                        break;
                    case LOGCFG_OPEN_NEW_FILE_TIMESTAMP | LOGCFG_OPEN_NEW_FILE_TIMESTAMP2:
                        getTimeStamp(10, out strTS);
                        nFilename += strTS;
                        break;
                    default:
                        // no Timestamp
                        break;
                }
                if (((m_flags & (LOGCFG_OPEN_NEW_FILE_TIMESTAMP | LOGCFG_OPEN_NEW_FILE_TIMESTAMP2)) != 0) &&
                    ((m_flags & LOGCFG_OPEN_NEW_FILE_PID) != 0))
                {
                    nFilename += "_";
                }
                if ((m_flags & LOGCFG_OPEN_NEW_FILE_PID) != 0)
                {
                    getPid(out strPid);
                    nFilename += strPid;
                }
                finalName = dirName + "\\" + nFilename + extChars;

                // With APPEND_SAME_FILE, an existing file of that name is kept and written to.
                if ((m_flags & LOGCFG_APPEND_SAME_FILE) == 0)
                {
                    // If the name exists, tries suffixes 'A' to 'Z' ('@' + 1..26). The loop does
                    // not stop once a free name is found, so every later pass checks the name just
                    // picked and moves on if that one also exists.
                    for (int j = 1; j <= 26; j++)
                    {
                        if (File.Exists(finalName))
                        {
                            finalName = dirName + "\\" + nFilename + (char)('@' + j) + extChars;
                        }
                    }
                }

            }
            else
            {
                // same filename
                finalName = fullFileName;
            }

            m_fName = finalName;
            m_fNameTmp = finalName + "-1.csv";
            try
            {
                Directory.CreateDirectory(Path.GetDirectoryName(finalName));

                // Append mode keeps existing content, and code page 65001 is UTF-8. On failure
                // m_fh stays null and LOG_OPEN_ERROR is returned, while m_fName already holds the
                // new name.
                m_fh = new StreamWriter(finalName, true, Encoding.GetEncoding(65001));
            }
            catch
            {
                return LOG_OPEN_ERROR;
            }

            printHeader();

            return LOG_OK;
        }

        private bool printHeader()
        {
            // The header lists the optional columns in the same order _Append writes them, each
            // name followed by the separator, the last one included.
            if ((m_flags & LOGCFG_HEADER) == 0)
            {
                return true;
            }
            // Without APPEND_SAME_FILE, the header is written on every open, even when the writer
            // appends to a file that already has content.
            if ((m_flags & LOGCFG_APPEND_SAME_FILE) != 0)
            {
                // se accodo al file di log stampo l'intestazione solo all'inizio
                Int64 curpos = m_fh.BaseStream.Length;
                if (curpos > 0)
                {
                    return true;
                }
            }
            if ((m_flags & LOGCFG_LOG_ID) != 0)
            {
                m_fh.Write("logID{0}", m_sep);
            }
            if ((m_flags & LOGCFG_TIMESTAMP) != 0)
            {
                m_fh.Write("Date Time{0}", m_sep);
            }
            if ((m_flags & LOGCFG_GLOBALCOUNTER) != 0)
            {
                m_fh.Write("gCounter(h:m:s.mmm'uuu){0}", m_sep);
            }
            if ((m_flags & LOGCFG_PROFILER) != 0)
            {
                m_fh.Write("Profiler(h:m:s.mmm'uuu){0}", m_sep);
            }
            m_fh.Write("Level{0}", m_sep);
            m_fh.Write("Argument{0}", m_sep);
            m_fh.Write("CodeLocation{0}", m_sep);
            m_fh.Write("intValue{0}", m_sep);
            m_fh.Write("strValue{0}", m_sep);
            m_fh.Write("Message{0}", m_sep);
            m_fh.WriteLine();
            return true;
        }

        private bool isOpen()
        {
            return m_fh != null;
        }

        public void Close()
        {
            if (m_fh != null)
            {
                m_fh.Close();
                m_fh = null;
            }
        }

        public void Flush()
        {
            if (m_fh != null)
            {
                m_fh.Flush();
            }
        }

        private Int32 getLogID()
        {
            return m_logID;
        }

        private Int32 getLevel()
        {
            return m_level;
        }

        private void setLevel(Int32 level)
        {
            m_level = level;
        }

        /// <summary>
        /// Replaces every separator, CR and LF with ^, so a value cannot add columns or lines.
        /// Example with ; as separator: a;b, then a newline and c, becomes a^b^c.
        /// </summary>
        private bool _removeSeparator(ref String inStr)
        {
            int idx;
            char[] removeChar = { m_sep, '\n', '\r' };

            foreach (char c in removeChar)
            {
                idx = inStr.IndexOf(c);
                while (idx >= 0)
                {
                    inStr = inStr.Substring(0, idx) + '^' + inStr.Substring(idx + 1);
                    idx = inStr.IndexOf(c);
                }
            }
            return true;
        }

        /// <summary>
        /// Does the same replacement in place on the builder, one character at a time.
        /// </summary>
        private bool _removeSeparator(ref StringBuilder inStr)
        {
            int idx;
            char[] removeChar = { m_sep, '\n', '\r' };

            for (idx = 0; idx < inStr.Length; idx++)
            {
                foreach (char c in removeChar)
                {
                    if (inStr[idx] == c)
                    {
                        inStr[idx] = '^';
                        break;
                    }
                }
            }
            return true;
        }

        /// <summary>
        /// Both counters rise before the size check, so the call that reaches the limit rotates
        /// before writing. With a limit of 1000, the first file gets 999 data lines and the 1000th
        /// line goes to the new file.
        /// </summary>
        private Int32 _Append(uint level, Int32 performanceCounter, string argumentDescr, string codeLocationDescr, Int32 value, string strValue, StringBuilder msg)
        {
            m_qtLogLines++;
            m_logID++;

            Int32 res;

            if ((m_flags & LOGCFG_LIMIT_FILE_SIZE) != 0)
            {
                res = limitFileSize();
                if (res != LOG_OK)
                {
                    return res;
                }
            }

            if ((m_flags & LOGCFG_LOG_ID) != 0)
            {
                try
                {
                    m_fh.Write("{0}{1}", m_logID, m_sep);
                }
                catch
                {
                    return LOG_WRITE_ERROR;
                }
            }

            String timeLog;
            if ((m_flags & LOGCFG_TIMESTAMP) != 0)
            {
                getTimeStamp(2, out timeLog);
                try
                {
                    m_fh.Write(timeLog);
                }
                catch
                {
                    return LOG_WRITE_ERROR;
                }
            }

            if ((m_flags & LOGCFG_GLOBALCOUNTER) != 0)
            {
                // The lap keeps slot 1's start, so the value is a running total. Hours are
                // unpadded and the rest zero-padded, for example 1:02:05.500'000.
                cnt.lapCounter(1);
                cnt.readCounter_I(1, out int hours, out int minutes, out int seconds, out int millisec, out int microsecond);
                try
                {
                    m_fh.Write("{0}:{1:00}:{2:00}.{3:000}\'{4:000}{5}", hours, minutes, seconds, millisec, microsecond, m_sep);
                }
                catch
                {
                    return LOG_WRITE_ERROR;
                }
            }

            if ((m_flags & LOGCFG_PROFILER) != 0)
            {
                // A value of 0 restarts slot 0, and 1 shows the time since that start. A value of
                // 2 shows the time since the previous 1 or 2 and restarts the interval. Any other
                // value, such as -1, writes an empty column so lines stay aligned with the header.
                switch (performanceCounter)
                {
                    case 0:
                        cnt.startCounter(0);
                        try
                        {
                            m_fh.Write("({0}) Counter=0{1}", performanceCounter, m_sep);
                        }
                        catch
                        {
                            return LOG_WRITE_ERROR;
                        }
                        break;
                    case 1:
                    case 2:
                        if (performanceCounter == 1)
                        {
                            cnt.lapCounter(0);
                        }
                        else
                        {
                            cnt.stopStartCounter(0);
                        }
                        cnt.readCounter_I(0, out int hours, out int minutes, out int seconds, out int millisec, out int microsecond);
                        try
                        {
                            m_fh.Write("({0}) {1}:{2:00}:{3:00}.{4:000}\'{5:000}{6}", performanceCounter, hours, minutes, seconds, millisec, microsecond, m_sep);
                        }
                        catch
                        {
                            return LOG_WRITE_ERROR;
                        }
                        break;
                    default:
                        try
                        {
                            m_fh.Write("{0}", m_sep);
                        }
                        catch
                        {
                            return LOG_WRITE_ERROR;
                        }
                        break;
                }
            }

            _removeSeparator(ref argumentDescr);
            _removeSeparator(ref codeLocationDescr);
            _removeSeparator(ref strValue);
            _removeSeparator(ref msg);

            try
            {
                // Argument {0} is the separator placed between the six fixed fields; no separator
                // follows the last one.
                m_fh.WriteLine("{1}{0}{2}{0}{3}{0}{4}{0}{5}{0}{6}", m_sep, level, argumentDescr, codeLocationDescr, value, strValue, msg);
            }
            catch
            {
                return LOG_WRITE_ERROR;
            }
            // With FLUSH each line reaches the file at once; otherwise the writer buffers until
            // Flush or Close.
            if ((m_flags & LOGCFG_FLUSH) != 0)
            {
                m_fh.Flush();
            }

            return LOG_OK;
        }

        /// <summary>
        /// A level skip is reported as LOG_OK, so filtered calls look successful. LOG_FILE_NOT_OPEN
        /// comes back only when logging is enabled, the level passes and no file is open.
        /// </summary>
        public Int32 Append(uint level, Int32 performanceCounter, string argumentDescr, string codeLocationDescr, Int32 value, string strValue, string msg)
        {
            Int32 writeEnabledRes = WriteEnabled(level);

            if (writeEnabledRes == LOG_LEVEL_SKIP)
            {
                return LOG_OK;
            }
            else if (writeEnabledRes != LOG_OK)
            {
                return writeEnabledRes;
            }

            StringBuilder sb = new StringBuilder(msg);

            return _Append(level, performanceCounter, argumentDescr, codeLocationDescr, value, strValue, sb);
        }

        public Int32 Append(uint level, Int32 performanceCounter, string argumentDescr, string codeLocationDescr, Int32 value, string strValue, string msgFormatter, params Object[] vl)
        {
            Int32 writeEnabledRes = WriteEnabled(level);

            if (writeEnabledRes == LOG_LEVEL_SKIP)
            {
                return LOG_OK;
            }
            else if (writeEnabledRes != LOG_OK)
            {
                return writeEnabledRes;
            }

            // Formatting runs only after the level check, so filtered calls never format the
            // message.
            StringBuilder sb = new StringBuilder(string.Format(msgFormatter, vl));

            return _Append(level, performanceCounter, argumentDescr, codeLocationDescr, value, strValue, sb);
        }

        /// <summary>
        /// Shown as about 10 bytes per group; each character is shown by its code. len comes from
        /// strValue, not pBuffer.
        /// </summary>
        private Int32 Dump(uint level, Int32 performanceCounter, string argumentDescr, string codeLocationDescr, Int32 value, string strValue, string pBuffer)
        {
            Int32 writeEnabledRes = WriteEnabled(level);

            if (writeEnabledRes == LOG_LEVEL_SKIP)
            {
                return LOG_OK;
            }
            else if (writeEnabledRes != LOG_OK)
            {
                return writeEnabledRes;
            }

            // Dumping needs the DUMP flag in addition to passing the level check.
            if ((m_flags & LOGCFG_DUMP) == 0)
            {
                return LOG_OK;
            }

            Int32 len = strValue.Length;
            String msg1 = String.Format("memory dump ({0} bytes)", len), msg2;

            Int32 j;
            Int32 c;
            msg2 = "";
            for (j = 0; j < len; j++)
            {
                // Each group of ten starts with a 1-based label, such as [da 1 a 10]= and then [da
                // 11 a 20]=.
                if (j % 10 == 0)
                {
                    msg2 += String.Format("[da {0} a {1}]=", j + 1, j + 10);
                }
                c = pBuffer[j];
                String msg3;
                // Characters 33 to 126 also show their decimal code, and others show three spaces.
                // For example, 'A' gives 41(65) followed by a space.
                if (c > 32 && c < 0x7f)
                {
                    msg3 = "(" + c.ToString() + ")";
                }
                else
                {
                    msg3 = "   ";
                }
                msg2 += String.Format("{0,2:X}{1} ", c, msg3);
            }

            StringBuilder sb = new StringBuilder(msg2);
            // The summary msg1 goes into the strValue column and the dump into the message column.
            return _Append(level, performanceCounter, argumentDescr, codeLocationDescr, value, msg1, sb);
        }

        public bool WillWrite(uint level)
        {
            return WriteEnabled(level) == LOG_OK;
        }

        public Int32 WriteEnabled(uint level)
        {
            if ((m_flags & LOGCFG_LOG_ENABLED) == 0)
            {
                return LOG_LEVEL_SKIP;
            }
            // The signed cast means a level above Int32.MaxValue becomes negative and is skipped.
            // Example with threshold 500: level 499 is skipped and 500 is written.
            if ((Int32)level < m_level)
            {
                return LOG_LEVEL_SKIP;
            }
            // The file check comes last, so a disabled logger reports a skip rather than
            // LOG_FILE_NOT_OPEN.
            if (m_fh == null)
            {
                return LOG_FILE_NOT_OPEN;
            }

            return LOG_OK;
        }

        /// <summary>
        /// Deletes the log files in the log folder (its name followed by anything, its extension)
        /// older than the cutoff. Example: keep 21 days means files last written before now-21
        /// days are removed.
        /// </summary>
        Int32 deleteOldLogs(String logFilename, Int32 ndaysToKeep)
        {
            DateTime deadLine = System.DateTime.Now;
            deadLine = deadLine.AddDays(ndaysToKeep * -1);

            String dirName = Path.GetDirectoryName(logFilename);
            System.IO.DirectoryInfo di = new DirectoryInfo(dirName);

            if (!di.Exists)
            {
                return LOG_OK;
            }

            // The pattern base*ext also matches stamped names and the -1.csv backup. Errors from
            // the delete are not caught and reach Open's caller.
            FileInfo[] logFiles = di.GetFiles(Path.GetFileNameWithoutExtension(logFilename) + "*" + Path.GetExtension(logFilename));
            foreach (FileInfo file in logFiles)
            {
                DateTime lastWriteTime = File.GetLastWriteTime(file.FullName);
                if (lastWriteTime < deadLine)
                {
                    File.Delete(file.FullName);
                }
            }

            return LOG_OK;
        }

        /// <summary>
        /// Rotation closes the writer, deletes the old backup, moves the current file to the backup
        /// name and reopens the log name, so only one backup is kept.
        /// </summary>
        Int32 limitFileSize()
        {
            if (m_qtLogLines >= m_MaxqtLogLines)
            {
                bool renameOk = false;

                // The writer is closed first because it holds the file open, which would stop the
                // move.
                m_fh.Close();
                File.Delete(m_fNameTmp);
                try
                {
                    File.Move(m_fName, m_fNameTmp);
                    renameOk = true;
                }
                catch
                {
                    renameOk = false;
                }

                // The reopened writer uses code page 65001 (UTF-8), as Open does.
                m_fh = new StreamWriter(m_fName, true, Encoding.GetEncoding(65001));

                // If the move failed, the writer appends to the old file and the count is not
                // reset, so rotation is tried again on the next line.
                if (renameOk)
                {
                    printHeader();
                    m_qtLogLines = 0;
                }
            }
            return LOG_OK;
        }

    }
}
