// Stand-in for the GALLENEX server's scanning service: answers the scanning agent's calls
// (IScanningService) from the ServerStore of the server the call came in on, one console line a call.
using System;
using System.IO;
using ELBEFEN.Dravimex.Coms;
using ELBEFEN.Dravimex.Coms.ProxyServices;
using VALDEZO.GALLENEX.Scanning.Common;

namespace GallenexServer
{
    public class ScanningService : Service, IScanningService
    {
        private static ServerStore Store
        {
            get { return ((ScanningServer)RadixConnection.CurrentRemoteConnection.Owner).Store; }
        }

        private static T Run<T>(string call, string details, Func<T> action, Func<T, string> result)
        {
            try
            {
                T value = action();
                Log(call, details + " -> " + result(value));
                return value;
            }
            catch (Exception ex)
            {
                Log(call, details + " refused: " + ex.Message);
                throw;
            }
        }

        internal static void Log(string call, string details)
        {
            Console.WriteLine("{0:yyyy-MM-dd HH:mm:ss} {1} {2}", DateTime.Now, call, details);
        }

        private static string Describe(LoginInfo login)
        {
            return login == null || login.Database == null ? "(no login)" : login.Database.Name;
        }

        public LoginInfo GetLoginInfoByKey(string registrationKey)
        {
            return Run("GetLoginInfoByKey", registrationKey, () => Store.RegisterByKey(registrationKey), l => Describe(l));
        }

        public GALLENEXDatabase[] GetDatabases(string userName, string password)
        {
            return Run("GetDatabases", userName, () => Store.GetDatabases(userName, password), d => d.Length + " databases");
        }

        public LoginInfo[] GetLoginInfoByUser(string userName, string password, GALLENEXDatabase[] databases)
        {
            return Run("GetLoginInfoByUser", userName, () => Store.RegisterByUser(userName, password, databases), l => l.Length + " registrations");
        }

        public string[] GetRestoreToUploadBatches(LoginInfo login)
        {
            return Run("GetRestoreToUploadBatches", Describe(login), () => Store.GetRestoreBatches(login), ids => ids.Length + " batches");
        }

        public string[] GetScanBatchUploads(LoginInfo login, ScanBatch batch)
        {
            return Run("GetScanBatchUploads", Describe(login) + " " + (batch == null ? null : batch.ID.Value), () => Store.RecordBatch(login, batch), ids => ids.Length + " images stored");
        }

        public bool UploadImageFiles(LoginInfo login, string batchId, ScanImage[] images)
        {
            return Run("UploadImageFiles", Describe(login) + " " + batchId + " " + (images == null ? 0 : images.Length) + " images", () => Store.StoreImages(login, batchId, images), ok => ok.ToString());
        }

        public bool MarkScanBatchUploaded(LoginInfo login, string batchId)
        {
            return Run("MarkScanBatchUploaded", Describe(login) + " " + batchId, () => Store.MarkUploaded(login, batchId), ok => ok.ToString());
        }

        public byte[] CheckForInstallUpdate(string clientVersion)
        {
            return Run("CheckForInstallUpdate", clientVersion, () =>
            {
                string package = Store.FindNewerPackage(clientVersion);
                return package == null ? null : File.ReadAllBytes(package);
            }, bytes => bytes == null ? "no update" : bytes.Length + " bytes");
        }
    }
}
