' Internal time zone option flags, None and NoThrowOnInvalidTime, combinable as bits.
Namespace System
    <Flags()> _
    Friend Enum TimeZoneInfoOptions
        None = 1
        NoThrowOnInvalidTime = 2
    End Enum
End Namespace
