' Models a command that first decides whether it applies to a host, a view component and a
' collection of subjects, and then carries itself out. IsSupported checks the subject count
' against overridable policy flags, then tests each subject through IsActionSubjectSupported.
' Derived classes supply that test, PerformAction, and the display Name, Description and Image.
Option Strict On
Option Explicit On


Namespace ELBEFEN.Dravimex.Tools.UI.Controls.Actions
    Public MustInherit Class Action

        Public Sub New()
        End Sub

        Public MustOverride ReadOnly Property Name() As String
        Public MustOverride ReadOnly Property Description() As String
        Public MustOverride ReadOnly Property Image() As System.Drawing.Image

        ''' <summary>
        ''' Defaults: with no subjects the action is unsupported, several subjects are allowed, and
        ''' every subject must pass.
        ''' </summary>
        Protected Overridable ReadOnly Property IsSupportedForNoSubjects() As Boolean
            Get
                Return False
            End Get
        End Property
        Protected Overridable ReadOnly Property IsSupportedForMultipleSubjects() As Boolean
            Get
                Return True
            End Get
        End Property

        Protected Overridable ReadOnly Property AllSubjectsMustBeSupported() As Boolean
            Get
                Return True
            End Get
        End Property

        ''' <summary>
        ''' The base checks ignore host and viewComponent. When all subjects are required, subjects
        ''' {a, b} where b fails return False at b. When any subject is enough, a failing a is
        ''' skipped and a passing b returns True at once; if no subject passes, the loop ends and
        ''' the final line returns False.
        ''' </summary>
        Public Overridable Function IsSupported(ByVal host As Object, _
                                                ByVal viewComponent As Object, _
                                                ByVal actionSubjects As System.Collections.ICollection) As Boolean

            ' A Nothing collection is treated the same as an empty one.
            If (actionSubjects Is Nothing OrElse actionSubjects.Count = 0) Then
                Return Me.IsSupportedForNoSubjects
            ElseIf actionSubjects.Count > 1 AndAlso _
                    Not Me.IsSupportedForMultipleSubjects Then
                Return False
            End If

            'iterate through subjects
            For Each subject As Object In actionSubjects
                If Not Me.IsActionSubjectSupported(subject) Then
                    If Not Me.AllSubjectsMustBeSupported Then
                        Continue For
                    Else
                        Return False
                    End If
                ElseIf Not Me.AllSubjectsMustBeSupported Then
                    ' When any single subject is enough, the first supported one ends the check.
                    Return True
                End If
            Next

            'if we've made it this far, AllSubjectsMustBeSupported
            Return Me.AllSubjectsMustBeSupported

        End Function

        Protected MustOverride Function IsActionSubjectSupported(ByVal actionSubject As Object) As Boolean
        Public MustOverride Function PerformAction(ByVal host As Object, _
                                                   ByVal viewComponent As Object, _
                                                   ByVal actionSubjects As System.Collections.ICollection) As Boolean


    End Class
End Namespace
