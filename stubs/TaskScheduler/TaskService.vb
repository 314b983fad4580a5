' Stand-in for the Windows Task Scheduler (package TaskScheduler), built where the build is not on
' Windows: there is no Task Scheduler service there. Only the members that FrmCompras calls. Tasks
' are kept as JSON in ScheduledTasks.json beside the program, so they are there at the next start.
' Nothing runs them.
Imports System.IO
Imports Newtonsoft.Json

Namespace Global.Microsoft.Win32.TaskScheduler

    Public Class TaskService
        Public ReadOnly Property RootFolder As New TaskFolder

        Public Function NewTask() As TaskDefinition
            Return New TaskDefinition
        End Function

        Public Function GetFolder(ByVal folderName As String) As TaskFolder
            ' folderName is ignored and every name gives the one root folder, so tasks registered
            ' through any folder share the same store; the Task Scheduler library returns the
            ' named folder.
            Return RootFolder
        End Function

        ''' <summary>On Windows this opens the console; here it prints each task kept.</summary>
        Public Sub StartSystemTaskSchedulerManager()
            For Each t As Task In RootFolder.Tasks
                For Each a As ExecAction In t.Definition.Actions
                    Console.WriteLine("{0}: {1} - {2} {3} (in {4})", t.Name, t.Definition.Triggers(0), a.Path, a.Arguments, a.WorkingDirectory)
                Next
            Next
        End Sub
    End Class

    Public Class TaskFolder
        Private Shared ReadOnly StoreFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ScheduledTasks.json")

        Public ReadOnly Property Tasks As List(Of Task)
            Get
                If Not File.Exists(StoreFile) Then Return New List(Of Task)
                Return JsonConvert.DeserializeObject(Of List(Of Task))(File.ReadAllText(StoreFile))
            End Get
        End Property

        Public Function RegisterTaskDefinition(ByVal path As String, ByVal definition As TaskDefinition) As Task
            Dim kept As List(Of Task) = Tasks
            kept.RemoveAll(Function(t) t.Name = path)
            Dim task As New Task With {.Name = path, .Definition = definition}
            kept.Add(task)
            File.WriteAllText(StoreFile, JsonConvert.SerializeObject(kept, Formatting.Indented))
            Return task
        End Function
    End Class

    Public Class Task
        Public Property Name As String
        Public Property Definition As TaskDefinition
    End Class

    Public Class TaskDefinition
        Public Property RegistrationInfo As New RegistrationInfo
        Public Property Triggers As New List(Of TimeTrigger)
        Public Property Actions As New List(Of ExecAction)
        Public Property Settings As New TaskSettings
        Public Property Principal As New TaskPrincipal
    End Class

    Public Class RegistrationInfo
        Public Property Description As String
    End Class

    Public Class TimeTrigger
        Public Property Enabled As Boolean
        Public Property StartBoundary As Date
        Public Property Repetition As New RepetitionPattern

        Public Overrides Function ToString() As String
            Return "Starts " & StartBoundary.ToString("yyyy-MM-dd HH:mm") & ", then every " & Repetition.Interval.TotalMinutes & " minutes" & If(Enabled, "", " (disabled)")
        End Function
    End Class

    Public Class RepetitionPattern
        Public Property Interval As TimeSpan
    End Class

    Public Class ExecAction
        Public Property Path As String
        Public Property Arguments As String
        Public Property WorkingDirectory As String

        Public Sub New(ByVal path As String, ByVal arguments As String, ByVal workingDirectory As String)
            Me.Path = path
            Me.Arguments = arguments
            Me.WorkingDirectory = workingDirectory
        End Sub
    End Class

    Public Class TaskSettings
        Public Property Enabled As Boolean
        Public Property WakeToRun As Boolean
        Public Property ExecutionTimeLimit As TimeSpan
        Public Property StartWhenAvailable As Boolean
        Public Property AllowDemandStart As Boolean
    End Class

    Public Class TaskPrincipal
        Public Property RunLevel As TaskRunLevel
    End Class

    Public Enum TaskRunLevel
        LUA
        Highest
    End Enum

End Namespace
