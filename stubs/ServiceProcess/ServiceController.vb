' Stand-in for the Windows service control manager, which these machines do not have; used in
' place of System.ServiceProcess when not on Windows. A service is installed when the folder that
' SERVICES_DIR names holds a folder of its name. There, the file status holds the status name
' (Stopped when it is missing), args the last start arguments, one a line, and commands each
' custom command sent, one a line.
Imports System.IO
Imports System.Threading

Public Enum ServiceControllerStatus
    Stopped = 1
    StartPending = 2
    StopPending = 3
    Running = 4
    ContinuePending = 5
    PausePending = 6
    Paused = 7
End Enum

''' <summary>
''' WaitForStatus throws this when the status is not reached in time.
''' </summary>
Public Class TimeoutException
    Inherits SystemException

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub
End Class

Public Class ServiceController
    Implements IDisposable

    Private ReadOnly m_name As String

    Public Sub New(name As String)
        m_name = name
    End Sub

    Public ReadOnly Property Status As ServiceControllerStatus
        Get
            Dim statusFile As String = Path.Combine(Folder(), "status")
            If Not File.Exists(statusFile) Then Return ServiceControllerStatus.Stopped
            Return CType([Enum].Parse(GetType(ServiceControllerStatus), File.ReadAllText(statusFile).Trim()), ServiceControllerStatus)
        End Get
    End Property

    Public Sub Start()
        Start(New String() {})
    End Sub

    Public Sub Start(args As String())
        Dim dir As String = Folder()
        File.WriteAllLines(Path.Combine(dir, "args"), args)
        File.WriteAllText(Path.Combine(dir, "status"), ServiceControllerStatus.Running.ToString())
    End Sub

    Public Sub [Stop]()
        File.WriteAllText(Path.Combine(Folder(), "status"), ServiceControllerStatus.Stopped.ToString())
    End Sub

    ''' <summary>
    ''' Custom commands run from 128 to 255; the manager refuses any other code.
    ''' </summary>
    Public Sub ExecuteCommand(command As Integer)
        Dim dir As String = Folder()
        If command < 128 OrElse command > 255 Then
            Throw New InvalidOperationException("Cannot control " & m_name & " service on computer '.'.")
        End If
        File.AppendAllText(Path.Combine(dir, "commands"), command & Environment.NewLine)
    End Sub

    Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus)
        WaitForStatus(desiredStatus, TimeSpan.MaxValue)
    End Sub

    Public Sub WaitForStatus(desiredStatus As ServiceControllerStatus, timeout As TimeSpan)
        Dim waited As Stopwatch = Stopwatch.StartNew()
        Do While Status <> desiredStatus
            If waited.Elapsed >= timeout Then
                Throw New TimeoutException("Time out has expired and the operation has not been completed.")
            End If
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

    ''' <summary>
    ''' The service's folder; a service with none is not installed.
    ''' </summary>
    Private Function Folder() As String
        Dim dir As String = Path.Combine(If(Environment.GetEnvironmentVariable("SERVICES_DIR"), "."), m_name)
        If Not Directory.Exists(dir) Then
            Throw New InvalidOperationException("Service " & m_name & " was not found on computer '.'.")
        End If
        Return dir
    End Function
End Class
