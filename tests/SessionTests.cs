/*
 * Tests the CalleVio.Session calls a PDA makes, each through Program.Call on sysUser with the
 * admin where clause. The tests show that login adds a row to PDA_Sesiones, keeps its id in the
 * token's default variable currentIdDocSesion and adds SET @IdDocSesion to the data connection's
 * SQL context. Validation compares a given id with the token's, and logout closes the row and
 * replaces that context. LastSession takes the highest id as the session just opened.
 */
using System;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Processing;
using OBRIVIA.Web;

[TestClass]
public class SessionTests : HostTest
{
    const string Mismatch = "Los datos de login de servidor y PDA no coinciden. Vuelva a loguearse.";
    /// <summary>
    /// Script the PDA is sent to on any failed validation.
    /// </summary>
    const string ToAfterLogin = "obrivia.nav.execProcess('AfterLogin', '', '', null, null, 'current', false, null);";

    /// <summary>
    /// Passes 1, 7 and a machine; these reappear in the answer script after the session id.
    /// </summary>
    static ProcessManager.ProcessHelper Login(string machine = "M1") =>
        Program.Call("CalleVio.Session.PDAAfterLoginERP|sysUser|UserName='admin'|1|7|" + machine);

    static ProcessManager.ProcessHelper Validate(int idDocSesion) =>
        Program.Call("CalleVio.Session.PDAValidaSesion|sysUser|UserName='admin'|" + idDocSesion);

    static int LastSession() => Convert.ToInt32(Value(Data, "SELECT MAX(IdDocSesion) FROM PDA_Sesiones"));

    /// <summary>
    /// Lets a test change user partway, as the HostTest constructor does at the start.
    /// </summary>
    static void SignInAs(string user)
    {
        MySession.Clear();
        Program.SignIn(user);
    }

    [TestMethod]
    public void Login_OpensTheSession_KeepsItOnTheToken_AndAnswersAfterLogin()
    {
        var ret = Login();
        Assert.IsTrue(ret.Success, ret.LastException?.Message);
        int id = LastSession();
        // After the id and the three login values come two values looked up for machine M1.
        Assert.AreEqual($"obrivia.pda.afterLogin('{id}','1','7','M1','Carretilla elevadora 1','2');", ret.JSCode);
        Assert.AreEqual(id.ToString(), ret.ConfToken.UserSecurity.get_DefaultVar("currentIdDocSesion"));
        Assert.AreEqual($"SET @IdDocSesion = {id}", ret.ConfToken.UserSecurity.ConnectionStrings[Data].SQLContext[0]);
        // Login also puts a notice into GlobalVars.
        StringAssert.Contains((string)GlobalVars.GlobalData["GARVOTRAIntervalId"], "Licencia de evaluación");
    }

    [TestMethod]
    public void Login_AsGuest_OpensNoSession()
    {
        // Logs in as admin first so before is a real session id.
        Login();
        int before = LastSession();
        SignInAs("guest");
        var ret = Login();
        Assert.IsTrue(ret.Success);
        // A guest gets an empty id and empty looked-up values, and no row is added.
        Assert.AreEqual("obrivia.pda.afterLogin('','1','7','M1','','');", ret.JSCode);
        Assert.AreEqual(before, LastSession());
    }

    [TestMethod]
    public void Login_Fails_WithABlankReferenceOrSubReference_OrAMachineWithNoArticle()
    {
        Sql(Conf, "DELETE FROM AspNetUsers WHERE UserName IN ('sinref', 'sinsub')");
        // sinref has a NULL Reference and sinsub a blank SubReference; each is refused naming its
        // field.
        Sql(Conf, "INSERT INTO AspNetUsers (Id, UserName, Reference, SubReference) VALUES (UUID(), 'sinref', NULL, '1'), (UUID(), 'sinsub', '1', ' ')");
        SignInAs("sinref");
        StringAssert.Contains(Login().LastException.Message, "El campo reference debe incluir el IdEmpleado");
        SignInAs("sinsub");
        StringAssert.Contains(Login().LastException.Message, "El campo subReference debe incluir el IdDelegacion");

        SignInAs("admin");
        // An unknown machine fails and leaves no session id on the token.
        var ret = Login("NOEXISTE");
        Assert.IsFalse(ret.Success);
        Assert.IsFalse(ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentIdDocSesion"));
    }

    [TestMethod]
    public void ValidaSesion_PassesOnlyTheTokensOwnOpenSession()
    {
        // Before any login the token has no session, so validation fails and sends the PDA back.
        var ret = Validate(0);
        Assert.AreEqual(Mismatch, ret.WarningMessage, "no session on the token");
        Assert.AreEqual(ToAfterLogin, ret.JSCode);

        Login();
        int id = LastSession();
        ret = Validate(id);
        Assert.IsTrue(ret.Success);
        Assert.IsNull(ret.WarningMessage);
        Assert.IsNull(ret.JSCode);

        // Any id other than the token's is a mismatch.
        ret = Validate(id + 1);
        Assert.AreEqual(Mismatch, ret.WarningMessage);
        Assert.AreEqual(ToAfterLogin, ret.JSCode);

        // Setting the token's id to 0 counts as no session, as the missing id does.
        ret.ConfToken.UserSecurity.DefaultVars["currentIdDocSesion"] = 0;
        Assert.AreEqual(Mismatch, Validate(0).WarningMessage, "zero is no session");
    }

    [TestMethod]
    public void Logout_ClosesTheSession()
    {
        Login();
        int id = LastSession();
        var ret = Program.Call("CalleVio.Session.PDAAfterLogoutERP|sysUser|UserName='admin'");
        Assert.IsTrue(ret.Success, ret.LastException?.Message);
        Assert.AreEqual(0, Convert.ToInt32(Value(Data, "SELECT COUNT(*) FROM PDA_Sesiones WHERE Abierta = 1 AND IdEmpleado = 1")));
        // Exactly one statement shows the logout's context replaced the login's instead of being
        // appended.
        CollectionAssert.AreEqual(new[] { "SET @IdDocSesion = NULL" }, ret.ConfToken.UserSecurity.ConnectionStrings[Data].SQLContext, "the logout's context replaces the login's");

        // The old id now gets the not-open message, not the mismatch one.
        ret = Validate(id);
        Assert.AreEqual("La sesión de la PDA no está abierta. Vuelva a loguearse.", ret.WarningMessage);
        Assert.AreEqual(ToAfterLogin, ret.JSCode);
    }
}
