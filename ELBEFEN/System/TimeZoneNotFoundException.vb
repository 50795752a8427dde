' Declares an exception type in the System namespace with the usual four constructors, each
' passing straight to Exception. The type is serializable, and the protected SerializationInfo
' constructor lets the runtime rebuild it when it is deserialized.
Namespace System

    <Serializable()> _
    <System.Security.Permissions.HostProtection(System.Security.Permissions.SecurityAction.LinkDemand, MayLeakOnAbort:=True)> _
    Public Class TimeZoneNotFoundException
        Inherits Exception

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        Protected Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
        End Sub

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

End Namespace
