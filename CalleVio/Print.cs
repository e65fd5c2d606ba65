/*
 * Keeps a database list of local print queue names up to date, records which printer each terminal
 * uses for each report, and prints a Crystal report for one record on that printer. Each public
 * method creates an Impersonate, starts impersonation, and undoes it in finally. Each reports its
 * outcome through the ref ProcessHelper (Success, LastException and sometimes Data), catching
 * every exception rather than throwing it. AssignPrinter and Printer both look up the report name
 * for an object name in Objects_Reports in the configuration database. Printer then reads the
 * newest terminal and report row that AssignPrinter writes to TempAsis_Terminales_Impresoras.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using OBRIVIA.Utilities.General;
using OBRIVIA.Processing;
using OBRIVIA.Objects;
using OBRIVIA.Security;
using OBRIVIA.Data;
using System.Data;
using OBRIVIA.Utilities;
using System.Data.SqlClient;
using System.Printing;
using System.Configuration;
using CrystalDecisions.CrystalReports.Engine;
using CrystalDecisions.Shared;
using System.IO;
using System.Data.Common;

namespace CalleVio
{
    /// <summary>
    /// Stateless holder of the printing operations, so the three methods share only the database
    /// tables they read and write.
    /// </summary>
    public static class Print
    {
        /// <summary>
        /// Syncs TempAsis_Temp_Impresoras_Crystal with the local print queues: it deletes saved
        /// names that no longer match a queue, then inserts queue names not yet saved. Returns true
        /// with ret.Success set, or false with the exception in ret.LastException.
        /// </summary>
        public static bool GetPrinter(EntityCollection Entity, ref ProcessManager.ProcessHelper ret)
        {
            Impersonate Imp = null;
            try
            {
                // Imp is assigned before startImpersonation, so the null-conditional in finally
                // only skips the undo when the constructor itself throws.
                Imp = new Impersonate();
                Imp.startImpersonation();

                // Reads go through this DataManager, built with the SQL context from the user's
                // security token; the deletes and inserts below open their own SqlConnection
                // instead.
                DataManager DB_AD = new OBRIVIA.Data.DataManager("DataConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext);

                using LocalPrintServer printServer = new LocalPrintServer();
                using PrintQueueCollection printQueues = printServer.GetPrintQueues();
                //==================================================================================
                // Lee las impresoras guardadas
                //==================================================================================
                List<string> impresorasGuardadas = new List<string>();
                // The row is read as "Impresora" while the query selects "impresora";
                // DataColumnCollection falls back to a case-insensitive name match, so the lookup
                // still finds the column.
                foreach (DataRow imp in DB_AD.DataTable(@"SELECT impresora 
                                                        FROM TempAsis_Temp_Impresoras_Crystal").Rows)
                {
                    // A NULL value becomes an empty string here, because DBNull.ToString returns
                    // String.Empty.
                    impresorasGuardadas.Add(imp["Impresora"].ToString());
                }

                // This connection string comes from the application configuration file, not from
                // the user's security token used for the read above.
                string connectionString = ConfigurationManager.ConnectionStrings["DataConnectionString"].ConnectionString;
                //==================================================================================
                //Identifica cuando una impresora se ha eliminado y procede a eliminarla
                //==================================================================================
                foreach (string impresoraGuardada in impresorasGuardadas)
                {
                    // Queue names are matched by exact, case-sensitive equality. For saved {A, B}
                    // and queues {B, C}, A is deleted here, C is inserted below, and B is left
                    // alone.
                    if (!printQueues.Any(printQueue => printQueue.Name == impresoraGuardada))
                    {
                        string deleteQuery = "DELETE FROM TempAsis_Temp_Impresoras_Crystal WHERE Impresora = @Impresora";
                        // A separate connection is opened and closed for every saved printer that
                        // has to be removed.
                        using (SqlConnection conn = new SqlConnection(connectionString))
                        using (SqlCommand cmd = new SqlCommand(deleteQuery, conn))
                        {
                            cmd.Parameters.AddWithValue("@Impresora", impresoraGuardada);

                            conn.Open();
                            cmd.ExecuteNonQuery();
                            conn.Close();
                        }
                    }
                }
                //==================================================================================
                // Inserta las impresoras 
                //==================================================================================
                using (SqlConnection conn = new SqlConnection(connectionString))
                {
                    // Unlike the delete loop, all inserts share this one open connection.
                    conn.Open();
                    foreach (PrintQueue printQueue in printQueues)
                    {
                        string printerName = printQueue.Name;
                        // The check runs against the list read before the deletes; this is
                        // harmless, because any deleted name matched no queue and so is never a
                        // candidate for insert.
                        if (!impresorasGuardadas.Contains(printerName))
                        {

                            using (SqlCommand cmd = new SqlCommand("INSERT INTO TempAsis_Temp_Impresoras_Crystal (Impresora) VALUES (@Impresora)", conn))
                            {
                                cmd.Parameters.AddWithValue("@Impresora", printerName);
                                cmd.ExecuteNonQuery();
                            }
                        }
                    }
                    conn.Close();
                }

                ret.Success = true;

                return true;

            }
            catch (Exception e)
            {
                // No transaction wraps the sync, so deletes or inserts done before a failure stay
                // in the table.
                ret.Success = false;
                ret.LastException = e;
                return false;
            }
            finally
            {
                Imp?.undoImpersonation();
            }
        }

        /// <summary>
        /// Stores Impresora as the printer for the terminal and the report mapped to Entity.Name,
        /// replacing any earlier assignment for that pair. Printer later reads this row.
        /// </summary>
        public static bool AssignPrinter(EntityCollection Entity, int IdTerminal, string Impresora, ref ProcessManager.ProcessHelper ret)
        {
            Impersonate Imp = null;
            try
            {
                BaseCollection Response = new BaseCollection();
                //==================================================================================
                // Identifica el nombre seleccionado del albaran
                //==================================================================================
                string nombreAlbaran = Entity.Name.ToString();
                // Impersonation starts only after Entity.Name is read, so a failure there leaves
                // Imp null and finally skips the undo.
                Imp = new Impersonate();
                Imp.startImpersonation();
                DataManager DB_AD = new OBRIVIA.Data.DataManager("DataConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext);
                // The report lookup below reads Rows[0] directly, so an object name with no
                // Objects_Reports row throws IndexOutOfRangeException; the outer catch turns this
                // into a false return.
                DataManager DB_AD_Conf = new OBRIVIA.Data.DataManager("ConfConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["ConfConnectionString"].SQLContext);
                //==================================================================================
                // Identifica el reporte relacionado al objecto transportador 
                //==================================================================================
                string nombreReporte = Convert.ToString(DB_AD_Conf.DataTable("SELECT ReportName " +
                                                                           "FROM Objects_Reports " +
                                                                           "WHERE ObjectName = @ObjectName",
                                                                           new List<DbParameter> { new SqlParameter("@ObjectName", nombreAlbaran) }).Rows[0]["ReportName"]);
                //==================================================================================
                // Elimina el reporte anterior si exite y asigna la impresora
                //==================================================================================
                try
                {
                    // Delete-then-insert keeps a single assignment per terminal and report. Both
                    // run in one transaction, so a failure on the insert keeps the old row.
                    DB_AD.BeginTrans();
                    // IdTerminal is sent as a string parameter and compared with the IdTerminal
                    // column. The delete clears every existing row for this terminal and report
                    // before the new one is added.
                    DB_AD.DataTable("DELETE FROM [TempAsis_Terminales_Impresoras] WHERE IdTerminal = @IdTerminal AND ReportName = @ReportName ",
                        new List<DbParameter> { new SqlParameter("@IdTerminal", IdTerminal.ToString()), new SqlParameter("@ReportName", nombreReporte) });
                    // A null Impresora is stored as DBNull; Printer later reads it back as an
                    // empty string and rejects it with "Impresora incorrecta".
                    DB_AD.DataTable("INSERT INTO [TempAsis_Terminales_Impresoras](IdTerminal, Impresora, ReportName) VALUES(@IdTerminal, @Impresora, @ReportName) ",
                        new List<DbParameter> { new SqlParameter("@IdTerminal", IdTerminal.ToString()), new SqlParameter("@Impresora", (object)Impresora ?? DBNull.Value), new SqlParameter("@ReportName", nombreReporte) });
                    DB_AD.CommitTrans();
                }
                catch (Exception ex)
                {
                    // Every failure of the delete or insert is reported with this one message,
                    // whatever the actual cause. The original exception is kept as its inner one.
                    DB_AD.RollbackTrans();
                    // This exception reaches the outer catch, so callers find it, with the real
                    // cause as its inner exception, in ret.LastException.
                    throw new System.InvalidOperationException("El Terminal ya tiene asignada esta impresora para imprimir este tipo de albaran ", ex);
                }

                // Response is an empty collection; it only gives ret.Data a non-null value.
                ret.Data = Response;
                ret.Success = true;
                return true;

            }
            catch (Exception e)
            {
                ret.Success = false;
                ret.LastException = e;
                return false;
            }
            finally
            {
                Imp?.undoImpersonation();
            }
        }
        /// <summary>
        /// Prints the report mapped to Entity.Name on the printer assigned to IdTerminal, filtered
        /// to the single record named by Entity.Where. Returns false, with the exception in
        /// ret.LastException, when any step fails: mapping, printer lookup, report load or
        /// printing.
        /// </summary>
        public static bool Printer(EntityObject Entity, int IdTerminal, ref ProcessManager.ProcessHelper ret)
        {
            Impersonate Imp = null;
            try
            {

                BaseCollection Response = new BaseCollection();

                //==================================================================================
                // Identifica el nombre seleccionado del albaran
                //==================================================================================
                string nombreAlbaran = Entity.Name.ToString();
                //==================================================================================
                // Obtiene la primary key del objecto y el valor de la llave que se le dio la opcion
                // de imprimir
                //==================================================================================
                string[] palabras = Entity.Where.ToString().Split('=');
                // Entity.Where is expected to be "key=value". For "IdAlbaran=125", pk is
                // "IdAlbaran" and pkValue is "125"; text after a second '=' is dropped.
                string pk = palabras[0];
                // With no '=' the split gives one element, so this index throws before
                // impersonation starts; the outer catch reports it.
                string pkValue = palabras[1];
                //==================================================================================
                // Configura la conexion con el servidor
                //==================================================================================
                Imp = new Impersonate();
                Imp.startImpersonation();
                DataManager DB_AD = new OBRIVIA.Data.DataManager("DataConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext);
                DataManager DB_AD_Conf = new OBRIVIA.Data.DataManager("ConfConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["ConfConnectionString"].SQLContext);
                //==================================================================================
                // Identifica el reporte relacionado al objecto transportador 
                //==================================================================================
                string nombreReporte = Convert.ToString(DB_AD_Conf.DataTable("SELECT ReportName " +
                                                                           "FROM Objects_Reports " +
                                                                           "WHERE ObjectName = @ObjectName",
                                                                           new List<DbParameter> { new SqlParameter("@ObjectName", nombreAlbaran) }).Rows[0]["ReportName"]);
                // The report file name is the mapped name plus ".rpt", for example "Albaran"
                // becomes "Albaran.rpt".
                string nombreReporteCompleto = nombreReporte + ".rpt";
                //==================================================================================
                // Obtiene el nombre de la impresora seleccionada
                //==================================================================================
                DataTable nombreImp = DB_AD.DataTable("SELECT IMPRESORA FROM [TempAsis_Terminales_Impresoras] WHERE IdTerminal = @IdTerminal AND ReportName = @ReportName ORDER BY IdDoc DESC",
                    new List<DbParameter> { new SqlParameter("@IdTerminal", IdTerminal.ToString()), new SqlParameter("@ReportName", nombreReporte) });
                string Impresora;
                // ORDER BY IdDoc DESC makes Rows[0] the newest assignment if more than one row
                // exists. No rows means no printer is assigned for this terminal and report.
                if (nombreImp.Rows.Count != 0)
                {
                    // Convert.ToString maps DBNull to an empty string, so a NULL printer and an
                    // empty name are both rejected by the same check.
                    if (Convert.ToString(nombreImp.Rows[0]["IMPRESORA"]) != "")
                    {
                        Impresora = Convert.ToString(nombreImp.Rows[0]["IMPRESORA"]);
                    }
                    else
                    {
                       
                        throw new System.InvalidOperationException("Impresora incorrecta");
                    }

                }
                else
                {
                    throw new System.InvalidOperationException("El terminal no tiene impresoras asignadas");
                }
                //==================================================================================
                // Consigue la ubicacion donde se cuentran los reportes 
                //==================================================================================
                string pathBin = AppDomain.CurrentDomain.BaseDirectory;
                // Reports are loaded from custom\Reports under the application base directory; the
                // segment uses a Windows backslash separator.
                string pathReports = Path.Combine(pathBin, "custom\\Reports", nombreReporteCompleto);
                //==================================================================================
                // Comienza a configurar el reporte
                //==================================================================================
                using ReportDocument oReport = new ReportDocument();
                // Load throws when the file is missing or invalid; the using declaration disposes
                // the document on both success and failure.
                oReport.Load(pathReports);

                //==================================================================================
                // Identifica y asigna la conexión a la DB
                //==================================================================================

                SqlConnectionStringBuilder strBuilder = new SqlConnectionStringBuilder(ret.ConfToken.UserSecurity.ConnectionStrings.MainDataConnString);
                // Server, database and SQL login all come from the token's MainDataConnString
                // rather than the named DataConnectionString. The report connections below are
                // switched to these credentials with IntegratedSecurity turned off.
                string server = strBuilder.DataSource;
                string userId = strBuilder.UserID;
                string database = strBuilder.InitialCatalog;
                string password = strBuilder.Password;

                // Each pass of the outer loop resets every connection again, so with two
                // connections SetConnection runs four times; every connection ends with the same
                // server, database and login.
                foreach (IConnectionInfo connection in oReport.DataSourceConnections)
                {
                    connection.IntegratedSecurity = false;
                    for (int i = 0; i < oReport.DataSourceConnections.Count; i++)
                    {
                        oReport.DataSourceConnections[i].SetConnection(server, database, userId, password);
                    }
                }

                ConnectionInfo connectionInfo = new ConnectionInfo
                {
                    DatabaseName = database,
                    ServerName = server,
                    UserID = userId,
                    Password = password
                };

                // Every table in the main report gets its LogOnInfo replaced with the same
                // connection values. Subreports are handled only through their
                // DataSourceConnections below.
                foreach (CrystalDecisions.CrystalReports.Engine.Table table in oReport.Database.Tables)
                {
                    TableLogOnInfo tableLogOnInfo = table.LogOnInfo;
                    tableLogOnInfo.ConnectionInfo = connectionInfo;
                    table.ApplyLogOnInfo(tableLogOnInfo);
                }
                //==================================================================================
                // Identifica si el albaran tiene un subreporte y el subreporte también se le asigna 
                // la conexion de las lineas anteriores
                //==================================================================================
                foreach (ReportDocument subreport in oReport.Subreports)
                {
                    // Same nested pattern as the main report, applied to each subreport's own
                    // connections.
                    foreach (IConnectionInfo connection in subreport.DataSourceConnections)
                    {

                        connection.IntegratedSecurity = false;

                        for (int i = 0; i < subreport.DataSourceConnections.Count; i++)
                        {
                            subreport.DataSourceConnections[i].SetConnection(server, database, userId, password);
                        }
                    }
                }

                oReport.SetDatabaseLogon(server, database, userId, password, true);
                //==================================================================================
                // Filtra los reportes basado en la primary key del button de Create_Report
                //==================================================================================
                string recordSelectionFormula = "{" + pk + "}=" + pkValue;
                if (!string.IsNullOrEmpty(oReport.RecordSelectionFormula))
                {
                    // An existing formula in the report is kept and combined with the record
                    // filter, for example "{X}>0 and {IdAlbaran}=125", so both conditions apply.
                    oReport.RecordSelectionFormula = oReport.RecordSelectionFormula + " and " + recordSelectionFormula;
                }
                else
                {
                    oReport.RecordSelectionFormula = recordSelectionFormula;
                }
                //==================================================================================
                // Por ultimo imprime el reporte en la impresora configurada
                //==================================================================================
                oReport.PrintOptions.PrinterName = Impresora;
                // Printing uses the printer name saved by AssignPrinter; start and end pages of 0
                // select the whole report.
                oReport.PrintToPrinter(0, true, 0, 0);

                ret.Data = Response;
                ret.Success = true;
                return true;

            }
            catch (Exception e)
            {
                // Exceptions thrown deliberately above, such as "El terminal no tiene impresoras
                // asignadas", end up here and are handed back through ret.LastException.
                ret.Success = false;
                ret.LastException = e;
                return false;
            }
            finally
            {
                Imp?.undoImpersonation();
            }
        }
    }
}
