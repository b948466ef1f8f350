' Starts, stops and sends control commands to one fixed Windows service through ServiceController,
' and returns a status or error text instead of throwing. Each public method opens its own
' controller, checks the current status, acts only when the service is in the expected state, and
' disposes the controller in Finally, so the calls share no state and need no order. Start and
' stop can block until the target state is reached, and the command methods can pause first. Any
' exception, including a wait timeout, comes back as the exception's text.
Imports System
Imports System.ServiceProcess
Imports System.Threading

Public Class Repository

	Public Sub New()

    End Sub


    Public Function StartCMAXRepositoryService(wait As Boolean, delay As Integer) As String

        Dim ServiceController As ServiceController

        Try
            ServiceController = New ServiceController("CMAXRepositoryService")
            ' The service is started only when it is fully stopped; any other state, such as
            ' StartPending or Running, is left alone and reported as is.
            If ServiceController.Status = ServiceControllerStatus.Stopped Then

                ServiceController.Start()

                If wait = True Then

                    If delay > 0 Then
                        ' Here delay is in seconds, so delay 5 waits up to 5 seconds, and
                        ' WaitForStatus throws a timeout exception if Running is not reached,
                        ' which the Catch returns as text.
                        ServiceController.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, delay))
                    Else
                        ' A delay of zero or less waits with no time limit.
                        ServiceController.WaitForStatus(ServiceControllerStatus.Running)
                    End If

                End If

            End If
        ' The status text is read before Finally disposes the controller.
        Return ServiceController.Status.ToString()
        Catch ex As Exception
            Return ex.ToString()
        Finally

            ' The controller stays Nothing if its constructor threw, and this check keeps Finally
            ' from failing in that case.
            If Not (ServiceController Is Nothing) Then
                ServiceController.Dispose()
                ServiceController = Nothing
            End If

        End Try

	End Function

    Public Function StartCMAXRepositoryService(wait As Boolean, delay As Integer, mode As Integer) As String

        Dim ServiceController As ServiceController

        Try
            ServiceController = New ServiceController("CMAXRepositoryService")
            If ServiceController.Status = ServiceControllerStatus.Stopped Then
                ' mode goes to the service as its only start argument, so mode 2 arrives as the
                ' string "2".
                ServiceController.Start({CStr(mode)})
                If wait = True Then

                    If delay > 0 Then
                        ServiceController.WaitForStatus(ServiceControllerStatus.Running, New TimeSpan(0, 0, delay))
                    Else
                        ServiceController.WaitForStatus(ServiceControllerStatus.Running)
                    End If

                End If

            End If
            Return ServiceController.Status.ToString()
        Catch ex As Exception
            Return ex.ToString()
        Finally

            If Not (ServiceController Is Nothing) Then
                ServiceController.Dispose()
                ServiceController = Nothing
            End If

        End Try

    End Function


    Public Function SyncCMAXRepositoryService(wait As Boolean, delay As Integer) As String

        Dim ServiceController As ServiceController

        Try
            ServiceController = New ServiceController("CMAXRepositoryService")
            If ServiceController.Status = ServiceControllerStatus.Running Then

                If wait = True Then
                    ' Unlike the start and stop waits, Thread.Sleep takes milliseconds, so delay 5
                    ' pauses only 5 ms.
                    Threading.Thread.Sleep(delay)
                End If

                ' 128 is the lowest custom control code a service accepts, since custom codes run
                ' from 128 to 255.
                ServiceController.ExecuteCommand(128)
                Return "Sync command sent"
            End If
            ' This is reached only when the service was not running, so no command was sent.
            Return ServiceController.Status.ToString()
        Catch ex As Exception
            Return ex.ToString()
        Finally

            If Not (ServiceController Is Nothing) Then
                ServiceController.Dispose()
                ServiceController = Nothing
            End If

        End Try

    End Function

    Public Function SendCmdCMAXRepositoryService(wait As Boolean, delay As Integer, cmd As Integer) As String

        Dim ServiceController As ServiceController

        Try
            ServiceController = New ServiceController("CMAXRepositoryService")
            If ServiceController.Status = ServiceControllerStatus.Running Then

                If wait = True Then
                    Threading.Thread.Sleep(delay)
                End If

                ' cmd is passed on unchecked, and a code the service rejects raises an exception
                ' that the Catch returns as text.
                ServiceController.ExecuteCommand(cmd)
                ' The same text as the sync method is returned whatever cmd was.
                Return "Sync command sent"
            End If
            Return ServiceController.Status.ToString()
        Catch ex As Exception
            Return ex.ToString()
        Finally

            If Not (ServiceController Is Nothing) Then
                ServiceController.Dispose()
                ServiceController = Nothing
            End If

        End Try

    End Function

    Public Function StopCMAXRepositoryService(wait As Boolean, delay As Integer) As String

        Dim ServiceController As ServiceController

        Try
            ServiceController = New ServiceController("CMAXRepositoryService")
            ' Only a Running service is stopped, and a paused or pending one is just reported.
            If ServiceController.Status = ServiceControllerStatus.Running Then

                ServiceController.Stop()

                If wait = True Then

                    If delay > 0 Then
                        ' This uses the same seconds-based timeout as the start wait, here waiting
                        ' for Stopped.
                        ServiceController.WaitForStatus(ServiceControllerStatus.Stopped, New TimeSpan(0, 0, delay))
                    Else
                        ServiceController.WaitForStatus(ServiceControllerStatus.Stopped)
                    End If

                End If

            End If
            Return ServiceController.Status.ToString()

        Catch ex As Exception
            Return ex.ToString()
        Finally

            If Not (ServiceController Is Nothing) Then
                ServiceController.Dispose()
                ServiceController = Nothing
            End If

        End Try

	End Function

End Class
