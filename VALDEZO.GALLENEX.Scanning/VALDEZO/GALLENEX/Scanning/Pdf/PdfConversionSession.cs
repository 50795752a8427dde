/*
 * Runs an external executable on one PDF file and collects the image files it writes into a new
 * temporary folder. The results come back as a sorted array of paths. The constructor checks the
 * executable path. DoConversion builds the arguments, starts the process, and reads its standard
 * output through a background line reader, raising StatusText for progress lines. The object is
 * single-use. Dispose or the finalizer deletes the temporary folder, so the returned paths only
 * stay valid until then.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Threading;

namespace VALDEZO.GALLENEX.Scanning.Pdf
{
    internal class PdfConversionSession : IDisposable
    {
        /// <summary>
        /// Deletes the folder recursively and swallows any failure, so cleanup from Dispose or the
        /// finalizer never throws. A locked file can leave the folder behind.
        /// </summary>
        private static void TryCleanFolder(string folder)
        {
            try
            {
                Directory.Delete(folder, true);
            }
            catch
            {
            }
        }

        public event TextEventHandler StatusText;

        private PdfConversionSettings _settings;

        private string _sourcePdfFile;

        /// <summary>
        /// Null until DoConversion runs. Once set, it marks the session as used and tells Dispose
        /// there is a folder to delete.
        /// </summary>
        private string _outputFolder;

        public PdfConversionSession(PdfConversionSettings settings, string sourcePdfFile)
        {
            if (!settings.IsPathToGSExecutableValid)
                throw new ApplicationException("The path to the Ghostscript API executable is not valid.");

            _settings = settings;
            _sourcePdfFile = sourcePdfFile;
        }

        public string[] DoConversion()
        {
            if (_outputFolder != null)
                throw new ApplicationException("The session can only be used once.");

            CreateOutputFolder();

            ProcessStartInfo psInfo = new ProcessStartInfo(_settings.PathToGSExecutable);
            psInfo.CreateNoWindow = true;
            psInfo.WindowStyle = ProcessWindowStyle.Hidden;
            psInfo.UseShellExecute = false;
            psInfo.RedirectStandardInput = true;
            psInfo.RedirectStandardOutput = true;
            // The output name is "Pdf%03d" plus the extension, with the %03d left for the
            // executable to fill. With three-digit padding, for example Pdf001 and Pdf002, the
            // string sort at the end keeps page order up to 999 pages.
            psInfo.Arguments = _settings.CreateArgumentString(_sourcePdfFile, Path.Combine(_outputFolder, "Pdf%03d" + _settings.ImageConversionExtension));

            Process process = Process.Start(psInfo);

            try
            {
                StdIOReader reader = new StdIOReader("Output", process.StandardOutput);
                reader.BeginReading();
                bool processLinesStarted = false;

                // Each wait allows up to five minutes. A silent process therefore raises
                // TimeoutException. A null line from the reader means the output ended or reading
                // failed, and it ends the loop.
                for (string line = reader.GetNextLine(TimeSpan.FromMinutes(5)); line != null; line = reader.GetNextLine(TimeSpan.FromMinutes(5)))
                {
                    // A line starting with "Error" aborts the conversion. Any images already
                    // written stay in the folder until Dispose.
                    if (line.StartsWith("Error", StringComparison.OrdinalIgnoreCase))
                        throw new ApplicationException("An error occurred while processing the PDF file: " + line);

                    // Output before the first "Processing" line is not forwarded. From then on,
                    // every non-empty line is raised as status text.
                    if (!processLinesStarted && line.StartsWith("Processing", StringComparison.OrdinalIgnoreCase))
                        processLinesStarted = true;

                    if (processLinesStarted && !String.IsNullOrEmpty(line))
                        OnStatusText(line);
                }
            }
            finally
            {
                // Runs on success, error and timeout alike, so the process is never left running
                // after this method.
                TryKillProcess(process);
            }

            List<string> results = new List<string>();

            foreach (string file in Directory.GetFiles(_outputFolder, "*" + _settings.ImageConversionExtension))
                results.Add(file);

            results.Sort();
            return results.ToArray();
        }

        /// <summary>
        /// If the process is still running, it gets up to one second to exit on its own before
        /// Kill. Errors from Kill are ignored.
        /// </summary>
        private void TryKillProcess(Process process)
        {
            try
            {
                if (!process.HasExited)
                {
                    process.WaitForExit(1000);
                    process.Kill();
                }
            }
            catch
            {
            }
        }

        protected void OnStatusText(string text)
        {
            if (StatusText != null)
                StatusText(this, new TextEventArgs(text));
        }

        /// <summary>
        /// Picks random GUID names under the temp path until one does not exist. The "N" format
        /// gives 32 hex digits with no hyphens.
        /// </summary>
        private void CreateOutputFolder()
        {
            string outout;

            while (true)
            {
                outout = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));
                if (!Directory.Exists(outout))
                    break;
            }

            Directory.CreateDirectory(outout);
            _outputFolder = outout;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both Dispose and the finalizer end up here. The flag is not consulted, so the folder is
        /// deleted either way.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            if (_outputFolder != null)
                TryCleanFolder(_outputFolder);
        }

        ~PdfConversionSession()
        {
            Dispose(false);
        }

        public delegate void TextEventHandler(object sender, TextEventArgs e);

        public class TextEventArgs : EventArgs
        {
            public readonly string Text;

            public TextEventArgs(string text)
            {
                Text = text;
            }
        }

        /// <summary>
        /// Reads a stream line by line on the thread pool into a locked queue, which GetNextLine
        /// drains by polling. A queued null marks the end.
        /// </summary>
        private class StdIOReader
        {
            private string _name;

            private StreamReader _reader;

            private Queue<string> _lines;

            private string _lastLine;

            public StdIOReader(string name, StreamReader reader)
            {
                _name = name;
                _reader = reader;
                _lines = new Queue<string>();
                _lastLine = String.Empty;
            }

            /// <summary>
            /// Polls the queue every 250 ms. A timeout of zero or less waits indefinitely.
            /// Otherwise, five minutes with nothing queued throws TimeoutException after roughly
            /// 1200 polls.
            /// </summary>
            public string GetNextLine(TimeSpan timeout)
            {
                if (_lastLine == null)
                    return null;

                DateTime start = DateTime.Now;

                while (true)
                {
                    lock (_lines)
                    {
                        if (_lines.Count > 0)
                            return _lines.Dequeue();
                    }

                    if (timeout.Ticks > 0 && DateTime.Now.Subtract(start) > timeout)
                        throw new TimeoutException();

                    Thread.Sleep(250);
                }
            }

            public void BeginReading()
            {
                ThreadPool.QueueUserWorkItem(new WaitCallback(BeginReadingCallback));
            }

            /// <summary>
            /// Each work item reads one line and then queues the next one, so reads stay in order.
            /// End of stream or any exception enqueues null, which stops the consumer's loop
            /// instead of leaving it waiting.
            /// </summary>
            private void BeginReadingCallback(object state)
            {
                try
                {
                    string line = _reader.ReadLine();

                    if (line != null)
                    {
                        lock (_lines)
                            _lines.Enqueue(line);

                        BeginReading();
                    }
                    else
                    {
                        lock (_lines)
                            _lines.Enqueue(null);
                    }
                }
                catch
                {
                    lock (_lines)
                        _lines.Enqueue(null);
                }
            }
        }
    }
}
