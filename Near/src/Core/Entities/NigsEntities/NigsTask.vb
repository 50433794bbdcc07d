Imports Near.Core.Entities.Enums

Namespace Core.Entities.NigsEntities

    '' Summary:
    ''     A Nigs Task
    Public Class NigsTask

        '' Summary:
        ''     The target of this task
        Private ReadOnly _target As Object

        '' Summary:
        ''     The task
        Private ReadOnly _task As NigsTasks

        '' Summary:
        ''     Is task cancelled
        Private _IsCancelled As Boolean

        '' Summary:
        ''     Extra arguments for the task
        Private ReadOnly _args As Object()

#Region "Properties"

        '' Summary:
        ''     The target of this task
        Public ReadOnly Property Target() As Object
            Get
                Return Me._target
            End Get
        End Property

        '' Summary:
        ''     The task
        Public ReadOnly Property Task() As NigsTasks
            Get
                Return Me._task
            End Get
        End Property

        '' Summary:
        ''     Is task cancelled
        Public Property IsCancelled() As Boolean
            Get
                ' This is only a flag. Nothing in this class stops a task, so whoever runs the
                ' task must check it.
                Return Me._IsCancelled
            End Get
            Set(ByVal value As Boolean)
                Me._IsCancelled = value
            End Set
        End Property

        '' Summary:
        ''     The extra arguments for this task
        Public ReadOnly Property Arguments() As Object()
            Get
                ' This returns the same array that was passed in, not a copy, so callers can
                ' change its elements. It is Nothing when no arguments were given.
                Return Me._args
            End Get
        End Property

#End Region

        '' Summary:
        ''     Creates a new instance of a NigsTask
        Public Sub New(ByVal target As Object, ByVal task As NigsTasks, ByVal ParamArray args As Object())
            Me._target = target
            Me._task = task
            Me._args = args
        End Sub

        '' Summary:
        ''     returns a string that represents the current object
        ''
        '' Returns:
        ''     A string that represents the current object
        Public Overrides Function ToString() As String
            ' This displays the name of the NigsTasks value.
            Return String.Format("{0}", Me._task.ToString())
        End Function

    End Class

End Namespace
