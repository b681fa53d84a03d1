/*
 * Runs a windowed background service that takes remote text commands, runs pooled tasks and
 * reports progress. The constructor loads the shared context and settings, starts a remote
 * listener whose messages are dispatched by name, starts a task pool whose lifecycle events are
 * logged, and launches the cleaner executable at once and then every hour. Survey structure
 * generation runs on a separate thread, and a table of survey ids in progress refuses duplicate
 * requests until the generator reports completion. Every status line goes through Write, which a
 * static mutex serializes; Write shows the line on the label and appends it to a daily log file.
 */
using System;
using System.Collections;
using System.IO;
using System.Threading;
using System.Windows.Forms;
using SyvonixCommon;
using SyvonixDAL;
using SyvonixExchange;
using SyvonixLogs;
using SyvonixProcess;
using SyvonixSurvey;

namespace AVTasksManager
{
    public partial class MainForm : Form
    {
        // --------------------------------------------------------------------
        private const string LogFileFormat = "{0}_TasksManager.log";
        private const string AvCleanerFileName = "AVCleaner.exe";
        /// <summary>
        /// This value is used only as the clean timer's interval; nothing waits on the cleaner
        /// process for this long.
        /// </summary>
        private const int AvCleanerTimeout = 3600000;   // 1 hour = 60 minutes = 3600 seconds = 3600000 milliseconds;
        // --------------------------------------------------------------------
        #region -- Attributes --

        static readonly Mutex _lockLogAccess = new Mutex();

        /// <summary>
        /// A System.Timers.Timer raises Elapsed on a thread-pool thread, so CleanTimerElapsed and
        /// its Write calls run off the window's thread. AutoReset defaults to true, so it repeats
        /// every interval.
        /// </summary>
        readonly System.Timers.Timer _cleanTimer = new System.Timers.Timer(AvCleanerTimeout);

        readonly AppSettings _settings;
        readonly IRemoteListener _remoteListener;
        readonly ITasksPool _tasksPool;
        /// <summary>
        /// This table holds the survey ids whose structure is being generated. Its keys are boxed
        /// ints and its values are never read.
        /// </summary>
        readonly Hashtable _surveyGenerating = new Hashtable();

        #endregion -- Attributes --
        //
        #region -- Constructor --

        public MainForm()
        {
            // This must run first so that the output label exists before any handler below calls
            // Write.
            InitializeComponent();

            // The default context is loaded before the settings instance is read; the settings
            // supply the directories used by Write and by the cleaner.
            AppContext.LoadDefaultContext("AVTasksManager", false);
            _settings = AppSettings.GetInstance();

            _remoteListener = RemoteFactory.GetRemoteListener(eRemoteService.AvTasksManager);
            // The handler is attached before Start so that no early message arrives unhandled.
            _remoteListener.OnReceipt += new ReceptionEventHandler(_remoteListener_OnReceipt);
            _remoteListener.Start();

            _tasksPool = TasksFactory.GetPool();
            // All four pool events are subscribed before StartPool so that the first task's start
            // is reported.
            _tasksPool.OnStart += new TaskEventHandler(_tasksPool_OnStart);
            _tasksPool.OnStop += new TaskEventHandler(_tasksPool_OnStop);
            _tasksPool.OnSuccess += new TaskEventHandler(_tasksPool_OnSuccess);
            _tasksPool.OnError += new TaskEventHandler(_tasksPool_OnError);
            _tasksPool.StartPool();

            _cleanTimer.Elapsed += CleanTimerElapsed;

            // This runs the cleaner once immediately with null event args, which the handler
            // ignores. The timer then fires for the first time one hour later.
            CleanTimerElapsed(this, null);
            _cleanTimer.Start();
        }

        #endregion -- Constructor --
        //
        #region -- Event --

