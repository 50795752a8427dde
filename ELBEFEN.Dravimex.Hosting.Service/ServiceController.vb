''' <summary>
''' Wraps System.ServiceProcess.ServiceController for one service, created by name, or unnamed when
''' the name is null or empty. Start, Refresh and Status pass straight through, while Stop swallows
''' any exception, so stopping a service that is already stopped or missing does nothing visible.
''' WaitForStatus returns True once the status is reached and False on a timeout. The one-argument
''' overload passes TimeSpan.MinValue, whose negative ticks select the unbounded wait. Dispose
''' releases the inner controller and clears the field; with no finalizer declared, Dispose(False)
''' does nothing.
''' </summary>
Public Class ServiceController
    Implements IDisposable

#Region " Fields "

    Private _controller As System.ServiceProcess.ServiceController

#End Region

#Region " New "

    Public Sub New()
        Me.New(Nothing)
    End Sub

    Public Sub New(ByVal serviceName As String)
        If Not String.IsNullOrEmpty(serviceName) Then
            _controller = New System.ServiceProcess.ServiceController(serviceName)
        Else
            _controller = New System.ServiceProcess.ServiceController
        End If
    End Sub

#End Region

#Region " Start / Stop / Refresh "

    Public Sub Start()
        _controller.Start()
    End Sub

    Public Sub [Stop]()
        Try
            _controller.Stop()
        Catch
        End Try
    End Sub

    Public Sub Refresh()
        _controller.Refresh()
    End Sub

#End Region

#Region " Status "

    Public ReadOnly Property Status() As System.ServiceProcess.ServiceControllerStatus
        Get
            Return _controller.Status
        End Get
    End Property

    Public Function WaitForStatus(ByVal statusToWaitFor As System.ServiceProcess.ServiceControllerStatus) As Boolean
        Return WaitForStatus(statusToWaitFor, TimeSpan.MinValue)
    End Function

    Public Function WaitForStatus(ByVal desiredStatus As System.ServiceProcess.ServiceControllerStatus, _
      ByVal timeToWait As TimeSpan) As Boolean
        Try
            If timeToWait.Ticks >= 0 Then
                _controller.WaitForStatus(desiredStatus, timeToWait)
            Else
                _controller.WaitForStatus(desiredStatus)
            End If
            Return True
        Catch ex As System.ServiceProcess.TimeoutException
        End Try
        Return False
    End Function

#End Region

#Region " Dispose "

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _controller IsNot Nothing Then
            _controller.Dispose()
            _controller = Nothing
        End If
    End Sub

#End Region

End Class
