/*
 * Starts the task manager GUI on a private X display, drives it through remote calls and checks
 * its daily log for each expected line. Databases and a settings file are built in a temp folder.
 * That context is loaded in this process too, so saving the task and the remote calls use the same
 * databases and port as the program. Xvfb and the program are killed at the end.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Threading;
using SyvonixCommon;
using SyvonixExchange;
using Process = System.Diagnostics.Process;
using SyvonixProcess;
using Xunit;

public class MainFormTests
{
    static string WaitForLine(string log, string text)
    {
        // Polls up to 600 times with a 100 ms sleep after each miss, about a minute in all. On
        // timeout it returns the whole log, or "no log", so the failed assertion shows what was
        // actually written.
        for (int i = 0; i < 600; i++, Thread.Sleep(100))
            if (File.Exists(log) && File.ReadAllText(log).Contains(text)) return text;
        return File.Exists(log) ? File.ReadAllText(log) : "no log";
    }

    [Fact]
    public void CommandsAreLoggedAndTasksRun()
    {
        // Random port and display numbers make clashes with other runs less likely.
        int port = new Random().Next(20000, 30000);
        // The trailing slash is needed because every path below is built by string concatenation.
        string dir = Path.Combine(Path.GetTempPath(), "avtasks-" + Guid.NewGuid().ToString("N")) + "/";
        var root = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory);
        while (!File.Exists(Path.Combine(root.FullName, "BrisaTec.sln"))) root = root.Parent;
        Process.Start(new ProcessStartInfo("python3", Path.Combine(root.FullName, "002_BrisaTec/src/Databases/create_databases.py") + " " + dir) { UseShellExecute = false }).WaitForExit();
        Directory.CreateDirectory(dir + "Logs");
        File.WriteAllText(dir + "settings.xml", "<settings><add key=\"DbFolder\" value=\"" + dir + "\"/><add key=\"csReportQueryString\" value=\"" + dir +
            "BrisaTecReport.mdb\"/><add key=\"AppLogsDirectory\" value=\"" + dir + "\"/><add key=\"AppTasksDirectory\" value=\"" + dir + "\"/><add key=\"Port_AvTasksManager\" value=\"" + port + "\"/></settings>");
        Environment.SetEnvironmentVariable("BRISATEC_SETTINGS", dir + "settings.xml");
        SyvonixCommon.AppContext.LoadDefaultContext("Tests", false);
        ITask task = SyvonixProcess.TasksFactory.GetTask(0);
        task.Name = "manual";
        // The task has to be saved so its Id can be passed to StartTask.
        Assert.True(task.Save());

        int screen = new Random().Next(200, 400);
        string display = ":" + screen;
        Process xvfb = Process.Start(new ProcessStartInfo("Xvfb", display + " -nolisten tcp") { UseShellExecute = false });
        var start = new ProcessStartInfo("mono", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "AVTasksManager.exe")) { UseShellExecute = false };
        start.EnvironmentVariables["MONO_IOMAP"] = "all";
        start.EnvironmentVariables["DISPLAY"] = display;
        // Waits up to about 10 s for Xvfb's socket for this display before the program starts.
        for (int i = 0; i < 100 && !File.Exists("/tmp/.X11-unix/X" + screen); i++) Thread.Sleep(100);
        Process program = Process.Start(start);
        try
        {
            string log = dir + "Logs/" + DateTime.Now.ToString("yyyyMMdd") + "_TasksManager.log";
            // Remote calls are made only after the program has logged this line.
            Assert.Equal("AVCleaner.exe'", WaitForLine(log, "AVCleaner.exe'"));
            IRemoteCall call = RemoteFactory.GetRemoteCall(eRemoteService.AvTasksManager);
            call.Call("StartEmailing", new HashList { { "emailing", "1#2#3" } });
            call.Call("StartTask", new HashList { { "taskId", task.Id } });
            call.Call("GenerateSurveyStructure", new HashList { { "sryId", 999 } });
            Assert.Equal("[Exception] Bad emailing info", WaitForLine(log, "[Exception] Bad emailing info"));
            Assert.Equal("The task 'manual' was succesfully done", WaitForLine(log, "The task 'manual' was succesfully done"));
            Assert.Equal("Cannot found the survey with id '999'", WaitForLine(log, "Cannot found the survey with id '999'"));
        }
        finally
        {
            // Kill throws InvalidOperationException for a process that has already exited, and
            // that exception is ignored here.
            foreach (Process p in new[] { program, xvfb })
                try { p.Kill(); } catch (InvalidOperationException) { }
        }
    }
}