        void _remoteListener_OnReceipt(SocketObject s, string message, HashList parameters)
        {
            // A message matching none of the cases is dropped without any log line.
            switch (message)
            {
                case "ReloadSettings":
                    Write("Receive command: Reload settings");
                    _settings.Reload();
                    break;

                case "StartTask":
                    Write("Receive command: Start task");
                    if (parameters.ContainsKey("taskId"))
                    {
                        string taskId = parameters["taskId"].ToString();
                        // A non-numeric id is ignored silently after the "Receive command" line
                        // has been written.
                        if (MathUsefull.IsNumber(taskId))
                        {
                            StartTask(Converter.ToInt(taskId));
                        }
                    }
                    break;

                case "StartEmailing":
                    Write("Receive command: Start emailing");
                    if (parameters.ContainsKey("emailing"))
                    {
                        // The value must have the form "activityId#dest;dest"; StartEmailing
                        // validates it.
                        StartEmailing(parameters["emailing"].ToString());
                    }
                    break;

                case "GenerateSurveyStructure":
                    Write("Receive command: Generate survey structure");

                    // The key is matched exactly as "sryId". Any other spelling is ignored.
                    if (parameters.ContainsKey("sryId"))
                    {
                        string surveyId = parameters["sryId"].ToString();
                        if (MathUsefull.IsNumber(surveyId))
                        {
                            GenerateSurveyStructure(Converter.ToInt(surveyId));
                        }
                    }
                    break;
            }
        }

        private void CleanTimerElapsed(object sender, System.Timers.ElapsedEventArgs e)
        {
            // Plain concatenation is used, so the AppTasksDirectory setting must end with a path
            // separator.
            string pathToAvCleaner = _settings[AppSettings.eKey.AppTasksDirectory] + AvCleanerFileName;
            if (File.Exists(pathToAvCleaner))
            {
                Write("Start the process to clean the temporary files");

                System.Diagnostics.Process process = new System.Diagnostics.Process();
                System.Diagnostics.ProcessStartInfo processInfo = new System.Diagnostics.ProcessStartInfo();
                processInfo.FileName = pathToAvCleaner;
                processInfo.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden;
                process.StartInfo = processInfo;

                try
                {
                    // The process is started without waiting for it, and each tick creates a new
                    // process even if the previous one is still running.
                    process.Start();
                }
                catch (Exception ex)
                {
                    Write("[Exception] Could not start " + AvCleanerFileName + "\r\n" + ex.Message);
                }
            }
            else
            {
                Write("[Exception] Could not found '" + pathToAvCleaner + "'");
            }
        }

        /// <summary>
        /// Start a task manually
        /// </summary>
        /// <param name="taskId">The task identifier</param>
        private void StartTask(int taskId)
        {
            ITask task = TasksFactory.GetTask(taskId);

            // A task with Id 0 is treated the same as a missing one and is skipped silently.
            if (task != null && task.Id != 0)
            {
                // Add an event on the event viewer
                LogEvent.AddEvent(LogEvent.eType.Information,
                                "Execute the task manually",
                                "Execute the task '" + task.Name + "' manually",
                                "AVTasksManager.MainForm.StartTask()");

                _tasksPool.StartTask(task);
            }
        }

        void _tasksPool_OnStart(ITask task)
        {
            // IsResuming decides whether the log line says "Resume" or "Start"; the event's detail
            // text always says "Start".
            string reaction = task.IsResuming() ? "Resume" : "Start";
            Write(reaction + " the task '" + task.Name + "'");
            LogEvent.AddEvent(LogEvent.eType.Information,
                              reaction + " the task '" + task.Name + "'",
                              "Start the task '" + task.Name + "'",
                              "AVTasksManager.MainForm._tasksPool_OnStart()");
        }

        void _tasksPool_OnStop(ITask task)
        {
            Write("End of the task '" + task.Name + "'");
        }

        void _tasksPool_OnSuccess(ITask task)
        {
            Write("The task '" + task.Name + "' was succesfully done");
            LogEvent.AddEvent(LogEvent.eType.Information,
                              "The task '" + task.Name + "' was succesfully done",
                              "The task '" + task.Name + "' was succesfully done",
                              "AVTasksManager.MainForm._tasksPool_OnSuccess()");
        }

        void _tasksPool_OnError(ITask task)
        {
            // The task's Report supplies the detail text of the error event.
            Write("The task '" + task.Name + "' was failed");
            LogEvent.AddEvent(LogEvent.eType.Error,
                              "The task '" + task.Name + "' was failed",
                              task.Report.ToString(),
                              "AVTasksManager.MainForm._tasksPool_OnError()");
        }

        private void StartEmailing(string mailingInfo)
        {
            // For example, "12#a;b" splits into ["12", "a;b"], which gives activityId 12 and the
            // destinations ["a", "b"]. A second '#' makes three parts and fails the length check
            // below.
            string[] datas = mailingInfo.Split('#');

            if (datas.Length != 2)
            {
                Write("[Exception] Bad emailing info, the length of the information is incorrect");
                return;
            }

            if (!MathUsefull.IsNumber(datas[0]))
            {
                Write("[Exception] Bad emailing info, the first information is not a number");
                return;
            }

            int activityId = Converter.ToInt(datas[0]);
            // A trailing ';' produces an empty destination string in the array.
            string[] destinations = datas[1].Split(';');

            // A pool is obtained from the factory on each call; the destinations and the activity
            // are added before Start.
            IMailPool pool = MailFactory.GetMailPool();
            pool.Add(destinations, activityId);

            Write("Start the emailing");
            pool.Start();
        }

