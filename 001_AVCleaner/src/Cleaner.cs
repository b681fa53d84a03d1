/*
 * Runs a one-shot maintenance pass: it first runs the main temporary-resource collector, then
 * archives log files older than a set age into a dated zip in the backup directory. It deletes
 * those logs only once the archive is written. Settings come from AppSettings, fetched when the
 * instance is built.
 */
using System;
using System.Collections;
using System.IO;
using SyvonixCommon;
using BrisaTecCmn.AskiaCommon.TemporaryResourcesCollector;
namespace AVCleaner
{
    class Cleaner
    {
        public static Cleaner GetInstance()
        {
            // Creates the shared instance on first call and returns that same one afterwards.
            return _instance ?? (_instance = new Cleaner());
        }

        readonly AppSettings _settings = null;

        public Cleaner()
        {
            _settings = AppSettings.GetInstance();
        }

        public void Clean()
        {
            CleanResources();
            BackupLogs();
        }

        private void CleanResources()
        {
            Console.WriteLine("Cleaning temporary files");
            CollectorFactory.GetMainCollector().Collect();
        }

        private void BackupLogs()
        {
            Console.WriteLine("Backuping logs files");
            // Logs are looked for in a Logs subfolder of the configured log directory.
            string logDirectory = _settings[AppSettings.eKey.LogDirectory] + "\\Logs\\";
            if (!Directory.Exists(logDirectory))
            {
                return;
            }
            string[] logFiles = Directory.GetFiles(logDirectory);
            if (logFiles.Length == 0)
            {
                return;
            }
            string backupDirectory = _settings[AppSettings.eKey.BackupDirectory];
            // With no backup directory configured, no log is archived or deleted.
            if (backupDirectory.Length == 0)
            {
                return;
            }
            if (!Directory.Exists(backupDirectory))
            {
                try
                {
                    Directory.CreateDirectory(backupDirectory);
                }
                catch
                {
                    // If the backup folder can't be created, the logs are left untouched.
                    return;
                }
            }
            backupDirectory += "\\" + DateTime.Now.ToString("yyyy-MM-dd") + "-logsBackup.zip";

            Zipper zipper = new Zipper(backupDirectory);
            // The age limit is in days, and 30 is kept unless the LogTimeToLive setting is
            // numeric.
            int logTTL = 30;
            if (MathUsefull.IsNumber(_settings[AppSettings.eKey.LogTimeToLive]))
            {
                logTTL = Converter.ToInt(_settings[AppSettings.eKey.LogTimeToLive]);
            }
            ArrayList logFilesToDelete = new ArrayList();
            foreach (string logFile in logFiles)
            {
                FileInfo file = new FileInfo(logFile);
                // With logTTL 30, a file last written 31 days ago is archived; one written 10 days
                // ago stays.
                if (file.LastWriteTime.AddDays(logTTL) < DateTime.Now)
                {
                    logFilesToDelete.Add(logFile);
                    zipper.AddFile(logFile);
                }
            }
            if (logFilesToDelete.Count == 0)
            {
                return;
            }
            // Originals are deleted only after the zip succeeds, so a failed archive keeps every
            // log.
            if (!zipper.Zip())
            {
                return;
            }
            foreach (string logFileToDelete in logFilesToDelete)
            {
                try
                {
                    // A file that can't be deleted is skipped, and the rest are still tried.
                    File.Delete(logFileToDelete);
                }
                catch
                {
                }
            }
        }
        static Cleaner _instance = null;
    }
}
