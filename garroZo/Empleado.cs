/*
 * Static helpers for an employee entity that report their outcome through the ref ProcessHelper
 * and also return it as a bool. AsignarAlmacen works on the entity's own DataManager inside a
 * transaction and writes employee–warehouse rows in Almacenes_Empleados. CrearUsuario uses a
 * separate DataManager on the configuration connection to check AspNetUsers, then inserts a
 * sysUser record. In both, any failure is raised as an exception and turned into a failed Ret in
 * the catch block.
 */
using OBRIVIA.Processing;
using System;
using System.Data;
using System.Text;

using OBRIVIA.Utilities.General;
using OBRIVIA.Objects;
using System.Data.Common;

namespace garroZo
{
    public class Empleado
    {
        /// <summary>
        /// Adds one row to Almacenes_Empleados, and can first remove all other rows for the
        /// employee. For example, with borrarExistente true and IdAlmacen 7, the employee ends up
        /// linked to warehouse 7 only.
        /// </summary>
        public static bool AsignarAlmacen(OBRIVIA.Objects.EntityObject Entity, int IdAlmacen, bool borrarExistente, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            OBRIVIA.Data.DataManager DataManager = Entity.DataManager;
            try
            {
                // Builds the DELETE and the INSERT into one batch so a single ExecuteSql call runs
                // both inside the same transaction.
                var sql = new StringBuilder();

                if (borrarExistente)
                {
                    sql.AppendLine(String.Format("DELETE Almacenes_Empleados WHERE IdEmpleado={0}", Entity["IdEmpleado"]));
                }

                sql.AppendLine(String.Format("INSERT INTO Almacenes_Empleados (IdEmpleado,IdAlmacen) VALUES ({0},{1})", Entity["IdEmpleado"],IdAlmacen));

                DataManager.BeginTrans();
                // A non-zero result counts as success unless LastException is set, and a zero
                // result is always treated as a failure. Either failure throws, so the catch rolls
                // back the DELETE as well.
                if (DataManager.ExecuteSql(sql.ToString()) != 0)
                {
                    if (DataManager.LastException != null)
                    {
                        throw new ArgumentException("Error al asignar el almacén al empleado. \r\n" + Entity.DataManager.LastException.Message);
                    }
                }
                else
                {
                    throw new InvalidOperationException("Error al asignar el almacén al empleado", DataManager.LastException);
                }

                // Ret is filled in before the commit. If CommitTrans throws, the catch sets
                // Success back to false.
                Ret.Success = true;
                Ret.SuccessMessage = "Almacén asignado con éxito al empleado";
                DataManager.CommitTrans();

                return true;
            }
            catch (Exception ex)
            {
                DataManager.RollbackTrans();
                Ret.Success = false;
                Ret.WarningMessage = ex.Message;
                return false;
            }
        }

        /// <summary>
        /// The checks run in this order: login present, no user already pointing at this employee,
        /// email present, email unused, user name unused. The first check that fails throws, and
        /// the catch stores the exception in Ret.LastException.
        /// </summary>
        public static bool CrearUsuario(OBRIVIA.Objects.EntityObject Entity, string Login, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            // AspNetUsers is queried on the configuration connection, not on the entity's
            // connection.
            OBRIVIA.Data.DataManager DataManager = new OBRIVIA.Data.DataManager("ConfConnectionString");
            // Login and email are lowercased so they match the lowercase values written to the
            // user record.
            String UserName = Login.ToLower();
            String eMail = Entity["E_Mail"].ToString().ToLower();
            try
            {
                if ((Login == "NOLOGIN") | (OBRIVIA.Utilities.General.Util.IsBlank(Login)))
                {
                    throw new InvalidOperationException(String.Format("El empleado {0} código {1} no tiene asignado un inicio de sesión.\r\nDebe crear el empleado desde AHORA ERP.", Entity["Nombre"], Entity["IdEmpleado"]));
                }

                if (Convert.ToInt32(DataManager.GetValue(String.Format("SELECT COUNT(1) AS Cant FROM AspNetUsers where Reference='{0}'", Entity["IdEmpleado"]))) > 0)
                {
                    throw new InvalidOperationException(String.Format("El empleado {0} código {1} ya tiene un usuario creado.", Entity["Nombre"], Entity["IdEmpleado"]));
                }

                if (OBRIVIA.Utilities.General.Util.IsBlank(Entity["E_Mail"]))
                {
                    throw new InvalidOperationException(String.Format("El empleado {0} no tiene informado una dirección de correo. Debe editar el empleado y asignarle un E-Mail.", Entity["Nombre"]));
                }

                // Single quotes are doubled so that the value stays inside the SQL string literal.
                if (Convert.ToInt32(DataManager.GetValue(String.Format("SELECT COUNT(1) AS Cant FROM AspNetUsers where Email='{0}'", eMail.Replace("'", "''")))) > 0)
                {
                    throw new InvalidOperationException(String.Format("Ya existe un usuario con e-mail {0}", eMail));
                }

                if (Convert.ToInt32(DataManager.GetValue(String.Format("SELECT COUNT(1) AS Cant FROM AspNetUsers where UserName='{0}'", UserName.Replace("'", "''")))) > 0)
                {
                    throw new InvalidOperationException(String.Format("Ya existe un usuario con login {0}", UserName));
                }

                var User = new EntityObject("sysUser", Ret.ConfToken);

                Guid UserId = Guid.NewGuid();
                User["Id"] = UserId;
                User["RoleId"] = "users";
                User["ProfileName"] = "default";
                User["Email"] = eMail;
                User["EmailConfirmed"] = false;
                User["Name"] = Entity["Nombre"];
                User["SurName"] = Entity["Apellidos"];
                User["UserName"] = UserName;
                User["Reference"] = Entity["IdEmpleado"];
                // SubReference is taken from the delegation of the employee's department and is
                // read through the entity's own connection.
                User["SubReference"] = Entity.DataManager.GetValue(String.Format("SELECT IdDelegacion FROM Departamentos where IdDepartamento={0}", Entity["IdDepartamento"]));
                User["CultureId"] = "es-ES";
                User["PhoneNumberConfirmed"] = false;
                User["TwoFactorEnabled"] = false;
                User["AccessFailedCount"] = false;

                // If Insert reports failure, AspNetUsers is checked again for the user name. When
                // the row exists anyway, the result is a success with a warning that carries the
                // insert exception. Otherwise the result is a failure.
                if (User.Insert())
                {
                    Ret.Success = true;
                    Ret.SuccessMessage = String.Format("Se ha generado un usuario para el empleado. Recibirá un correo a {0} con las instrucciones para entrar al sistema.", eMail);
                }
                else
                {
                    if (Convert.ToInt32(DataManager.GetValue(String.Format("SELECT COUNT(1) AS Cant FROM AspNetUsers where UserName='{0}'", UserName.Replace("'", "''")))) > 0)
                    {
                        Ret.Success = true;
                        Ret.WarningMessage = "El usuario se ha creado con excepciones: \r\n" + User.LastException.Message;
                    }
                    else
                    {
                        Ret.Success = false;
                        Ret.LastException = User.LastException;
                    }
                }


                return Ret.Success;
            }
            catch (Exception ex)
            {
                Ret.Success = false;
                Ret.LastException = ex;
                return false;
            }


        }


    }
}
