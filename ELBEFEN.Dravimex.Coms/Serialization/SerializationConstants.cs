/*
 * Codes for serialized data field types, the serialization interface version and the binary or XML
 * format choice.
 */
using System;

using ELBEFEN.Dravimex.Coms.Serialization.BinarySerialization;

namespace ELBEFEN.Dravimex.Coms.Serialization
{
    enum SerializationDataFieldType
    {
        Boolean = 0x01,
        Date = 0x02,
        DateTime = 0x03,
        Time = 0x04,
        Decimal = 0x05,
        Double  = 0x06,
        Integer = 0x07,
        Long    = 0x08,
        ChildRecord = 0x09, 
        RecordList = 0x0A,
        RecordReference = 0x0B,
        String  = 0x0C       ,
        SequenceNumber = 0x0D,
        /// <summary>
        /// The codes run from 0x01 to 0x0D, then skip 0x0E, so UID is 0x0F.
        /// </summary>
        UID = 0x0F,
    }

    public enum SerializationInterfaceVersions
    {
        /// <summary>
        /// Only one version, value 2, is defined.
        /// </summary>
        Version2 = 0x02
    }

    public enum SerializationTypes
    {
        Binary = 0,
        Xml = 1,
    }
}
