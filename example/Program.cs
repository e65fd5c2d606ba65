// The host's part, and no more: it signs one user in, keeps that user's ConfToken in the session as
// the web host does, and makes one process call a typed line, for the record the user stands on:
//   method|object|where|argument|argument...
// then prints what the ProcessHelper holds. See README.md for sample lines.
using System;
using System.Configuration;
using System.Globalization;
using System.Linq;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using OBRIVIA.Mocks;
using OBRIVIA.Objects;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Web;

public static class Program
{
    static void Main()
    {
        SignIn(ConfigurationManager.AppSettings["UserName"]);
        string line;
        while ((line = Console.ReadLine()) != null)
        {
            if (line.Trim().Length == 0) continue;
            try
            {
                var ret = Call(line);
                Console.WriteLine("Success: {0}\nSuccessMessage: {1}\nWarningMessage: {2}\nLastException: {3}\nJSCode: {4}\nData: {5}\n",
                    ret.Success, ret.SuccessMessage, ret.WarningMessage, ret.LastException?.Message, ret.JSCode, ret.Data);
            }
            catch (Exception e)
            {
                Console.WriteLine("Call failed: " + (e.InnerException ?? e).Message + "\n");
            }
        }
    }

    // The web context of one request by the user.
    public static void SignIn(string user)
    {
        HttpContextManager.SetCurrentContext(MockHelper.GetMockedHttpContext(), user);
    }

    // Finds the method by its full name, builds the entity or collection that it takes, converts the
    // arguments to its parameters' types and calls it with the session's token.
    public static ProcessHelper Call(string line)
    {
        if (GlobalVars.ConfToken == null)
            GlobalVars.SetConfToken(new ConfToken(new UserConnectionCollection("ConfConnectionString", "DataConnectionString"),
                System.Web.HttpContext.Current.User.Identity.Name));
        var ret = new ProcessHelper { ConfToken = GlobalVars.ConfToken };
        string[] part = line.Split('|');
        int dot = part[0].LastIndexOf('.');
        var type = new[] { typeof(garroZo.Util).Assembly, typeof(CalleVio.Print).Assembly }
            .Select(a => a.GetType(part[0].Substring(0, dot))).First(t => t != null);
        var method = type.GetMethod(part[0].Substring(dot + 1));
        var parameters = method.GetParameters();
        string where = part.Length > 2 && part[2].Length > 0 ? part[2] : null;
        var args = new object[parameters.Length];
        args[0] = parameters[0].ParameterType == typeof(EntityCollection)
            ? (object)new EntityCollection(part[1], where, ret.ConfToken)
            : new EntityObject(part[1], where, ret.ConfToken);
        for (int i = 1; i < args.Length - 1; i++)
            args[i] = Convert.ChangeType(i + 2 < part.Length ? part[i + 2] : null, parameters[i].ParameterType, CultureInfo.InvariantCulture);
        args[args.Length - 1] = ret;
        method.Invoke(null, args);
        return ret;
    }
}
