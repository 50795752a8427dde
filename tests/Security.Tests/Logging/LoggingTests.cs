/*
 * Tests that entries written through a small Log subclass can be read back and displayed. Each
 * test writes into a temp folder of its own and then reads the file back through
 * ReadThroughProvider. That helper gives LogEntryProvider an owner control and pumps the message
 * loop until the read finishes. It also checks that every event was raised on the calling thread.
 * The tests cover round-tripping awkward messages and binary data, a line that does not parse,
 * rollover with trimming to a maximum size, and the LogViewer's category tree, entry list and
 * details pane. Dispose deletes the folder.
 */
extern alias logging;

using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading;
using System.Windows.Forms;
using logging::ELBEFEN.Dravimex.Logging;
using logging::ELBEFEN.Dravimex.Logging.UI;
using Xunit;

namespace Security.Tests.Logging
{
    /// <summary>
    /// 006: logs written through a Log subclass, read back by LogEntryProvider, and shown by LogViewer.
    /// The reader and the viewer need a window handle, so these tests run under Xvfb.
    /// </summary>
    public class LoggingTests : IDisposable
    {
        /// <summary>
        /// Only passes its arguments to Log's constructor, so tests can choose the log's name,
        /// folder and maximum size.
        /// </summary>
        private sealed class TestLog : Log
        {
            public TestLog( string logName, string logFolder, long maxSize )
                : base( logName, logFolder, maxSize )
            {
            }
        }

        private readonly string _folder;

        public LoggingTests()
        {
            // xUnit creates a new instance for each test, so every test gets a folder no other
            // test touches. Only the path is built here; nothing creates the folder at this point.
            _folder = Path.Combine( Path.GetTempPath(), "logging-tests-" + Guid.NewGuid().ToString( "N" ) );
        }

        public void Dispose()
        {
            // All exceptions are swallowed so cleanup never fails a test, for example when a test
            // never created the folder.
            try { Directory.Delete( _folder, true ); }
            catch { }
        }

        /// <summary>
        /// Polls the condition and runs queued window messages between polls, so that callbacks
        /// posted to this thread can run. After 15 seconds the assertion fails the test with "timed
        /// out". The 10 ms sleep keeps the loop from spinning at full speed.
        /// </summary>
        private static void PumpUntil( Func<bool> done )
        {
            Stopwatch watch = Stopwatch.StartNew();
            while ( !done() )
            {
                Assert.True( watch.ElapsedMilliseconds < 15000, "timed out" );
                Application.DoEvents();
                Thread.Sleep( 10 );
            }
        }

        /// <summary>
        /// Reads a log the way the viewer does: events come back on this (the owner's) thread.
        /// </summary>
        private static List<LogEntry> ReadThroughProvider( LogInfo info )
        {
            using ( LogTreeView owner = new LogTreeView() )
            {
                // Reading Handle creates the window handle now, before the owner is given to the
                // provider.
                IntPtr handle = owner.Handle;
                LogEntryProvider provider = new LogEntryProvider( info, owner );
                int uiThread = Thread.CurrentThread.ManagedThreadId;
                List<int> eventThreads = new List<int>();
                bool finished = false;
                provider.NewEntriesRead += ( s, e ) => eventThreads.Add( Thread.CurrentThread.ManagedThreadId );
                provider.ReadingFinished += ( s, e ) =>
                {
                    eventThreads.Add( Thread.CurrentThread.ManagedThreadId );
                    finished = true;
                };
                // Events come only while messages are pumped, so the wait below must use PumpUntil
                // rather than a plain sleep.
                provider.BeginRead();
                PumpUntil( () => finished );
                Assert.All( eventThreads, id => Assert.Equal( uiThread, id ) );
                // The copy is taken while holding the provider's lock, and ToList keeps the
                // entries usable after the owner is disposed.
                using ( provider.Lock() )
                    return provider.LogEntries.ToList();
            }
        }

