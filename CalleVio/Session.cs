/*
 * Manages the server side of a handheld terminal session: login, logout and periodic validation.
 * Login runs a stored procedure and keeps the SQL instructions it returns as the connection's
 * SQLContext. It then looks up the machine name, session document id and machine type, writes them
 * with the terminal and warehouse ids into the user's DefaultVars, and returns a client script
 * carrying them. Logout and validation build their DataManager from that stored SQLContext and
 * read the DefaultVars that login wrote, so login has to run first. Each public method reports
 * through the ref ProcessHelper (Success, LastException, WarningMessage, JSCode) as well as
 * through its bool return.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using OBRIVIA.Configuration.Tokens;
using OBRIVIA.Data;
using static OBRIVIA.Processing.ProcessManager;
using OBRIVIA.Utilities.General;
using OBRIVIA.Web;
using OBRIVIA.Objects;

namespace CalleVio
{
    public static class Session
    {
        /// <summary>
        /// Starts a terminal session for the logged-in user. Any exception, including a missing or
        /// null login variable, a lookup that returns no row or a DBNull value, or a failed
        /// procedure call, is caught below, so the method returns false with the exception in
        /// ret.LastException. A "guest" login skips the whole session block and still returns true,
        /// with a script built from the empty name and null ids.
        /// </summary>
        public static bool PDAAfterLoginERP(EntityObject Entity, int IdAlmacen, int IdTerminal, string IdMaquina, ref ProcessHelper ret)
        {
            // Kept outside the try so the script built after it can use the values read inside.
            string nombre_maquina = "";
            int? iMiSesionIdDocSesion = null;
            int? iMiSesionIdTipoMaquina = null;

            try
            {
                if (ret.ConfToken.UserSecurity.get_DefaultVar("currentUserLogin").ToString().ToLower() != "guest")
                {

                    #region -< Crear MiSesion >-

                    // Starts empty and is filled with the instructions returned by
                    // pSGA_PDA_Sesion. It is then stored as the connection's SQLContext, which the
                    // logout and validation methods pass to their own DataManager.
                    ArrayList SQLContextTemp = new ArrayList();

                    DataManager localDM = new DataManager("DataConnectionString", false, SQLContextTemp);

                    DataSet resultInsertDS = new DataSet();

                    BaseCollection instructionsParams = new BaseCollection();

                    // The employee and branch ids come from the reference and subReference login
                    // variables and are converted with Convert.ToInt32 below, so a blank or
                    // non-numeric value ends the login with an exception.
                    if (Util.IsBlank(ret.ConfToken.UserSecurity.get_DefaultVar("currentReference")))
                    {
                        throw new ArgumentException("Error creando Ahora Sesion. El campo reference debe incluir el IdEmpleado");
                    }

                    if (Util.IsBlank(ret.ConfToken.UserSecurity.get_DefaultVar("currentSubReference")))
                    {
                        throw new ArgumentException("Error creando Ahora Sesion. El campo subReference debe incluir el IdDelegacion");
                    }

                    if (Util.IsBlank(IdTerminal))
                    {
                        throw new ArgumentException("Error creando PDA Sesion. El IdTerminal no puede ser nulo");
                    }

                    instructionsParams.Add("IdAplicacion", "Obrivia");
                    instructionsParams.Add("IdEmpleado", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentReference"))); // IdEmpleado
                    instructionsParams.Add("IdDelegacion", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentSubReference"))); // IdDelegacion
                    instructionsParams.Add("IdTerminal", IdTerminal);
                    instructionsParams.Add("IdMaquina", IdMaquina);
                    instructionsParams.Add("IdAlmacen", IdAlmacen);

                    // On success, the first result table is expected to hold one SQLInstruction
                    // per row. On failure, the else branch throws with the manager's error
                    // message.
                    if (localDM.ExecuteStoredResult("pSGA_PDA_Sesion", instructionsParams, ref resultInsertDS, "SQLInstruction,ErrorMsg"))
                    {
                        foreach (DataRow sqlRow in resultInsertDS.Tables[0].Rows)
                        {
                            SQLContextTemp.Add(sqlRow["SQLInstruction"]);
                        }

                        // Replaces any context stored by an earlier session, so later DataManagers
                        // for this user are built with these instructions.
                        ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext = SQLContextTemp;

                        // A null machine id is sent as an empty string. The cast below throws if
                        // no article matches or if its description is DBNull.
                        DataTable result = localDM.DataTable("SELECT Descrip from Articulos WHERE IdArticulo=@IdMaquina", new List<DbParameter> { new SqlParameter("@IdMaquina", IdMaquina ?? string.Empty) });
                        nombre_maquina = (string) result.Rows[0][0];

                        // The scalar function's value becomes the session document id. The client
                        // must send it back to PDAValidaSesion.
                        result = localDM.DataTable("SELECT dbo.fundameIdDocsesion()");
                        iMiSesionIdDocSesion = (int)result.Rows[0][0];

                        // Both columns are selected, but only IdTipoMaquina (column 0) is kept.
                        result = localDM.DataTable("SELECT IdTipoMaquina, IdSubtipoMaq from Articulos_Maquinas WHERE IdArticulo = @IdMaquina", new List<DbParameter> { new SqlParameter("@IdMaquina", IdMaquina ?? string.Empty) });
                        iMiSesionIdTipoMaquina = (int)result.Rows[0][0];

                        // Each of the following blocks checks for the key first, so a value from
                        // an earlier login is overwritten in place rather than added again.
                        if (ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentIdDocSesion"))
                        {
                            ret.ConfToken.UserSecurity.DefaultVars["currentIdDocSesion"] = iMiSesionIdDocSesion;
                        }
                        else
                        {
                            ret.ConfToken.UserSecurity.DefaultVars.Add("currentIdDocSesion", iMiSesionIdDocSesion);
                        }

                        if (ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentIdAlmacen"))
                        {
                            ret.ConfToken.UserSecurity.DefaultVars["currentIdAlmacen"] = IdAlmacen;
                        }
                        else
                        {
                            ret.ConfToken.UserSecurity.DefaultVars.Add("currentIdAlmacen", IdAlmacen);
                        }

                        if (ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentIdTerminal"))
                        {
                            ret.ConfToken.UserSecurity.DefaultVars["currentIdTerminal"] = IdTerminal;
                        }
                        else
                        {
                            ret.ConfToken.UserSecurity.DefaultVars.Add("currentIdTerminal", IdTerminal);
                        }

                        if (ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentMaquina"))
                        {
                            ret.ConfToken.UserSecurity.DefaultVars["currentMaquina"] = IdMaquina;
                        }
                        else
                        {
                            ret.ConfToken.UserSecurity.DefaultVars.Add("currentMaquina", IdMaquina);
                        }

                        if (ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentNombreMaquina"))
                        {
                            ret.ConfToken.UserSecurity.DefaultVars["currentNombreMaquina"] = nombre_maquina;
                        }
                        else
                        {
                            ret.ConfToken.UserSecurity.DefaultVars.Add("currentNombreMaquina", nombre_maquina);
                        }


                        if (ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentTipoMaquina"))
                        {
                            ret.ConfToken.UserSecurity.DefaultVars["currentTipoMaquina"] = iMiSesionIdTipoMaquina;
                        }
                        else
                        {
                            ret.ConfToken.UserSecurity.DefaultVars.Add("currentTipoMaquina", iMiSesionIdTipoMaquina);
                        }

                        // Runs after all the context values are written, so the refresh receives a
                        // UserSecurity that already holds the new session data.
                        ret.ConfToken.UserSecurity.Profile.ActiveInterface.refreshNodes(ret.ConfToken.UserSecurity);

                        // Only when the application instance reports the "Evaluation" type is the
                        // script stored in GlobalData. In the browser, that script opens
                        // AfterLogin if no machine is set and starts one interval alert per page,
                        // kept in the body's data, every 600000 ms (10 minutes).
                        if (((dynamic)System.Web.HttpContext.Current.ApplicationInstance).LGetValue("type") == "Evaluation")
                        {
                            GlobalVars.GlobalData["GARVOTRAIntervalId"] = "if ( !obrivia.context.currentMaquina && (!obrivia.history.get($('#realMain')).processname || obrivia.history.get($('#realMain')).processname.toString().toLowerCase() != 'afterlogin')) { !obrivia.context.currentMaquin && obrivia.nav.execProcess('AfterLogin');} let intervalId = $('body').data('intervalId'); if (!intervalId){intervalId = setInterval(() => {obrivia.msg.alert('Licencia de evaluación. Por favor, renueva o valida la licencia');}, 600000);$('body').data('intervalId', intervalId); }";
                        }

                        ret.Success = true;
                    }
                    else
                    {
                        // Uses the manager's ErrorMessage when it has one, otherwise the inner
                        // exception's message, and keeps LastException as the inner exception of
                        // the thrown one.
                        throw new InvalidOperationException(!string.IsNullOrEmpty(localDM.ErrorMessage) ? localDM.ErrorMessage : localDM.LastException.InnerException.Message, localDM.LastException);
                    }
                }
                #endregion
            }
            catch (Exception exc)
            {
                ret.Success = false;
                ret.LastException = exc;

                return false;
            }

            ret.Success = true;
            // All six values are placed in single-quoted JavaScript strings. The two free-text
            // values go through JavaScriptStringEncode so that quotes inside them cannot end the
            // literal. A null nullable id formats as an empty string, for example doc 57,
            // warehouse 3, terminal 12 gives "obrivia.pda.afterLogin('57','3','12',...".
            ret.JSCode = string.Format("obrivia.pda.afterLogin('{0}','{1}','{2}','{3}','{4}','{5}');", iMiSesionIdDocSesion, IdAlmacen, IdTerminal, System.Web.HttpUtility.JavaScriptStringEncode(IdMaquina), System.Web.HttpUtility.JavaScriptStringEncode(nombre_maquina), iMiSesionIdTipoMaquina);
            return true;
        }

        /// <summary>
        /// Closes the terminal session opened by PDAAfterLoginERP and returns false with
        /// ret.LastException set if anything throws. A "guest" login does nothing and returns true.
        /// </summary>
        public static bool PDAAfterLogoutERP(EntityObject Entity, ref ProcessHelper ret)
        {

            try
            {
                if (ret.ConfToken.UserSecurity.get_DefaultVar("currentUserLogin").ToString().ToLower() != "guest")
                {

                    #region -< Cerrar MiSesion >-

                    ArrayList SQLContextTemp = new ArrayList();

                    // Built from the context stored at login, which the new context below then
                    // replaces.
                    DataManager localDM = new DataManager("DataConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext);

                    DataSet resultInsertDS = new DataSet();

                    BaseCollection instructionsParams = new BaseCollection();

                    if (Util.IsBlank(ret.ConfToken.UserSecurity.get_DefaultVar("currentReference")))
                    {
                        throw new ArgumentException("Error creando Ahora Sesion. El campo reference debe incluir el IdEmpleado");
                    }

                    if (Util.IsBlank(ret.ConfToken.UserSecurity.get_DefaultVar("currentSubReference")))
                    {
                        throw new ArgumentException("Error creando Ahora Sesion. El campo subReference debe incluir el IdDelegacion");
                    }


                    // The application id comes from the ProjectName app setting here. Login sends
                    // a fixed literal instead.
                    instructionsParams.Add("IdAplicacion", OBRIVIA.Config.AppSettings["ProjectName"].Value);
                    instructionsParams.Add("IdEmpleado", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentReference"))); // IdEmpleado
                    instructionsParams.Add("IdDelegacion", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentSubReference"))); // IdDelegacion


                    // As at login, the rows of the first table supply the new SQLContext. A failed
                    // call throws with the same message choice.
                    if (localDM.ExecuteStoredResult("pSGA_PDA_Sesion_LogOut", instructionsParams, ref resultInsertDS, "SQLInstruction,ErrorMsg"))
                    {
                        foreach (DataRow sqlRow in resultInsertDS.Tables[0].Rows)
                        {
                            SQLContextTemp.Add(sqlRow["SQLInstruction"]);
                        }

                        ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext = SQLContextTemp;
                    }
                    else
                    {
                        throw new InvalidOperationException(!string.IsNullOrEmpty(localDM.ErrorMessage) ? localDM.ErrorMessage : localDM.LastException.InnerException.Message, localDM.LastException);
                    }
                }
                #endregion
            }
            catch (Exception exc)
            {
                ret.Success = false;
                ret.LastException = exc;

                return false;
            }

            ret.Success = true;
            return true;
        }

        /// <summary>
        /// Compares the session document id held by the client with the one stored at login, and
        /// runs pSGA_PDA_Sesion_Check only when they match. Every path, including a caught
        /// exception, returns true and sets Success. A mismatch or a failure is signalled by the
        /// re-login script in JSCode, together with WarningMessage or LastException.
        /// </summary>
        public static bool PDAValidaSesion(EntityObject Entity, int IdDocSesionJS, ref ProcessHelper ret)
        {

            // Primero valido
            int sessionDocSesion;
            int? miSesionIdDocSesion = null;

            BaseCollection instructionsParams = new BaseCollection();

            try
            {
                    // Compruebo que IdDocSesion exista. Si no existe entonces hago logoff.
                    if (!ret.ConfToken.UserSecurity.DefaultVars.ContainsKey("currentIdDocSesion"))
                {
                    // A session that never reached the DefaultVars write in login lands here and
                    // is sent back to the AfterLogin process.
                    ret.WarningMessage = "Los datos de login de servidor y PDA no coinciden. Vuelva a loguearse.";
                    ret.JSCode = "obrivia.nav.execProcess('AfterLogin', '', '', null, null, 'current', false, null);";

                    ret.Success = true;
                    return true;
                }

                // A stored value that does not parse as an int leaves the id null. The comparison
                // below then fails, because a null int? never equals the client's int.
                if (!int.TryParse(ret.ConfToken.UserSecurity.get_DefaultVar("currentIdDocSesion").ToString(), out sessionDocSesion))
                {
                    miSesionIdDocSesion = null;
                }
                else
                {
                    miSesionIdDocSesion = sessionDocSesion;
                }

                // Passes only on a real match. For example, 57 and 57 goes on to the database
                // check, 57 and 58 goes to the mismatch branch, and 0 and 0 is treated as a
                // mismatch even though the values are equal.
                if (!(miSesionIdDocSesion == 0 && IdDocSesionJS == 0) && miSesionIdDocSesion == IdDocSesionJS)
                {

                    DataManager localDM = new DataManager("DataConnectionString", false, ret.ConfToken.UserSecurity.ConnectionStrings["DataConnectionString"].SQLContext);

                    DataSet resultMsg = new DataSet();

                    instructionsParams.Add("IdDocSesion", IdDocSesionJS);
                    instructionsParams.Add("IdAplicacion", OBRIVIA.Config.AppSettings["ProjectName"].Value);
                    instructionsParams.Add("IdEmpleado", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentReference"))); // IdEmpleado
                    // Reads the terminal, machine and warehouse that login stored. A missing value
                    // throws here and is handled by the catch below.
                    instructionsParams.Add("IdTerminal", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentIdTerminal")));
                    instructionsParams.Add("IdMaquina", ret.ConfToken.UserSecurity.get_DefaultVar("currentMaquina").ToString());
                    instructionsParams.Add("IdAlmacen", Convert.ToInt32(ret.ConfToken.UserSecurity.get_DefaultVar("currentIdAlmacen")));

                    if (localDM.ExecuteStoredResult("pSGA_PDA_Sesion_Check", instructionsParams, ref resultMsg, "SQLInstruction,ErrorMsg"))
                    {
                        // The Mensaje entry is read back from the parameter collection after the
                        // call. A non-empty message is shown to the user and reopens AfterLogin,
                        // while an empty one leaves the session as it is.
                        if (!String.IsNullOrEmpty(instructionsParams["Mensaje"].ToString()))
                        {
                            ret.WarningMessage = instructionsParams["Mensaje"].ToString();
                            ret.JSCode = "obrivia.nav.execProcess('AfterLogin', '', '', null, null, 'current', false, null);";

                        }
                        ret.Success = true;
                        return true;
                    }
                    else
                    {
                        throw new InvalidOperationException(!String.IsNullOrEmpty(localDM.ErrorMessage) ? localDM.ErrorMessage : localDM.LastException.InnerException.Message, localDM.LastException);
                    }
                }
                else
                {
                    // Reached on a mismatch. The method still ends through the shared success
                    // return below.
                    ret.WarningMessage = "Los datos de login de servidor y PDA no coinciden. Vuelva a loguearse.";
                    ret.JSCode = "obrivia.nav.execProcess('AfterLogin', '', '', null, null, 'current', false, null);";
                }
            }

            catch (Exception exc)
            {
                // An exception does not turn into a false result: the exception is recorded and
                // the client is sent to AfterLogin as on a mismatch.
                ret.Success = true;
                ret.LastException = exc;
                ret.JSCode = "obrivia.nav.execProcess('AfterLogin', '', '', null, null, 'current', false, null);";
                return true;
            }
            ret.Success = true;
            return true;
        }


        #region " Private Functions "
        /// <summary>
        /// Builds a new ConfToken from the current connection strings and login. Under a
        /// process-wide lock, it stores that token in the user's session entry under "ConfToken",
        /// replacing an existing entry or adding one. When there is no session, the new token is
        /// discarded.
        /// </summary>
        private static void RefreshConfToken(ref ProcessHelper ret)
        {
            // Constructed before taking the lock, so only the session write is serialized.
            var UserTokens = new ConfToken(ret.ConfToken.UserSecurity.ConnectionStrings, ret.ConfToken.UserSecurity.get_DefaultVar("currentUserLogin"));

            lock (RefreshConfTokenLock)
            {
                if (MySession.HasSession)
                {
                    if (MySession.UserSession(ret.ConfToken.UserSecurity.get_DefaultVar("currentUserLogin")).ContainsKey("ConfToken"))
                    {
                        MySession.UserSession(ret.ConfToken.UserSecurity.get_DefaultVar("currentUserLogin"))["ConfToken"] = UserTokens;
                    }
                    else
                    {
                        MySession.UserSession(ret.ConfToken.UserSecurity.get_DefaultVar("currentUserLogin")).Add("ConfToken", UserTokens);
                    }
                }
            }
        }
        #endregion

        #region private variables

        /// <summary>
        /// Static, so every call in the process shares this single lock around session updates.
        /// </summary>
        private static object RefreshConfTokenLock = new object();
        #endregion

    }
}
