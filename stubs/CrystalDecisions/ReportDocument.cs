// Stand-in for the Crystal Reports engine, which is not to be had here: the members that
// CalleVio.Print.Printer calls. A report is not rendered: printing hands the job (the report, its
// record selection formula, server and database) to the print queue that PrintOptions names.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Printing;
using CrystalDecisions.Shared;

namespace CrystalDecisions.Shared
{
    public interface IConnectionInfo
    {
        bool IntegratedSecurity { get; set; }

        void SetConnection(string server, string database, string user, string password);
    }

    public class ConnectionInfo
    {
        public string ServerName { get; set; }
        public string DatabaseName { get; set; }
        public string UserID { get; set; }
        public string Password { get; set; }
    }

    public class TableLogOnInfo
    {
        public ConnectionInfo ConnectionInfo { get; set; }
    }
}

namespace CrystalDecisions.CrystalReports.Engine
{
    public class Table
    {
        public TableLogOnInfo LogOnInfo { get; } = new TableLogOnInfo();

        public void ApplyLogOnInfo(TableLogOnInfo logOnInfo) => LogOnInfo.ConnectionInfo = logOnInfo.ConnectionInfo;
    }

    public class Database
    {
        public List<Table> Tables { get; } = new List<Table>();
    }

    public class PrintOptions
    {
        public string PrinterName { get; set; }
    }

    // A report file: a blank one has no connections, tables or subreports of its own.
    public class ReportDocument : IDisposable
    {
        string fileName, server, database;

        public List<IConnectionInfo> DataSourceConnections { get; } = new List<IConnectionInfo>();
        public Database Database { get; } = new Database();
        public List<ReportDocument> Subreports { get; } = new List<ReportDocument>();
        public PrintOptions PrintOptions { get; } = new PrintOptions();
        public string RecordSelectionFormula { get; set; }

        public void Load(string fileName)
        {
            if (!File.Exists(fileName)) throw new FileNotFoundException("Load report failed.", fileName);
            this.fileName = fileName;
        }

        public void SetDatabaseLogon(string server, string database, string user, string password, bool subreportsToo)
        {
            this.server = server;
            this.database = database;
        }

        public void PrintToPrinter(int copies, bool collated, int startPage, int endPage)
        {
            var queue = new LocalPrintServer().GetPrintQueues().FirstOrDefault(q => q.Name == PrintOptions.PrinterName)
                ?? throw new InvalidOperationException("Invalid printer specified: " + PrintOptions.PrinterName);
            queue.AddJob(Path.GetFileName(fileName), $"Report: {fileName}\nRecordSelectionFormula: {RecordSelectionFormula}\nServer: {server}\nDatabase: {database}\n");
        }

        public void Dispose()
        {
        }
    }
}
