/*
 * Tests the CalleVio.Print calls against the stub print server, whose queues are folders under the
 * PrintSpoolFolder setting and whose printed jobs are files in them. Queues rebuilds the spool so
 * each test sees exactly the queues it names, and jobs are checked by reading those files back.
 * The tests cover syncing the saved printer list with the queues, keeping one printer per terminal
 * and report, and printing a record or failing to.
 */
using System.Configuration;
using System.IO;
using System.Linq;
using Microsoft.VisualStudio.TestTools.UnitTesting;

[TestClass]
public class PrintTests : HostTest
{
    /// <summary>
    /// The same setting the stub server reads, so both see the same folders.
    /// </summary>
    static readonly string Spool = ConfigurationManager.AppSettings["PrintSpoolFolder"];

    // The print server's queues become exactly these, each empty.
    static void Queues(params string[] names)
    {
        // Recursive delete also removes job files left by earlier tests.
        if (Directory.Exists(Spool)) Directory.Delete(Spool, true);
        foreach (var name in names) Directory.CreateDirectory(Path.Combine(Spool, name));
    }

    /// <summary>
    /// Assigns with an empty where clause; only the success flag is returned.
    /// </summary>
    static bool Assign(string objectName, int terminal, string printer) =>
        Program.Call($"CalleVio.Print.AssignPrinter|{objectName}||{terminal}|{printer}").Success;

    static string PrintFailure(string objectAndWhere)
    {
        // Always prints from terminal 7; asserts failure and returns the exception message.
        var ret = Program.Call($"CalleVio.Print.Printer|{objectAndWhere}|7");
        Assert.IsFalse(ret.Success);
        return ret.LastException.Message;
    }

    [TestMethod]
    public void GetPrinter_MakesTheSavedPrintersMatchTheQueues()
    {
        Queues("A", "B");
        Sql(Data, "DELETE FROM TempAsis_Temp_Impresoras_Crystal");
        // The saved list starts with B and a stale C, and lacks A.
        Sql(Data, "INSERT INTO TempAsis_Temp_Impresoras_Crystal VALUES ('B'), ('C')");
        // A second run on an already matching list must still give A,B, with no duplicates.
        for (int run = 1; run <= 2; run++)
        {
            var ret = Program.Call("CalleVio.Print.GetPrinter|Albaranes||");
            Assert.IsTrue(ret.Success, ret.LastException?.Message);
            Assert.AreEqual("A,B", Value(Data, "SELECT GROUP_CONCAT(Impresora ORDER BY Impresora) FROM TempAsis_Temp_Impresoras_Crystal"), "run " + run);
        }
    }

    [TestMethod]
    public void AssignPrinter_KeepsOnePrinterPerTerminalAndReport()
    {
        Sql(Data, "DELETE FROM TempAsis_Terminales_Impresoras");
        Assert.IsTrue(Assign("Albaranes", 7, "P"));
        // Repeating the same assignment adds no second row.
        Assert.IsTrue(Assign("Albaranes", 7, "P"));
        Assert.IsTrue(Assign("Albaranes", 8, "P"));
        // A new printer for terminal 7 replaces P rather than adding a row; the report name comes
        // from the Albaranes object.
        Assert.IsTrue(Assign("Albaranes", 7, "Q"));
        Assert.AreEqual("7 Q AlbaranVenta,8 P AlbaranVenta", Value(Data,
            "SELECT GROUP_CONCAT(CONCAT_WS(' ', IdTerminal, Impresora, ReportName) ORDER BY IdTerminal) FROM TempAsis_Terminales_Impresoras"));
    }

    [TestMethod]
    public void Printer_PutsTheRecordsReportIntoTheTerminalsQueue()
    {
        Queues("P", "Q");
        Assign("Albaranes", 7, "P");
        var ret = Program.Call("CalleVio.Print.Printer|Albaranes|IdAlbaran=2|7");
        Assert.IsTrue(ret.Success, ret.LastException?.Message);
        // Single also asserts that exactly one job was written.
        var job = File.ReadAllText(Directory.GetFiles(Path.Combine(Spool, "P")).Single());
        StringAssert.Contains(job, "AlbaranVenta.rpt");
        // The where clause IdAlbaran=2 becomes the job's selection formula.
        StringAssert.Contains(job, "RecordSelectionFormula: {IdAlbaran}=2\n");
        Assert.AreEqual(0, Directory.GetFiles(Path.Combine(Spool, "Q")).Length);
    }

    [TestMethod]
    public void Printer_Fails_WithNoPrinter_AnEmptyPrinter_OrNoReportFile()
    {
        Queues("P");
        Sql(Data, "DELETE FROM TempAsis_Terminales_Impresoras");
        Assert.AreEqual("El terminal no tiene impresoras asignadas", PrintFailure("Albaranes|IdAlbaran=1"));
        // An empty printer name is stored, then rejected when printing.
        Assign("Albaranes", 7, "");
        Assert.AreEqual("Impresora incorrecta", PrintFailure("Albaranes|IdAlbaran=1"));

        Sql(Conf, "DELETE FROM Objects_Reports WHERE ObjectName = 'Empleados'");
        // Links Empleados to a report with no file behind it.
        Sql(Conf, "INSERT INTO Objects_Reports VALUES ('Empleados', 'SinFichero')");
        Assign("Empleados", 7, "P");
        Assert.AreEqual("Load report failed.", PrintFailure("Empleados|IdEmpleado=1"));
        // The failed load queued nothing.
        Assert.AreEqual(0, Directory.GetFiles(Path.Combine(Spool, "P")).Length);
    }
}
