/*
 * Adapts the static Server loop to the IAppService host contract. Run starts the loop and ignores
 * its arguments, and Shutdown stops it. Both initialization-thread wait methods throw
 * NotSupportedException. Every event accessor has an empty body, so host subscriptions are dropped
 * and their handlers are never called.
 */
using System;
using System.Threading;
using ELBEFEN.Dravimex.Hosting.Service.AppHost;

namespace VALDEZO.GALLENEX.Scanning.Service
{
    class AppServiceWrapper : IAppService
    {
        #region Members

        
        public void Run(string[] args, string hostInfoTypeName)
        {
            Server.Start();
        }

        public void Shutdown()
        {
            Server.Stop();
        }

        void IAppService.WaitForInitializationThreadEnd()
        {
            throw new NotSupportedException();
        }

        bool IAppService.WaitForInitializationThreadEnd(TimeSpan timeToWait)
        {
            throw new NotSupportedException();
        }

        event EventHandler IAppService.ApplicationRestartRequest
        {
            add { }
            remove { }
        }

        event ThreadExceptionEventHandler IAppService.InitializationThreadException
        {
            add { }
            remove { }
        }

        event EventHandler IAppService.InitializationThreadExit
        {
            add { }
            remove { }
        }

        event EventHandler IAppService.InitializationThreadExiting
        {
            add { }
            remove { }
        }

        event EventHandler IAppService.MainInitiating
        {
            add { }
            remove { }
        }

        event EventHandler IAppService.ShutdownInitiated
        {
            add { }
            remove { }
        }
        #endregion
    }
}
