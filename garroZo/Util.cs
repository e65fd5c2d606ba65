/*
 * Switches push notifications on or off. It sets Enabled on the jobs with the two listed names,
 * then writes or clears the PushAPIKey setting. Last, it clears the cache and the session and
 * tells the client to reload the page so the new state is read.
 */
using OBRIVIA.Processing;
using System;

using OBRIVIA.Utilities.General;
using OBRIVIA.Objects;
using System.Data.Common;
using System.Security.Policy;
using Microsoft.VisualBasic;

namespace garroZo
{
    public class Util
    {
        public static bool ConfigurarPush(OBRIVIA.Objects.EntityObject Entity, bool Activar,string PushAPIKey, ref OBRIVIA.Processing.ProcessManager.ProcessHelper Ret)
        {
            OBRIVIA.Data.DataManager DataManager = new OBRIVIA.Data.DataManager("ConfConnectionString");

            try
            {
                OBRIVIA.Data.DataManager Dm = new OBRIVIA.Data.DataManager("ConfConnectionString");

                var Jobs = new EntityCollection("sysJobs", String.Format("Jobs.JobName in ('{0}','{1}')", "sat_notificaciones_push", "SendPushMessages"), Ret.ConfToken);
                foreach (EntityObject Job in Jobs)
                {
                    Job["Enabled"] = Activar;
                    Job.Update();
                }

                // When deactivating, the setting becomes NULL and PushAPIKey is ignored. When
                // activating, a null key is stored as an empty string, with its quotes doubled.
                Dm.ExecuteSql("update [Settings] set SettingValue = " + (Activar ? "'" + (PushAPIKey ?? "").Replace("'", "''") + "'" : "NULL") + " where SettingName = 'PushAPIKey'");

                // The cache and the session are cleared after the writes, so that values read
                // earlier do not hide the new setting.
                OBRIVIA.Caching.MyCache.Clear();
                OBRIVIA.Web.MySession.Clear();

                Ret.SuccessMessage = "La funcionalidad ha sido " + (Activar ? "Activada" : "Desactivada") + " con éxito";
                Ret.Success = true;
                Ret.JSCode = "location.reload(true)";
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


    }
}
