Imports System.Threading

''' <summary>
''' Thread safe Boolean, as the C# parts have it. VB's AndAlso and OrElse take it through And, Or,
''' IsTrue and IsFalse, and If and Not through the conversions below.
''' </summary>
Friend Structure TSBool

    Private _value As Integer

    Public Sub New(ByVal value As Boolean)
        _value = If(value, 1, 0)
    End Sub

    Public Property Value() As Boolean
        Get
            Return _value = 1
        End Get
        Set(ByVal value As Boolean)
            Interlocked.Exchange(_value, If(value, 1, 0))
        End Set
    End Property

    ''' <summary>
    ''' Sets the value to newValue if it is not that already. True only for the call that changed
    ''' it, so of several threads setting the same value exactly one gets True.
    ''' </summary>
    Public Function ToggleValue(ByVal newValue As Boolean) As Boolean
        Dim oldInt As Integer = If(newValue, 0, 1)
        Return Interlocked.CompareExchange(_value, If(newValue, 1, 0), oldInt) = oldInt
    End Function

    Public Shared Operator IsTrue(ByVal value As TSBool) As Boolean
        Return value.Value
    End Operator

    Public Shared Operator IsFalse(ByVal value As TSBool) As Boolean
        Return Not value.Value
    End Operator

    Public Shared Operator Not(ByVal value As TSBool) As TSBool
        Return New TSBool(Not value.Value)
    End Operator

    Public Shared Operator And(ByVal value1 As TSBool, ByVal value2 As TSBool) As TSBool
        Return New TSBool(value1.Value And value2.Value)
    End Operator

    Public Shared Operator Or(ByVal value1 As TSBool, ByVal value2 As TSBool) As TSBool
        Return New TSBool(value1.Value Or value2.Value)
    End Operator

    Public Shared Widening Operator CType(ByVal value As TSBool) As Boolean
        Return value.Value
    End Operator

    Public Shared Widening Operator CType(ByVal value As Boolean) As TSBool
        Return New TSBool(value)
    End Operator

    Public Overrides Function ToString() As String
        Return Value.ToString
    End Function

End Structure
