' Stand-in for the Windows Task Scheduler (a host service this machine does not have).
' Only the members FrmOrdenesCompra calls. Registered tasks are kept in a text file, one
' line a task, so that a later start lists them; nothing is ever run on a schedule.
' The file is TASKSCHEDULER_STORE when that is set, else TaskScheduler\tasks.txt in the
' user's local application data folder.
Imports System.Globalization
Imports System.IO

Namespace Microsoft.Win32.TaskScheduler

    Public Enum TaskRunLevel
        LUA
        Highest
    End Enum

    Public Class TaskService
        ''' <summary>
        ''' Ignores folderName and returns a handle on the one text store, so every folder path
        ''' reaches the same tasks; the library returns the folder found at that path.
        ''' </summary>
        Public Function GetFolder(folderName As String) As TaskFolder
            Return New TaskFolder
        End Function

        Public ReadOnly Property RootFolder As TaskFolder
            Get
                Return New TaskFolder
            End Get
        End Property

        Public Function NewTask() As TaskDefinition
            Return New TaskDefinition
        End Function

        ''' <summary>Prints the registered tasks, with their action and trigger, to standard output.</summary>
        Public Sub StartSystemTaskSchedulerManager()
            ' The library's StartSystemTaskSchedulerManager opens the Windows Task Scheduler
            ' console; this stub opens nothing and only writes one line of text per stored task.
            For Each t As Task In New TaskFolder().Tasks
                Console.WriteLine(t.ToString())
            Next
        End Sub
    End Class

    Public Class TaskFolder
        Private Const Separator As Char = ChrW(9)

        Friend Shared ReadOnly Property StorePath As String
            Get
                Dim configured As String = Environment.GetEnvironmentVariable("TASKSCHEDULER_STORE")
                If Not String.IsNullOrEmpty(configured) Then Return configured
                Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "TaskScheduler", "tasks.txt")
            End Get
        End Property

        Public ReadOnly Property Tasks As List(Of Task)
            Get
                Dim result As New List(Of Task)
                If File.Exists(StorePath) Then
                    For Each line As String In File.ReadAllLines(StorePath)
                        If line.Length > 0 Then result.Add(Parse(line.Split(Separator)))
                    Next
                End If
                Return result
            End Get
        End Property

        ''' <summary>Registers the definition under the name, replacing a task of the same name.</summary>
        Public Function RegisterTaskDefinition(path As String, definition As TaskDefinition) As Task
            Dim kept As List(Of Task) = Tasks.Where(Function(t) t.Name <> path).ToList()
            Dim registered As New Task(path, definition)
            kept.Add(registered)
            Directory.CreateDirectory(IO.Path.GetDirectoryName(IO.Path.GetFullPath(StorePath)))
            File.WriteAllLines(StorePath, kept.Select(Function(t) Format(t)))
            Return registered
        End Function

        Private Shared Function Format(t As Task) As String
            Dim d As TaskDefinition = t.Definition
            ' Only the first trigger and first action are written, and of the settings only
            ' Enabled, so WakeToRun, ExecutionTimeLimit, StartWhenAvailable and AllowDemandStart
            ' come back at their defaults on the next read; the library keeps every trigger,
            ' action and setting it registers.
            Dim trigger As TimeTrigger = d.Triggers.FirstOrDefault()
            Dim action As ExecAction = d.Actions.FirstOrDefault()
            Return String.Join(Separator, {t.Name, d.RegistrationInfo.Description, d.Settings.Enabled.ToString(),
                If(trigger Is Nothing, "", trigger.StartBoundary.ToString("o", CultureInfo.InvariantCulture)),
                If(trigger Is Nothing, "", trigger.Repetition.Interval.ToString("c")),
                If(action Is Nothing, "", action.Path), If(action Is Nothing, "", action.Arguments),
                If(action Is Nothing, "", action.WorkingDirectory), d.Principal.RunLevel.ToString()})
        End Function

        Private Shared Function Parse(fields As String()) As Task
            Dim d As New TaskDefinition
            d.RegistrationInfo.Description = fields(1)
            d.Settings.Enabled = Boolean.Parse(fields(2))
            If fields(3).Length > 0 Then
                Dim trigger As New TimeTrigger With {.Enabled = True,
                    .StartBoundary = Date.Parse(fields(3), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind)}
                trigger.Repetition.Interval = TimeSpan.ParseExact(fields(4), "c", CultureInfo.InvariantCulture)
                d.Triggers.Add(trigger)
            End If
            If fields(5).Length > 0 Then d.Actions.Add(New ExecAction(fields(5), fields(6), fields(7)))
            d.Principal.RunLevel = CType([Enum].Parse(GetType(TaskRunLevel), fields(8)), TaskRunLevel)
            Return New Task(fields(0), d)
        End Function
    End Class

    Public Class Task
        Public ReadOnly Property Name As String
        Public ReadOnly Property Definition As TaskDefinition

        Friend Sub New(name As String, definition As TaskDefinition)
            Me.Name = name
            Me.Definition = definition
        End Sub

        Public Overrides Function ToString() As String
            Return Name & ": " & String.Join("; ", Definition.Actions.Select(Function(a) a.ToString())) &
                " | " & String.Join("; ", Definition.Triggers.Select(Function(t) t.ToString()))
        End Function
    End Class

    Public Class TaskDefinition
        Public ReadOnly Property RegistrationInfo As New TaskRegistrationInfo
        Public ReadOnly Property Triggers As New List(Of TimeTrigger)
        Public ReadOnly Property Actions As New List(Of ExecAction)
        Public ReadOnly Property Settings As New TaskSettings
        Public ReadOnly Property Principal As New TaskPrincipal
    End Class

    Public Class TaskRegistrationInfo
        Public Property Description As String = ""
    End Class

    Public Class TaskSettings
        Public Property Enabled As Boolean = True
        Public Property WakeToRun As Boolean
        Public Property ExecutionTimeLimit As TimeSpan
        Public Property StartWhenAvailable As Boolean
        Public Property AllowDemandStart As Boolean
    End Class

    Public Class TaskPrincipal
        Public Property RunLevel As TaskRunLevel = TaskRunLevel.LUA
    End Class

    Public Class RepetitionPattern
        Public Property Interval As TimeSpan
    End Class

    Public Class TimeTrigger
        Public Property Enabled As Boolean = True
        Public Property StartBoundary As Date
        Public ReadOnly Property Repetition As New RepetitionPattern

        Public Overrides Function ToString() As String
            Dim text As String = "At " & StartBoundary.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
            If Repetition.Interval > TimeSpan.Zero Then
                text &= ", repeat every " & Repetition.Interval.TotalMinutes.ToString(CultureInfo.InvariantCulture) & " minutes"
            End If
            Return text
        End Function
    End Class

    Public Class ExecAction
        Public ReadOnly Property Path As String
        Public ReadOnly Property Arguments As String
        Public ReadOnly Property WorkingDirectory As String

        Public Sub New(path As String, arguments As String, workingDirectory As String)
            Me.Path = path
            Me.Arguments = arguments
            Me.WorkingDirectory = workingDirectory
        End Sub

        Public Overrides Function ToString() As String
            Return Path & " " & Arguments & " (in " & WorkingDirectory & ")"
        End Function
    End Class

End Namespace
