/*
 * Tests the garroZo calls through Program.Call, where each string holds a method name, an object,
 * a where clause and arguments separated by '|', and then reads the Conf or Data database directly
 * with HostTest's Value and Sql. They cover turning push on and off, linking employee 2 to
 * warehouses, and creating a sign-in user for an employee, including which refusal wins when
 * several apply. The link and user tests delete the rows they will count before calling, so rows
 * left by earlier runs don't change the counts.
 */
using System;
using Microsoft.VisualStudio.TestTools.UnitTesting;
using OBRIVIA.Data;
using OBRIVIA.Web;

[TestClass]
public class GarroZoTests : HostTest
{
    /// <summary>
    /// Call prefix for employee 2; tests append a warehouse id and a true/false flag, so "5|false"
    /// adds warehouse 5 and keeps any other links.
    /// </summary>
    const string Asignar = "garroZo.Empleado.AsignarAlmacen|Empleados|IdEmpleado=2|";

    /// <summary>
    /// Counts only the two push jobs, so 2 means both are enabled and 0 means both are disabled.
    /// </summary>
    static int EnabledJobs() => Convert.ToInt32(Value(Conf, "SELECT COUNT(*) FROM Jobs WHERE Enabled = 1 AND JobName IN ('sat_notificaciones_push', 'SendPushMessages')"));

    static object PushAPIKey() => Value(Conf, "SELECT SettingValue FROM Settings WHERE SettingName = 'PushAPIKey'");

    [TestMethod]
    public void ConfigurarPush_OnEnablesBothJobsAndStoresTheKey_OffDisablesThemAndClearsIt()
    {
        // The key holds a single quote, so the check below shows it is stored exactly as sent.
        var ret = Program.Call("garroZo.Util.ConfigurarPush|sysJobs||true|K'1");
        Assert.IsTrue(ret.Success, ret.WarningMessage);
        Assert.AreEqual(2, EnabledJobs());
        Assert.AreEqual("K'1", PushAPIKey());
        Assert.AreEqual("location.reload(true)", ret.JSCode);
        // Besides asking the page to reload, turning push on removes ConfToken from the session.
        Assert.IsFalse(MySession.Contains("ConfToken"), "the session is cleared");

        // Turning push off with a new key still leaves the stored key NULL, not K2.
        ret = Program.Call("garroZo.Util.ConfigurarPush|sysJobs||false|K2");
        Assert.IsTrue(ret.Success, ret.WarningMessage);
        Assert.AreEqual(0, EnabledJobs());
        Assert.AreEqual(DBNull.Value, PushAPIKey());
    }

    [TestMethod]
    public void AsignarAlmacen_AddsALink_AndWithBorrarExistenteLeavesOnlyTheNewOne()
    {
        Sql(Data, "DELETE FROM Almacenes_Empleados WHERE IdEmpleado = 2");
        Assert.IsTrue(Program.Call(Asignar + "5|false").Success);
        Assert.IsTrue(Program.Call(Asignar + "6|false").Success);
        Assert.AreEqual(2, Convert.ToInt32(Value(Data, "SELECT COUNT(*) FROM Almacenes_Empleados WHERE IdEmpleado = 2")));

        // With the flag true, links 5 and 6 are removed before 7 is added, so GROUP_CONCAT gives
        // just "7".
        var ret = Program.Call(Asignar + "7|true");
        Assert.IsTrue(ret.Success, ret.WarningMessage);
        Assert.AreEqual("7", Value(Data, "SELECT GROUP_CONCAT(IdAlmacen) FROM Almacenes_Empleados WHERE IdEmpleado = 2"));
    }

    [TestMethod]
    public void AsignarAlmacen_ALinkThatExistsFailsAndKeepsTheOthers()
    {
        Sql(Data, "DELETE FROM Almacenes_Empleados WHERE IdEmpleado = 2");
        Program.Call(Asignar + "5|false");
        // Adding the same link again fails, and the count of 1 shows the first link survives.
        var ret = Program.Call(Asignar + "5|false");
        Assert.IsFalse(ret.Success);
        StringAssert.StartsWith(ret.WarningMessage, "Error al asignar el almacén al empleado.");
        Assert.AreEqual(1, Convert.ToInt32(Value(Data, "SELECT COUNT(*) FROM Almacenes_Empleados WHERE IdEmpleado = 2")));
    }

    [TestMethod]
    public void CrearUsuario_WritesTheSignInRow_AndRefusesASecondOne()
    {
        Sql(Conf, "DELETE FROM AspNetUsers WHERE UserName <> 'admin'");
        var ret = Program.Call("garroZo.Empleado.CrearUsuario|Empleados|IdEmpleado=2|Ana.G");
        Assert.IsTrue(ret.Success, ret.LastException?.Message);
        // Email and both reference columns come from employee 2's record, not from the login
        // given.
        var row = new DataManager(Conf).DataTable("SELECT * FROM AspNetUsers WHERE UserName = 'ana.g'").Rows[0];
        Assert.AreEqual("ana.garcia@localhost", row["Email"]);
        Assert.AreEqual("2", row["Reference"]);
        Assert.AreEqual("2", row["SubReference"]);

        // A second user for the same employee is refused whatever login is asked for.
        ret = Program.Call("garroZo.Empleado.CrearUsuario|Empleados|IdEmpleado=2|Otro");
        Assert.IsFalse(ret.Success);
        Assert.AreEqual("El empleado Ana código 2 ya tiene un usuario creado.", ret.LastException.Message);
    }

    // Each case fails two checks; the first in order speaks.
    [TestMethod]
    public void CrearUsuario_ChecksInOrder()
    {
        Sql(Conf, "DELETE FROM AspNetUsers WHERE UserName <> 'admin'");
        // Employee 1 already has a user (see the admin case below), yet the missing-login refusal
        // is the one reported.
        StringAssert.Contains(Refusal("1|NOLOGIN"), "no tiene asignado un inicio de sesión");
        StringAssert.Contains(Refusal("2| "), "no tiene asignado un inicio de sesión");
        StringAssert.Contains(Refusal("1|admin"), "ya tiene un usuario creado");
        // Employee 3 lacks an email and admin is taken; the email check comes first.
        StringAssert.Contains(Refusal("3|admin"), "no tiene informado una dirección de correo");
        // Admin clashes with the existing admin despite the different case.
        Assert.AreEqual("Ya existe un usuario con login admin", Refusal("2|Admin"));
        // Once another user holds Ana's email, that clash is reported before the login clash.
        Sql(Conf, "INSERT INTO AspNetUsers (Id, UserName, Email) VALUES (UUID(), 'otro', 'ana.garcia@localhost')");
        Assert.AreEqual("Ya existe un usuario con e-mail ana.garcia@localhost", Refusal("2|Admin"));
    }

    /// <summary>
    /// Takes "employee|login", asserts the call fails and returns its exception message.
    /// </summary>
    static string Refusal(string employeeAndLogin)
    {
        var part = employeeAndLogin.Split('|');
        var ret = Program.Call("garroZo.Empleado.CrearUsuario|Empleados|IdEmpleado=" + part[0] + "|" + part[1]);
        Assert.IsFalse(ret.Success);
        return ret.LastException.Message;
    }
}