        [Fact]
        public void WrittenEntriesReadBackEntryByEntry()
        {
            // The message holds a CRLF, a lone LF, a literal backslash-n and two control
            // characters. The test checks that none of these splits the entry across lines or
            // changes when it is read back.
            string message = "First line\r\nsecond line \\n with \u0001 and \u0002 inside\nthird line";
            // The data includes the byte edge values 0 and 255.
            byte[] bytes = { 0, 1, 2, 250, 255 };
            using ( TestLog log = new TestLog( "Unit Log", _folder, 0 ) )
            {
                // The log name "Unit Log" loses its space and gains ".logx", and the file sits
                // directly in the given folder.
                Assert.Equal( Path.Combine( _folder, "UnitLog.logx" ), log.LogFilePath );
                log.Write( LogEntryTypes.Log_Warning, Category.Create( "Upload", "Batch" ), "Batch 7", new DataItem( "id=7\r\nsize=3" ), message );
                log.Write( "Upload failed", new InvalidOperationException( "Connection refused" ), new DataItem( bytes ) );
                log.Write( LogEntryTypes.Information, "Started" );
                // Waits until the queued writes reach the file, so the line count below sees all
                // three entries.
                log.WaitForLogFlush();
            }

            // One line per entry, whatever the messages hold.
            Assert.Equal( 3, File.ReadAllLines( Path.Combine( _folder, "UnitLog.logx" ) ).Length );

            List<LogEntry> entries = ReadThroughProvider( new LogInfo( "Unit Log", Path.Combine( _folder, "UnitLog.logx" ) ) );
            Assert.Equal( 3, entries.Count );

            Assert.Equal( LogEntryTypes.Warning, entries[0].Type );
            Assert.Equal( "Upload", entries[0].Category.ParentCategory.Name );
            Assert.Equal( "Batch", entries[0].Category.Name );
            Assert.Equal( "Batch 7", entries[0].Subject );
            Assert.Equal( message, entries[0].Message );
            Assert.Equal( DataItem.DataItemType.String, entries[0].Data.Type );
            Assert.Equal( "id=7\r\nsize=3", entries[0].Data.ToString() );
            // EventTime is compared with local DateTime.Now, with five minutes of slack.
            Assert.True( ( DateTime.Now - entries[0].EventTime ).TotalMinutes < 5 );

            Assert.Equal( LogEntryTypes.Error, entries[1].Type );
            Assert.Equal( Category.Default.FullPathName, entries[1].Category.FullPathName );
            Assert.Equal( "Upload failed", entries[1].Subject );
            Assert.Contains( "Connection refused", entries[1].Message );
            Assert.Equal( bytes, entries[1].Data.ToByteArray() );

            Assert.Equal( "Started", entries[2].Message );
            // An entry written without a data item reads back with null Data.
            Assert.Null( entries[2].Data );
        }

        [Fact]
        public void LineThatDoesNotParseBecomesEntryUnderDefaultCategory()
        {
            // No Log writes here, so the folder must be created by hand.
            Directory.CreateDirectory( _folder );
            string path = Path.Combine( _folder, "Broken.logx" );
            // The line has no entry structure. It is expected to come back as one entry whose data
            // is the line without its line break. Its category must be the very same
            // Category.Default instance, not just an equal one.
            File.WriteAllText( path, "not a log entry\r\n", Encoding.UTF8 );

            List<LogEntry> entries = ReadThroughProvider( new LogInfo( "Broken", path ) );

            LogEntry entry = Assert.Single( entries );
            Assert.Equal( "not a log entry", entry.Data.ToString() );
            Assert.Same( Category.Default, entry.Category );
        }

        [Fact]
        public void LogRollsOverAndTrimsToMaxSizeAndReadsBackOldestFirst()
        {
            const long maxSize = 4000;
            int written = 0;
            // 12 batches of 30 entries give 360 entries, numbered "entry 0000" to "entry 0359".
            using ( TestLog log = new TestLog( "Roll", _folder, maxSize ) )
            {
                // Each flushed batch passes a quarter of the max size, so each ends in a rollover.
                for ( int batch = 0; batch < 12; batch++ )
                {
                    for ( int i = 0; i < 30; i++ )
                        log.Write( LogEntryTypes.Informational, "entry " + ( written++ ).ToString( "D4" ) );
                    log.WaitForLogFlush();
                    Thread.Sleep( 20 );
                }
            }

            // Rolled files sit beside Roll.logx under the pattern Roll.*.logx.
            string[] rolled = Directory.GetFiles( _folder, "Roll.*.logx" );
            Assert.NotEmpty( rolled );
            long total = Directory.GetFiles( _folder, "*.logx" ).Sum( f => new FileInfo( f ).Length );
            // The pattern *.logx also counts the live file. With maxSize 4000 the combined size
            // may be at most 6000 bytes.
            Assert.True( total <= maxSize + maxSize / 2, "total " + total );

            List<LogEntry> entries = ReadThroughProvider( new LogInfo( "Roll", Path.Combine( _folder, "Roll.logx" ) ) );
            // Substring(6) drops "entry " and leaves the four digits, so "entry 0042" becomes 42.
            List<int> numbers = entries.Select( e => int.Parse( e.Message.Substring( 6 ) ) ).ToList();
            // The oldest entries were trimmed away, the newest is kept, and the files read in order.
            Assert.True( numbers[0] > 0 );
            // written is 360 after the loop, so the last entry read must be 359.
            Assert.Equal( written - 1, numbers[numbers.Count - 1] );
            // Comparing with Range(first, count) proves the numbers run in ascending order with no
            // gaps or duplicates across the files.
            Assert.Equal( Enumerable.Range( numbers[0], numbers.Count ), numbers );
        }

