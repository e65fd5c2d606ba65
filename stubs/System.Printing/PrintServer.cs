// Stand-in for the Windows print server, which is not to be had here: each print queue is a folder
// under the spool folder that the setting PrintSpoolFolder names, and a printed job is a file in it.
using System.Collections.Generic;
using System.Configuration;
using System.IO;
using System.Linq;

namespace System.Printing
{
    public class LocalPrintServer : IDisposable
    {
        public PrintQueueCollection GetPrintQueues()
        {
            var spool = ConfigurationManager.AppSettings["PrintSpoolFolder"];
            var queues = new PrintQueueCollection();
            if (Directory.Exists(spool)) queues.AddRange(Directory.GetDirectories(spool).OrderBy(f => f).Select(f => new PrintQueue(f)));
            return queues;
        }

        public void Dispose()
        {
        }
    }

    public class PrintQueueCollection : List<PrintQueue>, IDisposable
    {
        public void Dispose()
        {
        }
    }

    public class PrintQueue
    {
        readonly string folder;

        internal PrintQueue(string folder) => this.folder = folder;

        public string Name => Path.GetFileName(folder);

        public void AddJob(string jobName, string content) =>
            File.WriteAllText(Path.Combine(folder, $"{DateTime.Now:yyyyMMdd-HHmmss-fffffff}-{jobName}.job"), content);
    }
}
