/*
 * Each xUnit fact runs one public static step by name inside a fresh ProgramDomain, and fails with
 * the text that the step's runner hands back. JobTests takes its steps from JobSteps and
 * JobRuleTests takes them from RuleSteps. Facts share nothing, because each one gets its own
 * copied folder, port and domain.
 */
using Xunit;

namespace Security.Tests.Jobs
{
    /// <summary>
    /// Each job of the scanning program (001) from its main window or its upload service, with the
    /// stand-in server and scanner; see JobSteps.
    /// </summary>
    public class JobTests
    {
        /// <summary>
        /// The using disposes the domain even when Run throws. That unloads the domain and deletes
        /// its folder, so a failed step leaves no program running.
        /// </summary>
        private static void Run(string step)
        {
            using (var program = new ProgramDomain())
                program.Run(typeof(JobSteps), step);
        }

        /// <summary>
        /// nameof ties each fact to its step, so renaming a step without renaming its fact fails to
        /// compile instead of failing at run time.
        /// </summary>
        [Fact] public void RegisterDatabases() { Run(nameof(JobSteps.RegisterDatabases)); }
        [Fact] public void ChooseDatabaseAndScanner() { Run(nameof(JobSteps.ChooseDatabaseAndScanner)); }
        [Fact] public void ScanBatch() { Run(nameof(JobSteps.ScanBatch)); }
        [Fact] public void CancelScanning() { Run(nameof(JobSteps.CancelScanning)); }
        [Fact] public void ReviewBatch() { Run(nameof(JobSteps.ReviewBatch)); }
        [Fact] public void MoveAcceptAndDeleteInReview() { Run(nameof(JobSteps.MoveAcceptAndDeleteInReview)); }
        [Fact] public void ImportBatch() { Run(nameof(JobSteps.ImportBatch)); }
        [Fact] public void AcceptAndDeleteFromList() { Run(nameof(JobSteps.AcceptAndDeleteFromList)); }
        [Fact] public void UploadNow() { Run(nameof(JobSteps.UploadNow)); }
        [Fact] public void UploadService() { Run(nameof(JobSteps.UploadService)); }
        [Fact] public void UploadServiceInstallsUpdate() { Run(nameof(JobSteps.UploadServiceInstallsUpdate)); }
        [Fact] public void ApplicationSettings() { Run(nameof(JobSteps.ApplicationSettings)); }
        [Fact] public void ViewLogs() { Run(nameof(JobSteps.ViewLogs)); }
        [Fact] public void CreateInstallPackage() { Run(nameof(JobSteps.CreateInstallPackage)); }
        [Fact] public void HideToTrayWhileScanning() { Run(nameof(JobSteps.HideToTrayWhileScanning)); }
    }

    /// <summary>
    /// The rules the jobs rest on; see RuleSteps.
    /// </summary>
    public class JobRuleTests
    {
        /// <summary>
        /// Works like JobTests.Run, but looks the step up on RuleSteps.
        /// </summary>
        private static void Run(string step)
        {
            using (var program = new ProgramDomain())
                program.Run(typeof(RuleSteps), step);
        }

        [Fact] public void Schedule() { Run(nameof(RuleSteps.Schedule)); }
        [Fact] public void BatchStatusLife() { Run(nameof(RuleSteps.BatchStatusLife)); }
        [Fact] public void SplitAndConvertImages() { Run(nameof(RuleSteps.SplitAndConvertImages)); }
        [Fact] public void CleanupByAge() { Run(nameof(RuleSteps.CleanupByAge)); }
    }
}
