/*
 * Starts the scanning service by registering an assembly-resolve handler, then passing a scanning
 * application description and the command-line arguments to the hosting library's runner.
 */
using System;
using ELBEFEN.Dravimex.Hosting.Service;
using System.ServiceProcess;
using System.Runtime.CompilerServices;

namespace VALDEZO.GALLENEX.Scanning
{
    static class Program
    {
        static void Main(string[] args)
        {
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ServerAssemblyLocator.AssemblyResolve);
            RunFromMain(args);
        }

        [MethodImpl(MethodImplOptions.NoInlining)]    // MonoDevelop needs this to locate the assembly resolver first
        static void RunFromMain(string[] args)
        {
            // This call sits in its own non-inlined method so that hosting types are only loaded
            // after Main has registered the resolver.
            ELBEFEN.Dravimex.Hosting.Service.Program.RunFromMain(new ScanningApplicationDescription(), args);
        }


    }
}
