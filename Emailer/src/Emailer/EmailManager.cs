/*
 * Runs queued send actions one at a time, in queue order, on a single background task. send_mail
 * appends under a lock on the list and starts correr_tarea only when no worker is active. The
 * worker holds the lock except while an action runs, and clears isRunning before releasing it, so
 * every new action is picked up by the current worker or starts a new one.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Threading.Tasks;

namespace Emailer
{
    public static class EmailManager
    {
        private static List<Action> pending_mails_pool = new List<Action>();

        private static bool isRunning = false;

        public static void send_mail(Action envio_correo, bool synchronous)
        {
            lock (pending_mails_pool)
            {
                pending_mails_pool.Add(envio_correo);

                if (isRunning == false)
                {
                    isRunning = true;
                    Task t = new Task(correr_tarea);
                    t.Start();
                }
            }
        }

        private static void correr_tarea()
        {
            Monitor.Enter(pending_mails_pool);
            isRunning = true;
            while (pending_mails_pool.Count > 0)
            {
                Action action = pending_mails_pool[0];
                Monitor.Exit(pending_mails_pool);
                try
                {

                    // An action's exception is swallowed here, so one failed send does not stop
                    // the mails queued after it.
                    Task.Run(action).Wait();
                }
                catch (Exception)
                {
                }
                Monitor.Enter(pending_mails_pool);
                try
                {
                    pending_mails_pool.Remove(action);
                }
                catch (Exception)
                {
                }
            }

            isRunning = false;
            Monitor.Exit(pending_mails_pool);
        }
    }
}
