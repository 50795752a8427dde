/*
 * Interfaces for an owner that is told when a data field's value changes, and for a countable,
 * appendable list of record objects.
 */
using System.Collections;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace ELBEFEN.Dravimex.Coms.ObjectModel
{
    public interface IDataFieldOwner
    {
        void OnDataFieldValueChanged(IDataField field);
    }

    interface IRecordObjectList
    {
        int Count { get; }
        IList Items { get; }

        void Add(RecordObject item);
    }

}