        /// <summary>
        /// Save the file definition of a survey
        /// </summary>
        /// <param name="surveyId">The survey identifier</param>
        private void GenerateSurveyStructure(int surveyId)
        {
            // Check if the generating is already in progress
            if (_surveyGenerating.ContainsKey(surveyId))
            {
                // A repeated request is logged as an error event and also written to the window
                // and the log file.
                LogEvent.AddEvent(LogEvent.eType.Error,
                    "Generation of the survey " + surveyId + " is already in progress",
                    "Generation of the survey " + surveyId + " is already in progress",
                    "AVTasksManager.MainForm.GenerateSurveyStructure()",
                    0, "AVTasksManager");

                Write("[Warning] Generation of the survey " + surveyId + " is already in progress");
                return;
            }

            // The id is marked before the lookup. Every early return below must remove it,
            // otherwise later requests for this survey are refused.
            _surveyGenerating.Add(surveyId, true);

            // Check if the survey exists
            ISurvey survey = SurveyFactory.GetSurvey(surveyId);
            if (survey == null)
            {
                LogEvent.AddEvent(LogEvent.eType.Warning,
                                  "Cannot generate the survey structure",
                                  "Cannot found the survey with id '" + surveyId + "'",
                                  "AVTasksManager.MainForm.GenerateSurveyStructure()",
                                  0, "BrisaTecManager");

                Write("[Exception] Cannot found the survey with id '" + surveyId + "'");

                // The mark is removed so that a later request for this survey id can retry.
                _surveyGenerating.Remove(surveyId);
                return;
            }

            // The survey is opened in the shared context before its generator is built.
            AppContext.OpenSurvey(surveyId);

            SurveyStructure generator = new SurveyStructure(surveyId);
            generator.OnDone += new SurveyStructure.DoneEvent(generator_OnDone);

            // GenerateXml runs on its own thread, so this method returns at once and the id stays
            // marked until OnDone.
            Thread thread = new Thread(new ThreadStart(generator.GenerateXml));
            thread.Start();
        }

        void generator_OnDone(SurveyStructure generator)
        {
            // This clears the in-progress mark. If OnDone is never raised, the survey stays
            // blocked for the life of the process.
            _surveyGenerating.Remove(generator.SurveyId);
        }

        /// <summary>
        /// Write in the log file
        /// </summary>
        /// <param name="text">The text to write</param>
        private void Write(string text)
        {
            // The static mutex serializes Write across the window, timer, listener, pool and
            // generator threads so that lines are not interleaved in the file.
            _lockLogAccess.WaitOne();

            // Each line gets a "yyyy-MM-dd HH:mm:ss" timestamp in brackets and ends with CRLF
            // before it is shown or written.
            text = "[" + DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") + "] " + text + "\r\n";

            // The label shows only the latest line, replacing the previous one. It belongs to the window's
            // thread: the timer, listener and pool threads hand the line to it.
            if (output.InvokeRequired)
                output.BeginInvoke(new MethodInvoker(delegate { output.Text = text; }));
            else
                output.Text = text;

            // Path to the log file
            string pathLogFile = _settings[AppSettings.eKey.AppLogsDirectory] + "Logs\\";

            // If the Logs folder is missing, the line appears only on the label; the folder is not
            // created here.
            if (Directory.Exists(pathLogFile))
            {
                try
                {
                    // The current day is formatted as yyyyMMdd into the file name, so each day
                    // gets its own "_TasksManager.log" file.
                    pathLogFile += string.Format(LogFileFormat, DateTime.Now.ToString("yyyyMMdd"));
                    // Append mode adds the line to the end of the existing daily file instead of
                    // overwriting it.
                    StreamWriter streamWriter = new StreamWriter(pathLogFile, true);
                    streamWriter.Write(text);

                    streamWriter.Close();
                }
                catch { }
            }

            // The release must happen on the same thread that called WaitOne, which holds because
            // both calls are in this method.
            _lockLogAccess.ReleaseMutex();
        }

        #endregion -- Event --
    }
}
