using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Web;

// Each test starts a new session as the user and makes its calls as the host does, through the
// example's Program.Call.
public abstract class HostTest
{
    protected const string Conf = "ConfConnectionString", Data = "DataConnectionString";

    protected HostTest(string user = "admin")
    {
        MySession.Clear();
        Program.SignIn(user);
    }

    protected static object Value(string connection, string sql) => new DataManager(connection).GetValue(sql);

    protected static void Sql(string connection, string sql) => new DataManager(connection).ExecuteSqlWithError(sql);
}
