' Pipe direction, option flags, internal connection states, transmission mode and a parameterless
' delegate type for impersonation work.
Namespace System.IO.Pipes
    <Serializable()> _
    Public Enum PipeDirection
        [In] = 1
        ''' <summary>
        ''' InOut is 3, the bits of In (1) and Out (2) together.
        ''' </summary>
        InOut = 3
        Out = 2
    End Enum

    <Serializable()> _
    <Flags()> _
    Public Enum PipeOptions
        Asynchronous = 1073741824
        None = 0
        WriteThrough = &H80000000
    End Enum

    <Serializable()> _
    Friend Enum PipeState
        WaitingToConnect = 0
        Connected = 1
        Broken = 2
        Disconnected = 3
        Closed = 4
    End Enum

    Public Delegate Sub PipeStreamImpersonationWorker()

    <Serializable()> _
    Public Enum PipeTransmissionMode
        [Byte] = 0
        Message = 1
    End Enum
End Namespace
