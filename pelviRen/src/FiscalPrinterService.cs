using System;
using System.Collections.Generic;
using System.ServiceProcess;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.CompilerServices;
using System.Diagnostics;
using Microsoft.VisualBasic;
using System.IO;
using System.Threading;
using System.Linq;
using System.Reflection;

namespace pelviRen
{
    [DesignerGenerated()]
    public class FiscalPrinterService : ServiceBase
    {

        private FiscalLib fLib;
        private List<string> monitorDirectories;
        private Queue<string> pendingFiles;
        private enum LastReponseType
        {
            Idle,
            Success,
            Error,
            Timeout,
            Done
        }
        private bool paused;
        private FileInfo currentJobFileInfo;

        private string currentJobResultFileName;
        private List<FileSystemWatcher> folderWatchers;
        private Thread queueProcessorThread;
        private string bookkeepingFile;
        private StreamWriter currentJobResult;
        private int virtualPrinters;
        private LastReponseType lastResponse;
        private System.ComponentModel.IContainer components;

        public FiscalPrinterService()
        {
            monitorDirectories = new List<string>();
            pendingFiles = new Queue<string>();

            folderWatchers = new List<FileSystemWatcher>();
            virtualPrinters = 5;
            lastResponse = LastReponseType.Idle;


            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            Thread.CurrentThread.CurrentUICulture = new System.Globalization.CultureInfo("en-US");

            // Necesario para que el diseñador de componentes funcione
            InitializeComponent();
        }

        // Inicia el servicio.
        protected override void OnStart(string[] args)
        {
            int i;
            string monitorDirectory;
            EventLog.WriteEntry("Initializing FiscalLib");
            fLib = new FiscalLib(Path.Combine(My.MyProject.Application.Info.DirectoryPath, "settings.dat"));
            fLib.CommandCompleted += HandleCommandCompleted;
            fLib.Error += HandleError;
            fLib.Timeout += HandleTimeout;
            for (i = 1; i <= virtualPrinters; i++)
            {
                monitorDirectory = Path.Combine(My.MyProject.Computer.FileSystem.SpecialDirectories.Temp, string.Format("FiscalPrinter{0}", i));
                monitorDirectories.Add(monitorDirectory);
                if (!Directory.Exists(monitorDirectory))
                {
                    Directory.CreateDirectory(monitorDirectory);
                }
            }

            EventLog.WriteEntry("Parsing Command Line Arguments");
            fLib.LoadSettings();
            string monitorDirText;

            monitorDirText = "Working Parameters:\r\n" + "COM Port: " + fLib.PortName + "\r\n" + "Baud Rate: " + fLib.BaudRate.ToString() + "\r\n" + "Parity: " + fLib.Parity.ToString() + "\r\n" + "Stop Bits: " + fLib.StopBits.ToString() + "\r\n" + "Printer: " + fLib.PrinterModel.ToString() + "\r\n";
            for (i = 1; i <= virtualPrinters; i++)
            {
                monitorDirText += "Monitoring Directory: " + monitorDirectories[i - 1] + "\r\n";
            }
            switch (fLib.PrinterModel)
            {
                case FiscalLib.FiscalPrinterModel.EPSON:
                    if (File.Exists(@"c:\ldv\EPSONDllExtraccionLV.exe"))
                        bookkeepingFile = @"c:\ldv\EPSONDllExtraccionLV.exe";
                    else
                        bookkeepingFile = @"c:\ldv\testDllApp.exe";
                    break;
                case FiscalLib.FiscalPrinterModel.ARGENTINE:
                    bookkeepingFile = @"c:\ldv\epsLibroVenta.exe";
                    break;
            }

            EventLog.WriteEntry(monitorDirText);
            EventLog.WriteEntry("Preparing Pending Printing Jobs");
            for (i = 1; i <= virtualPrinters; i++)
            {
                FileSystemWatcher folderWatch;
                var foldercontents = new DirectoryInfo(monitorDirectories[i - 1]).GetFiles("*.fpp");
                for (var ii = 0; ii < foldercontents.Length; ii++)
                {
                    FileInfo currentFile = foldercontents[ii];
                    pendingFiles.Enqueue(currentFile.FullName);
                }
                folderWatch = new FileSystemWatcher(monitorDirectories[i - 1], "*.fpp");
                folderWatchers.Add(folderWatch);
                folderWatch.EnableRaisingEvents = true;
                folderWatch.Created += EnqueueNewFile;
            }

            EventLog.WriteEntry("Staring Monitoring service and main thread loop");
            queueProcessorThread = new Thread(QueueProcessorSub);
            queueProcessorThread.IsBackground = true;
            queueProcessorThread.Start();
        }

