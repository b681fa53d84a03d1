/*
 * Runs the cleaner's entry point in this process against a throwaway folder tree, then checks
 * which files it archives, deletes and keeps. Each test writes a settings file under its own temp
 * root and points BRISATEC_SETTINGS at it. WriteFile creates backdated files, RunCleaner invokes
 * the program, and Archived reads back the day's zip. Dispose clears the variable and removes the
 * tree.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using Xunit;

namespace AVCleaner.Tests
{
    // AVCleaner run from its start (Program.Main) against a settings file of its own.
    public class CleanerTests : IDisposable
    {
        /// <summary>
        /// A new GUID for each instance keeps tests from sharing folders, since xUnit builds a new
        /// instance for every test.
        /// </summary>
        readonly string _root = Path.Combine(Path.GetTempPath(), "avcleaner-" + Guid.NewGuid().ToString("N"));
        string Logs => Path.Combine(_root, "Logs");
        string Backup => Path.Combine(_root, "Backup");
        /// <summary>
        /// This is evaluated on each read, so the zip name uses the date at the moment of the
        /// assertion.
        /// </summary>
        string Archive => Path.Combine(Backup, DateTime.Now.ToString("yyyy-MM-dd") + "-logsBackup.zip");

        public CleanerTests()
        {
            Directory.CreateDirectory(Logs);
            WriteSettings(Backup, "30");
        }

        public void Dispose()
        {
            // Environment variables are process-wide, so this one is cleared before its folder is
            // deleted.
            Environment.SetEnvironmentVariable("BRISATEC_SETTINGS", null);
            Directory.Delete(_root, true);
        }

        void WriteSettings(string backup, string timeToLive)
        {
            string file = Path.Combine(_root, "test.settings.xml");
            // LogDirectory is the root itself, while the log files go into its Logs subfolder.
            // Site temp files go under site/Output below PhysicalAppPath.
            File.WriteAllText(file, "<settings>" +
                "<add key=\"LogDirectory\" value=\"" + _root + "\"/>" +
                "<add key=\"BackupDirectory\" value=\"" + backup + "\"/>" +
                "<add key=\"LogTimeToLive\" value=\"" + timeToLive + "\"/>" +
                "<add key=\"PhysicalAppPath\" value=\"" + _root + "/site/\"/>" +
                "<add key=\"MaxSessionTimeOut\" value=\"20\"/></settings>");
            Environment.SetEnvironmentVariable("BRISATEC_SETTINGS", file);
        }

        string WriteFile(string folder, string name, double daysAgo)
        {
            Directory.CreateDirectory(folder);
            string path = Path.Combine(folder, name);
            File.WriteAllText(path, name);
            // Backdating the write time is what makes a file count as old. For example, 40 days
            // ago is past the 30-day limit, while 2 days ago is not.
            File.SetLastWriteTime(path, DateTime.Now.AddDays(-daysAgo));
            return path;
        }

        static void RunCleaner()
        {
            // Runs the program inside this process with no arguments, so it sees the environment
            // variable set in this process.
            System.Reflection.Assembly.Load("AVCleaner").EntryPoint.Invoke(null, null);
        }

        string[] Archived()
        {
            using (ZipArchive zip = ZipFile.OpenRead(Archive))
                return zip.Entries.Select(e => e.Name).OrderBy(n => n).ToArray();
        }

        [Fact]
        public void ArchivesOldLogsKeepsNewOnesAndClearsExpiredTempFiles()
        {
            string old = WriteFile(Logs, "old.log", 40);
            string recent = WriteFile(Logs, "new.log", 2);
            string output = Path.Combine(_root, "site", "Output");
            string expired = WriteFile(Path.Combine(output, "session1"), "chart.png", 1);
            // This is set after the file is written because creating the file updates the folder's
            // own time.
            Directory.SetLastWriteTime(Path.Combine(output, "session1"), DateTime.Now.AddDays(-1));
            string fresh = WriteFile(output, "fresh.xml", 0);

            RunCleaner();

            Assert.Equal(new[] { "old.log" }, Archived());
            Assert.False(File.Exists(old));
            Assert.True(File.Exists(recent));
            Assert.False(File.Exists(expired));
            Assert.True(File.Exists(fresh));
        }

        [Fact]
        public void SecondRunOnTheSameDayKeepsWhatTheFirstArchived()
        {
            WriteFile(Logs, "first.log", 40);
            RunCleaner();
            WriteFile(Logs, "second.log", 35);
            RunCleaner();

            // Both runs use the same dated archive name, so the second run has to add to the zip
            // rather than replace it.
            Assert.Equal(new[] { "first.log", "second.log" }, Archived());
        }

        [Fact]
        public void EmptyBackupSettingArchivesAndDeletesNothing()
        {
            WriteSettings("", "30");
            string old = WriteFile(Logs, "old.log", 40);

            RunCleaner();

            Assert.True(File.Exists(old));
            Assert.False(Directory.Exists(Backup));
        }

        [Fact]
        public void NonNumericTimeToLiveFallsBackToThirtyDays()
        {
            WriteSettings(Backup, "a month");
            string older = WriteFile(Logs, "older.log", 31);
            // At 31 and 29 days, the two files sit on either side of the 30-day fallback.
            string younger = WriteFile(Logs, "younger.log", 29);

            RunCleaner();

            Assert.Equal(new[] { "older.log" }, Archived());
            Assert.False(File.Exists(older));
            Assert.True(File.Exists(younger));
        }

        [Fact]
        public void NothingExpiredWritesNoArchive()
        {
            string recent = WriteFile(Logs, "new.log", 2);

            RunCleaner();

            Assert.True(File.Exists(recent));
            Assert.False(File.Exists(Archive));
        }
    }
}
