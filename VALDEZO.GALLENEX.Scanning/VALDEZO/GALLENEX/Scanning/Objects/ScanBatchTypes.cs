/*
 * Provides a fixed set of four scan batch types, each an ID and a description, built once by the
 * static constructor through CreateBatchType. All hands them out as a new array on each call, so
 * adding to or reordering the returned array leaves the stored list unchanged.
 */
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Logging;
using VALDEZO.GALLENEX.Scanning.Common;
using VALDEZO.GALLENEX.Scanning.Settings;
using System.Collections.Generic;

namespace VALDEZO.GALLENEX.Scanning.Objects
{
    public static class ScanBatchTypes
    {
        private static List<ScanBatchType> _batchTypes;

        static ScanBatchTypes()
        {
            _batchTypes = new List<ScanBatchType>();
            _batchTypes.Add(CreateBatchType("1", "Registrations"));
            _batchTypes.Add(CreateBatchType("2", "Encounter Forms"));
            _batchTypes.Add(CreateBatchType("3", "Payments"));
            _batchTypes.Add(CreateBatchType("4", "Other"));
        }

        private static ScanBatchType CreateBatchType(string id, string description)
        {
            ScanBatchType ret = new ScanBatchType();
            ret.ID.Value = id;
            ret.Description.Value = description;
            return ret;
        }

        public static ScanBatchType[] All
        {
            get
            {
                return _batchTypes.ToArray();
            }
        }
    }
}
