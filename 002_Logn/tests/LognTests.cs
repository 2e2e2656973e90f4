/*
 * xUnit tests that drive the logging library through registry-configured start-up, file naming,
 * column flags, old-log cleanup and the tick counter. Each test writes into its own fresh temp
 * folder. The registry-based tests set values under one current-user key before calling logInit
 * and delete that key tree in a finally block, so no test inherits another's settings.
 */
using System;
using System.Diagnostics;
using System.IO;
using Log_n;
using Microsoft.Win32;
using Xunit;

namespace Logn.Tests
{
    public class LognTests
    {
        /// <summary>
        /// Base column list written when LOGCFG_HEADER is set; extra flag columns are put in front
        /// of it.
        /// </summary>
        const string Header = "Level;Argument;CodeLocation;intValue;strValue;Message;";

        /// <summary>
        /// A GUID in the name keeps every test's files apart; the folders are never removed.
        /// </summary>
        static string NewFolder()
        {
            string dir = Path.Combine(Path.GetTempPath(), "logn-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(dir);
            return dir;
        }

        /// <summary>
        /// CreateSubKey opens the key or creates it, so both setup and the later read-back use it;
        /// callers dispose it.
        /// </summary>
        static RegistryKey SqlKey() => Registry.CurrentUser.CreateSubKey(@"Software\Braranex\Aves\Sql");

        /// <summary>
        /// Level 500 is the threshold, so the entry at 499 is dropped. With a two-line limit, the
        /// header plus logInit's checkpoint line fill t.csv. The next entry moves that content to
        /// t.csv-1.csv and starts t.csv again with a header. The accented message checks that
        /// non-ASCII text reads back unchanged.
        /// </summary>
        [Fact]
        public void LogInit_ReadsRegistry_WritesHeaderAndCheckpoint_SkipsLowLevel_RotatesAtLimit()
        {
            string dir = NewFolder();
            using (RegistryKey key = SqlKey())
            {
                key.SetValue("SqlLogLevel", 500);
                key.SetValue("SqlLogFlags", log2File.LOGCFG_LOG_ENABLED | log2File.LOGCFG_HEADER | log2File.LOGCFG_LIMIT_FILE_SIZE);
                key.SetValue("SqlLogPath", dir);
                key.SetValue("SqlLogSizeLimitLines", 2);
            }
            AvesLog log = new AvesLog();
            try
            {
                Assert.Equal(log2File.LOG_OK, log.logInit("t"));
                log.Append(499, 0, "a", "b", 0, "", "skipped");
                log.Append(500, 0, "a", "b", 0, "", "città");
                log.Close();
            }
            finally
            {
                // Runs even when an assertion fails, so the flags never leak into other tests.
                Registry.CurrentUser.DeleteSubKeyTree(@"Software\Braranex\Aves\Sql");
            }
            Assert.Equal(new[] { Header, "9999;DEBUG;logInit;0;;checkPoint" }, File.ReadAllLines(Path.Combine(dir, "t.csv-1.csv")));
            Assert.Equal(new[] { Header, "500;a;b;0;;città" }, File.ReadAllLines(Path.Combine(dir, "t.csv")));
        }

        /// <summary>
        /// A past auto-off date still lets logInit return LOG_OK, but nothing is written. Only the
        /// enabled bit is cleared in the stored flags, and no file appears.
        /// </summary>
        [Fact]
        public void LogInit_AutoOffWithPastDate_SwitchesLoggingOffInRegistry()
        {
            string dir = NewFolder();
            int flags = log2File.LOGCFG_LOG_ENABLED | log2File.LOGCFG_AUTO_OFF | log2File.LOGCFG_HEADER;
            using (RegistryKey key = SqlKey())
            {
                key.SetValue("SqlLogFlags", flags);
                key.SetValue("SqlLogPath", dir);
                key.SetValue("SqlLogAutoOffDate", "202001010000");
            }
            try
            {
                AvesLog log = new AvesLog();
                Assert.Equal(log2File.LOG_OK, log.logInit("t"));
                Assert.False(log.WillWrite(9999));
                using (RegistryKey key = SqlKey())
                {
                    // Every other bit must survive; only LOGCFG_LOG_ENABLED is masked out.
                    Assert.Equal(flags & ~log2File.LOGCFG_LOG_ENABLED, (int)key.GetValue("SqlLogFlags"));
                }
            }
            finally
            {
                Registry.CurrentUser.DeleteSubKeyTree(@"Software\Braranex\Aves\Sql");
            }
            Assert.Empty(Directory.GetFiles(dir));
        }

        /// <summary>
        /// Two writers open the same name in the same process and day. The second gets the letter A
        /// before the extension.
        /// </summary>
        [Fact]
        public void Open_NamesFileFromDateAndPid_AddsLetterWhenNameIsTaken()
        {
            string dir = NewFolder();
            int flags = log2File.LOGCFG_LOG_ENABLED | log2File.LOGCFG_OPEN_NEW_FILE_TIMESTAMP | log2File.LOGCFG_OPEN_NEW_FILE_TIMESTAMP2 | log2File.LOGCFG_OPEN_NEW_FILE_PID;
            log2File first = new log2File(), second = new log2File();
            first.Open(dir, "t", 0, flags, 21, 1000, ';');
            second.Open(dir, "t", 0, flags, 21, 1000, ';');
            first.Close();
            second.Close();
            string name = "t_" + DateTime.Now.ToString("yyyyMMdd") + "_" + Process.GetCurrentProcess().Id;
            string[] files = Array.ConvertAll(Directory.GetFiles(dir), Path.GetFileName);
            // Ordinal order puts name.csv before nameA.csv because '.' sorts below 'A'.
            Array.Sort(files, StringComparer.Ordinal);
            Assert.Equal(new[] { name + ".csv", name + "A.csv" }, files);
        }

        /// <summary>
        /// Each flag adds a column in the order logID, Date Time, gCounter, Profiler. Separators,
        /// CR and LF inside fields each become '^', so "\r\n" turns into "^^".
        /// </summary>
        [Fact]
        public void Append_AddsColumnPerFlag_ReplacesSeparatorsAndLineBreaks()
        {
            string dir = NewFolder();
            log2File log = new log2File();
            log.Open(dir, "t", 0, log2File.LOGCFG_LOG_ENABLED | log2File.LOGCFG_HEADER | log2File.LOGCFG_LOG_ID | log2File.LOGCFG_TIMESTAMP | log2File.LOGCFG_GLOBALCOUNTER | log2File.LOGCFG_PROFILER, 21, 1000, ';');
            log.Append(100, 0, "a;r", "l\ro", 7, "sv", "m;x\ny\r\nz");
            log.Append(100, 1, "a", "l", 8, "", "p");
            log.Close();
            string[] lines = File.ReadAllLines(Path.Combine(dir, "t.csv"));
            Assert.Equal("logID;Date Time;gCounter(h:m:s.mmm'uuu);Profiler(h:m:s.mmm'uuu);" + Header, lines[0]);
            Assert.Matches(@"^1;\d{4}/\d\d/\d\d \d\d:\d\d:\d\d\.\d{3};\d+:\d\d:\d\d\.\d{3}'\d{3};\(0\) Counter=0;100;a\^r;l\^o;7;sv;m\^x\^y\^\^z$", lines[1]);
            // The Profiler column shows the second Append argument in brackets. For argument 0 it
            // reads "Counter=0"; for argument 1 it shows the elapsed time. logID counts up 1, 2.
            Assert.Matches(@"^2;[^;]+;[^;]+;\(1\) 0:00:00\.\d{3}'\d{3};100;a;l;8;;p$", lines[2]);
        }

        /// <summary>
        /// With 21 passed to Open, a "t_" log written 22 days ago is deleted, one at 20 days stays,
        /// and an old file with another prefix is untouched.
        /// </summary>
        [Fact]
        public void Open_WithDeleteOldLogs_RemovesOnlyItsLogsPastKeepDays()
        {
            string dir = NewFolder();
            string old = Path.Combine(dir, "t_20200101.csv"), recent = Path.Combine(dir, "t_20200103.csv"), other = Path.Combine(dir, "dati.csv");
            File.WriteAllText(old, "");
            File.WriteAllText(recent, "");
            File.WriteAllText(other, "");
            File.SetLastWriteTime(old, DateTime.Now.AddDays(-22));
            File.SetLastWriteTime(recent, DateTime.Now.AddDays(-20));
            File.SetLastWriteTime(other, DateTime.Now.AddDays(-22));
            log2File log = new log2File();
            log.Open(dir, "t", 0, log2File.LOGCFG_LOG_ENABLED | log2File.LOGCFG_DELETE_OLD_LOGS, 21, 1000, ';');
            log.Close();
            Assert.False(File.Exists(old));
            Assert.True(File.Exists(recent));
            Assert.True(File.Exists(other));
        }

        [Fact]
        public void Counter_SplitsTicks_AndRefusesIndexOutOfRange()
        {
            counter_c counter = new counter_c();
            Assert.Equal(0, counter.initCounters(out int mantissa, out int exponent, out _));
            // Ticks per second are 10^-exponent divided by mantissa. Rounding absorbs the
            // floating-point error.
            long frequency = (long)Math.Round(Math.Pow(10, -exponent) / mantissa);
            // 3723 s plus 12345 µs is 1 h 2 min 3 s 12 ms 345 µs, which readCounter_V must split
            // back out.
            long ticks = 3723 * frequency + 12345 * frequency / 1000000;
            Assert.Equal(0, counter.readCounter_V(ticks, out int h, out int m, out int s, out int ms, out int us));
            Assert.Equal(new[] { 1, 2, 3, 12, 345 }, new[] { h, m, s, ms, us });
            // Index 4 and index -1 are both refused with the same code, 9002.
            Assert.Equal(9002, counter.startCounter(4));
            Assert.Equal(9002, counter.readCounter_I(-1, out h, out m, out s, out ms, out us));
        }
    }
}