        // Detiene el servicio.
        protected override void OnStop()
        {
            int i;
            EventLog.WriteEntry("Terminating main thread loop and disposing objects");
            if (queueProcessorThread != null)
            {
                queueProcessorThread.Abort();
            }
            for (i = 1; i <= virtualPrinters; i++)
            {
                if (folderWatchers[i - 1] != null)
                {
                    folderWatchers[i - 1].Dispose();
                }
            }
            if (fLib != null)
            {
                fLib.Dispose();
            }
        }

        // This method is invoke by a FileSystemWatched Created event
        private void EnqueueNewFile(object sender, FileSystemEventArgs e)
        {
            while (true)
            {
                try
                {
                    File.WriteAllText(e.FullPath + ".tmp", "");
                }
                catch (Exception)
                {
                    Thread.Sleep(1000);
                    continue;
                }
                break;
            }

            EventLog.WriteEntry("Added Print Job: " + e.Name);
            if (e.FullPath.EndsWith(".fpp"))
            {
                pendingFiles.Enqueue(e.FullPath);
            }
        }

        private void QueueProcessorSub()
        {
            do
            {
                Thread.Sleep(250);
                try
                {
                    if (paused)
                    {
                        ProcessPendingFiles();
                    }
                    else
                    {
                        if (!(fLib.IsBusy))
                        {
                            if (fLib.TryConnect())
                            {
                                ProcessPendingFiles();
                            }
                            else
                            {
                                Thread.Sleep(250);
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    EventLog.WriteEntry(string.Format("{0} Error: {1}", "QueueProcessorSub", ex.Message));
                    Thread.Sleep(1000);
                }
                fLib.Disconnect();
            }
            while (true);
        }

        private void ProcessPendingFiles()
        {
            if (pendingFiles.Any())
            {
                if (!File.Exists(pendingFiles.Peek()))
                {
                    pendingFiles.Dequeue();
                }
                else
                {
                    try
                    {
                        PrintFile();
                    }
                    catch
                    {
                    }
                }
            }
            else
            {
                int i;
                for (i = 1; i <= virtualPrinters; i++)
                {
                    var foldercontents = new DirectoryInfo(monitorDirectories[i - 1]).GetFiles("*.fpp");
                    for (var ii = 0; ii < foldercontents.Length; ii++)
                    {
                        FileInfo currentFile = foldercontents[ii];
                        pendingFiles.Enqueue(currentFile.FullName);
                    }
                }
            }
        }

        private void PrintFile()
        {
            int i;
            int paramIndex = 0;

            Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("en-US");
            currentJobFileInfo = new FileInfo(pendingFiles.Peek());
            currentJobResultFileName = Path.Combine(currentJobFileInfo.DirectoryName, currentJobFileInfo.FullName + ".tmp");
            BackupFile(currentJobFileInfo);

            currentJobResult = new StreamWriter(currentJobResultFileName);
            currentJobResult.WriteLine("Processing Print Job: " + currentJobFileInfo.Name);
            currentJobResult.WriteLine();
            string[] jobLines = null;
            int retries = 0;
            Exception readError = null;
            do
            {
                try
                {
                    jobLines = File.ReadAllLines(pendingFiles.Peek());
                    break;
                }
                catch (Exception ex)
                {
                    Thread.Sleep(100);
                    readError = ex;
                    retries += 1;
                }
            }
            while (retries < 5);
            if (retries >= 5)
            {
                CloseJob(false, readError.Message);
                return;
            }

            try
            {
                Type fLibType = fLib.GetType();
                Assembly currentAssembly = Assembly.GetAssembly(fLibType);
              
                List<object> fLibParams = new List<object>();
                for (i = 0; i < jobLines.Length; i++)
                {
                    if (paused)
                    {
                        if (jobLines[i].Contains("ENABLE"))
                        {
                            paused = false;
                            currentJobResult.WriteLine("Connection Restarted");
                            lastResponse = LastReponseType.Success;
                            break;
                        } else
                        {
                            continue;
                        }
                    }
                    if (jobLines[i].StartsWith("> "))
                    {
                        // Process invoke command
                        string memberName = jobLines[i].Substring(2).Trim();
                        fLibParams.Clear();
                        for (int j = i + 1; j < jobLines.Length; j++)
                        {
                            // Add Parameters
                            if (jobLines[j].StartsWith(">>"))
                            {
                                string str;
                                if (jobLines[j].Length < 3)
                                {
                                    str = "";
                                }
                                else
                                {
                                    str = jobLines[j].Substring(3);
                                }
                                if (str == "")
                                {
                                    fLibParams.Add(null);
                                }
                                else
                                {
                                    fLibParams.Add(str);
                                }
                            }
                            else
                            {
                                i = j - 1;
                                break;
                            }
                        }

                        if (memberName == "NonFiscalDocAddLine")
                        {
                            if (fLibParams.Count == 0 || IsStringEmpty(Conversions.ToString(fLibParams[0])))
                            {
                                memberName = "LineFeed";
                                if (fLibParams.Count == 0)
                                {
                                    fLibParams.Add(1);
                                }
                                else
                                {
                                    fLibParams[0] = 1;
                                }
                            }
                        }
                        currentJobResult.WriteLine(string.Format("Executing: {0}({1})", memberName, Strings.Join(fLibParams.ToArray(), ",")));

                        MethodInfo fLibMethod = null;
                        ParameterInfo[] fLibMethodParams = null;
                        try
                        {
                            fLibMethod = fLibType.GetMethod(memberName);
                            if (fLibMethod == null)
                            {
                                currentJobResult.WriteLine(string.Format("Unknown Member: {0}", memberName), EventLogEntryType.Error);
                                lastResponse = LastReponseType.Error;
                                break;
                            }
                            fLibMethodParams = fLibMethod.GetParameters();

                        }
                        catch (Exception ex)
                        {
                            currentJobResult.WriteLine(string.Format("Error Obtaining Member Parameters: {0}", ex.Message), EventLogEntryType.Error);
                            lastResponse = LastReponseType.Error;
                            break;
                        }

                        while (fLibParams.Count < fLibMethodParams.Count())
                        {
                            fLibParams.Add(null);
                        }
                        try
                        {
                            for (paramIndex = 0; paramIndex < fLibMethodParams.Length; paramIndex++)
                            {
                                if (fLibParams[paramIndex] == null)
                                {
                                    if (fLibMethodParams[paramIndex].HasDefaultValue)
                                    {
                                        fLibParams[paramIndex] = fLibMethodParams[paramIndex].DefaultValue;
                                    }
                                    else
                                    {
                                        fLibParams[paramIndex] = Conversion.CTypeDynamic(fLibParams[paramIndex], fLibMethodParams[paramIndex].ParameterType);
                                    }
                                }
                                else if (fLibParams[paramIndex].ToString().StartsWith("FiscalLib."))
                                {
                                    Type[] exptypes = currentAssembly.GetExportedTypes();
                                    for (var z = 0; z < exptypes.Length; z++)
                                    {
                                        Type t = exptypes[z];
                                        string enumName = fLibParams[paramIndex].ToString().Substring(10);
                                        string enumType = t.FullName.Replace("pelviRen.FiscalLib+", "");
                                        if (enumType != "")
                                        {
                                            if (enumName.StartsWith(enumType))
                                            {
                                                fLibParams[paramIndex] = Enum.Parse(t, enumName.Split('.').Last());
                                                break;
                                            }
                                        }
                                    }
                                }
                                else
                                {
                                    fLibParams[paramIndex] = Conversion.CTypeDynamic(fLibParams[paramIndex], fLibMethodParams[paramIndex].ParameterType);
                                }

                            }
                        }
                        catch (Exception ex)
                        {
                            currentJobResult.WriteLine(string.Format("Error Processing Parameter {0}: {1}", fLibParams[paramIndex], ex.Message), EventLogEntryType.Error);
                            lastResponse = LastReponseType.Error;
                            break;
                        }

                        lastResponse = LastReponseType.Idle;
                        try
                        {
                            fLibMethod.Invoke(fLib, fLibParams.ToArray());
                        }
                        catch (Exception ex)
                        {
                            currentJobResult.WriteLine(string.Format("Error Invoking Member: {0}", ex.Message), EventLogEntryType.Error);
                            lastResponse = LastReponseType.Error;
                            break;
                        }
                        do
                        {
                            Thread.Sleep(10);
                        }
                        while (lastResponse == LastReponseType.Idle || fLib.IsBusy);
                        if (lastResponse == LastReponseType.Timeout)
                        {
                            currentJobResult.WriteLine("Timeout!", EventLogEntryType.Error);
                        }
                        if (lastResponse != LastReponseType.Success)
                        {
                            break;
                        }
                    }
                    else if (jobLines[i].StartsWith("***"))
                    {
                        if (jobLines[i].Contains("DISABLE"))
                        {
                            paused = true;
                            fLib.Disconnect();
                            currentJobResult.WriteLine("Connection Suspended");
                        }
                        else if (jobLines[i].Contains("BOOKING"))
                        {
                            ApplicationLoader.PROCESS_INFORMATION processInfo = default(ApplicationLoader.PROCESS_INFORMATION);
                            if (File.Exists(bookkeepingFile))
                            {
                                paused = true;
                                fLib.Disconnect();
                                ApplicationLoader.StartProcessAndBypassUAC(bookkeepingFile, ref processInfo);
                                Process.GetProcessById((int)processInfo.dwProcessId).WaitForExit();
                                paused = false;
                            }

                        }
                        else if (jobLines[i].Contains("PARAMS"))
                        {
                            currentJobResult.WriteLine(">> Service Parameters");
                            currentJobResult.WriteLine(string.Format(">> Version: {0}.{1}.{2}", My.MyProject.Application.Info.Version.Major, My.MyProject.Application.Info.Version.Minor, My.MyProject.Application.Info.Version.Build));
                            currentJobResult.WriteLine(">> COM Port: " + fLib.PortName);
                            currentJobResult.WriteLine(">> Baud Rate: " + fLib.BaudRate.ToString());
                            currentJobResult.WriteLine(">> Parity: " + fLib.Parity.ToString());
                            currentJobResult.WriteLine(">> Stop Bits: " + fLib.StopBits.ToString());
                            currentJobResult.WriteLine(">> Printer: " + fLib.PrinterModel.ToString());
                            for (int j = 1; j <= virtualPrinters; j++)
                            {
                                currentJobResult.WriteLine(">> Folder " + j + ": " + monitorDirectories[j - 1]);
                            }

                            currentJobResult.WriteLine(">> Settings File: " + fLib.SettingsFile + " [" + (File.Exists(fLib.SettingsFile) ? "OK" : "NOT FOUND") + "]");
                            currentJobResult.WriteLine(">> Bookkeeping: " + bookkeepingFile + " [" + (File.Exists(bookkeepingFile) ? "OK" : "NOT FOUND") + "]");
                        }

                        lastResponse = LastReponseType.Success;
                        break;
                    }

                }
                CloseJob(lastResponse != LastReponseType.Error && lastResponse != LastReponseType.Timeout);
            }
            catch (Exception ex)
            {
                CloseJob(false, ex.Message);
            }
            pendingFiles.Dequeue();
        }

        private void BackupFile(FileInfo fi)
        {
            string backupDirectory = Path.Combine(fi.DirectoryName, "Backup");
            Directory.CreateDirectory(backupDirectory);
            fi.CopyTo(Path.Combine(backupDirectory, fi.Name), true);
        }

        private void BackupFile(string fileName)
        {
            BackupFile(new FileInfo(fileName));
        }

        private bool IsStringEmpty(string value)
        {
            int i;
            if (value == null)
            {
                return true;
            }
            for (i = 0; i < value.Length; i++)
            {
                if (value[i] != ' ')
                {
                    return false;
                }
            }
            return true;
        }

        private void HandleError(object sender, FiscalLib.ResponseEventArgs e)
        {
            WriteCommandResponse();
            lastResponse = LastReponseType.Error;
            Thread.Sleep(10);
        }

        private void HandleTimeout(object sender, FiscalLib.ResponseEventArgs e)
        {
            WriteCommandResponse();
            lastResponse = LastReponseType.Timeout;
            Thread.Sleep(10);
        }

        private void HandleCommandCompleted(object sender, FiscalLib.ResponseEventArgs e)
        {
            WriteCommandResponse();
            lastResponse = LastReponseType.Success;
            Thread.Sleep(10);
        }

        private void WriteCommandResponse()
        {
            currentJobResult.WriteLine();
            foreach (KeyValuePair<string, Dictionary<string, string>> section in fLib.CommandResponse)
            {
                currentJobResult.WriteLine("> {0}", section.Key);
                if (section.Value.Any())
                {
                    foreach (KeyValuePair<string, string> field in section.Value)
                    {
                        currentJobResult.WriteLine(">> {0}:{1}", field.Key, field.Value);
                    }
                }
            }
            currentJobResult.WriteLine();
        }

        private void CloseJob(bool success, string message = "")
        {
            if (currentJobResult != null)
            {
                if (message != "")
                {
                    currentJobResult.WriteLine(message);
                }
                if (success)
                {
                    currentJobResult.WriteLine("Print Job '" + currentJobFileInfo.Name + "' Successful");
                }
                else
                {
                    currentJobResult.WriteLine("Print Job '" + currentJobFileInfo.Name + "' Failed");
                }
                currentJobResult.Close();
                string responseFileName = Path.Combine(currentJobFileInfo.Directory.FullName, currentJobFileInfo.Name.Replace(currentJobFileInfo.Extension, "") + ".rsp");
                try
                {
                    if (File.Exists(responseFileName))
                        File.Delete(responseFileName);
                    File.Move(currentJobResultFileName, responseFileName);
                    BackupFile(responseFileName);
                }
                catch (Exception ex)
                {
                    EventLog.WriteEntry("Job file processing error: " + ex.Message, EventLogEntryType.Error);
                }
                int retries = 0;
                string lastError = "";
                do
                {
                    try
                    {
                        currentJobFileInfo.Delete();
                        lastError = "";
                        break;
                    }
                    catch (Exception ex)
                    {
                        lastError = ex.Message;
                        Thread.Sleep(100);
                        retries += 1;
                    }
                }
                while (retries < 5);
                if (lastError != "")
                {
                    EventLog.WriteEntry("Unable to delete job file: " + lastError, EventLogEntryType.Error);
                }
                currentJobResult.Dispose();
                currentJobResult = null;
            }
        }

        [DebuggerNonUserCode()]
        protected override void Dispose(bool disposing)
        {
            try
            {
                if (disposing && components != null)
                {
                    components.Dispose();
                }
            }
            finally
            {
                base.Dispose(disposing);
            }
        }

        // The main entry point for the process
        [MTAThread()]
        [DebuggerNonUserCode()]
        public static void Main()
        {
            var ServicesToRun = new ServiceBase[] { new FiscalPrinterService() };
            ServiceBase.Run(ServicesToRun);
        }

        // Procedimiento requerido por el Diseñador
        // Se puede modificar usando el Diseñador. 
        // No lo modifique con el editor de código.
        [DebuggerStepThrough()]
        private void InitializeComponent()
        {
            CanPauseAndContinue = true;
            ServiceName = "FiscalPrinterService";
        }
    }
}
