using System;
using ELBEFEN.Dravimex.Coms.ProxyServices;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// The calls a scanning agent makes on the GALLENEX server. A call the server refuses throws
    /// with the reason as its message.
    /// </summary>
    [ServiceTarget("GALLENEX.ScanningService")]
    public interface IScanningService
    {
        /// <summary>
        /// The registration for the key (as typed, "AAAA-AAAA-AAAA").
        /// </summary>
        LoginInfo GetLoginInfoByKey(string registrationKey);

        /// <summary>
        /// The databases the administrative user may register.
        /// </summary>
        GALLENEXDatabase[] GetDatabases(string userName, string password);

        /// <summary>
        /// One registration, with its key, for each database asked for.
        /// </summary>
        LoginInfo[] GetLoginInfoByUser(string userName, string password, GALLENEXDatabase[] databases);

        /// <summary>
        /// IDs of uploaded batches the server wants sent again.
        /// </summary>
        string[] GetRestoreToUploadBatches(LoginInfo login);

        /// <summary>
        /// Records the batch and returns the IDs of its images the server already holds.
        /// </summary>
        string[] GetScanBatchUploads(LoginInfo login, ScanBatch batch);

        /// <summary>
        /// Stores the images of the batch; false when they were not stored.
        /// </summary>
        bool UploadImageFiles(LoginInfo login, string batchId, ScanImage[] images);

        /// <summary>
        /// Marks the batch as completely uploaded.
        /// </summary>
        bool MarkScanBatchUploaded(LoginInfo login, string batchId);

        /// <summary>
        /// The bytes of an install package newer than clientVersion, or null.
        /// </summary>
        byte[] CheckForInstallUpdate(string clientVersion);
    }
}