        /// <summary>
        /// Walks the tree depth-first, yielding each child before its descendants. This lets tests
        /// find the viewer's inner controls by type.
        /// </summary>
        private static IEnumerable<Control> AllControls( Control parent )
        {
            foreach ( Control child in parent.Controls )
            {
                yield return child;
                foreach ( Control grandChild in AllControls( child ) )
                    yield return grandChild;
            }
        }

        [Fact]
        public void ViewerShowsTreeListAndDetailsOfLog()
        {
            // The three entries land in the default category, in "Scanner", and in the nested
            // "Upload"/"Batch".
            using ( TestLog log = new TestLog( "Scan Log", _folder, 0 ) )
            {
                log.Write( LogEntryTypes.Information, "Service started" );
                log.Write( LogEntryTypes.Log_Warning, Category.Create( "Scanner" ), "Paper jam", DataItem.Empty, "Feeder jammed\r\ntwice" );
                log.Write( Category.Create( "Upload", "Batch" ), "Upload failed", new Exception( "Connection refused" ) );
                log.WaitForLogFlush();
            }
            LogInfo info = new LogInfo( "Scan Log", Path.Combine( _folder, "ScanLog.logx" ) );

            using ( Form form = new Form() )
            {
                LogViewer viewer = new LogViewer();
                viewer.Dock = DockStyle.Fill;
                form.Controls.Add( viewer );
                viewer.Logs = new LogInfo[] { info };
                form.Show();

                TreeView tree = AllControls( viewer ).OfType<TreeView>().Single();
                ListView list = AllControls( viewer ).OfType<ListView>().Single();
                // The list is virtual, so its VirtualListSize reaching 3 marks that every entry
                // has been loaded.
                PumpUntil( () => list.VirtualListSize == 3 );

                TreeNode logNode = tree.Nodes.Cast<TreeNode>().Single();
                Assert.Equal( "Scan Log", logNode.Text );
                // The child nodes are sorted ordinally before comparing, so the test does not
                // depend on the tree's own order.
                Assert.Equal( new[] { Category.Default.Name, "Scanner", "Upload" }, logNode.Nodes.Cast<TreeNode>().Select( n => n.Text ).OrderBy( t => t, StringComparer.Ordinal ).ToArray() );
                Assert.Equal( "Batch", logNode.Nodes.Cast<TreeNode>().Single( n => n.Text == "Upload" ).Nodes[0].Text );

                // The list shows each entry's level by its own name, whichever name it was written with.
                Assert.Equal( new[] { "Informational", "Warning", "Error" }, Enumerable.Range( 0, 3 ).Select( i => list.Items[i].Text ).ToArray() );
                // SubItems[3] holds the subject column.
                Assert.Equal( "Paper jam", list.Items[1].SubItems[3].Text );

                // Selecting a row shows it in the details pane.
                list.Items[1].Selected = true;
                // Lets the selection-change handling run before the details text boxes are read.
                Application.DoEvents();
                TextBox[] details = AllControls( viewer ).OfType<TextBox>().ToArray();
                Assert.Contains( details, t => t.Text == "Scanner" );
                // The expected text joins the two lines with Environment.NewLine.
                Assert.Contains( details, t => t.Text == "Feeder jammed" + Environment.NewLine + "twice" );

                // Selecting a category node lists only the entries under it.
                tree.SelectedNode = logNode.Nodes.Cast<TreeNode>().Single( n => n.Text == "Upload" );
                // Changing the selected node refills the list, so the test pumps messages until it
                // holds only the one Upload entry.
                PumpUntil( () => list.VirtualListSize == 1 );
                Assert.Equal( "Upload failed", list.Items[0].SubItems[3].Text );
            }
        }
    }
}
