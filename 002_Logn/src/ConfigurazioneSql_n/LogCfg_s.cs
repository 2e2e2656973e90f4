/*
 * Carries one set of log settings as public fields, with bit flags for the flags field. The
 * constructor applies SetDefault, so each new instance starts from defaults that callers such as
 * logInit then overwrite.
 */
using Log_n;
using System;

namespace ConfigurazioneSql_n
{
    public class LogCfg_s
    {

        public const int LOGCFG_LOG_ENABLED = 0x00000001;
        public const int LOGCFG_OPEN_NEW_FILE_TIMESTAMP = 0x00000002;
        public const int LOGCFG_OPEN_NEW_FILE_PID = 0x00000004;
        public const int LOGCFG_FLUSH = 0x00000008;
        public const int LOGCFG_DELETE_OLD_LOGS = 0x00000010;
        public const int LOGCFG_LIMIT_FILE_SIZE = 0x00000020;
        public const int LOGCFG_AUTO_OFF = 0x00000040;

        public const int LOGCFG_TIMESTAMP = 0x00010000;
        public const int LOGCFG_HEADER = 0x00020000;
        public const int LOGCFG_LOG_ID = 0x00040000;
        public const int LOGCFG_PROFILER = 0x00080000;
        public const int LOGCFG_DUMP = 0x00100000;
        /// <summary>
        /// 0x00030076 combines OPEN_NEW_FILE_TIMESTAMP, OPEN_NEW_FILE_PID, DELETE_OLD_LOGS,
        /// LIMIT_FILE_SIZE, AUTO_OFF, TIMESTAMP and HEADER. LOG_ENABLED is not included, so these
        /// defaults alone leave logging off.
        /// </summary>
        public const int LOGCFG_DEFAULT = 0x00030076;

        public Int32 flags;
        public String path;
        public Int32 level;
        public Int32 keepDays;
        public Int32 logAutoOffTimeout;
        public Int32 sizeLimitLines;

        public LogCfg_s()
        {
            SetDefault();
        }

        public void SetDefault()
        {
            flags = LOGCFG_DEFAULT;
            path = @".\Log";
            level = 500;
            keepDays = 21;
            logAutoOffTimeout = 24;
            sizeLimitLines = 1000;
        }
    }

}
