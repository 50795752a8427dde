using System;
using ELBEFEN.Dravimex.Coms.ObjectModel;
using ELBEFEN.Dravimex.Coms.Serialization;

namespace VALDEZO.GALLENEX.Scanning.Common
{
    /// <summary>
    /// When the upload service sends accepted batches.
    /// </summary>
    public enum ScheduleType
    {
        /// <summary>On every run of the service.</summary>
        Automatic,
        /// <summary>Every MinuteIntervalCount minutes.</summary>
        Interval,
        /// <summary>Once a day at the time of day of DailyTime.</summary>
        Daily
    }

    public class TransmitSchedule : VersionSerializableObject
    {
        private ScheduleType _scheduleType;
        private int _minuteIntervalCount;
        private DateTime _dailyTime;

        public ScheduleType ScheduleType
        {
            get { return _scheduleType; }
            set { _scheduleType = value; }
        }

        public int MinuteIntervalCount
        {
            get { return _minuteIntervalCount; }
            set { _minuteIntervalCount = value; }
        }

        /// <summary>
        /// Only the time of day is used.
        /// </summary>
        public DateTime DailyTime
        {
            get { return _dailyTime; }
            set { _dailyTime = value; }
        }

        protected override void OnSerialize(SerializationWriter writer, object state)
        {
            base.OnSerialize(writer, state);
            writer.WriteEnumInteger(_scheduleType);
            writer.WriteInteger(_minuteIntervalCount);
            writer.WriteDateTime(_dailyTime);
        }

        protected override void OnDeserialize(SerializationReader reader, object state)
        {
            base.OnDeserialize(reader, state);
            _scheduleType = reader.ReadEnumInteger<ScheduleType>();
            _minuteIntervalCount = reader.ReadInteger();
            _dailyTime = reader.ReadDateTime();
        }
    }
}
