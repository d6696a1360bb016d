' Wraps one Windows service, identified by the ServiceName property, behind start, stop, restart,
' wait, query, install and uninstall operations. Each operation on the service builds its own
' ServiceController, probes existence by reading that controller's ServiceName, and disposes it
' before returning. The start, stop and restart paths then poll the status once a second until a
' target state or a time limit is reached. Install and uninstall call the Win32 service control
' manager through NativeMethods handles and check ServiceInstalled first. The four fields, set by
' the constructor or the properties, are the only shared state, and WaitForStart can report
' progress into a WinForms label from any thread.
Imports System.Windows.Forms

Public Class cWindowsService

    ''' <summary>
    ''' Placeholders until the constructor replaces all four; ServiceName is the key every operation
    ''' looks up, while the other three are read only by InstallService.
    ''' </summary>
    Private m_szServiceName As String = "ServiceName"
    Private m_szDisplayName As String = "Service Display Text"
    Private m_szEXELocation As String = String.Empty
    ''' <summary>
    ''' A single dependency name, or empty for none; InstallService turns it into the
    ''' null-terminated list form CreateService expects.
    ''' </summary>
    Private m_szDependancy As String = String.Empty

#Region "Win32"

    ' Win32
    Private Const STANDARD_RIGHTS_REQUIRED As Integer = &HF0000
    ''' <summary>
    ''' The rights are bit flags. SC_MANAGER_ALL_ACCESS is STANDARD_RIGHTS_REQUIRED (&amp;HF0000)
    ''' combined with the six bits here, 1+2+4+8+16+32 = 63 = &amp;H3F, giving &amp;HF003F.
    ''' </summary>
    Private Const SC_MANAGER_CONNECT As Integer = 1
    Private Const SC_MANAGER_CREATE_SERVICE As Integer = 2
    Private Const SC_MANAGER_ENUMERATE_SERVICE As Integer = 4
    Private Const SC_MANAGER_LOCK As Integer = 8
    Private Const SC_MANAGER_QUERY_LOCK_STATUS As Integer = 16
    Private Const SC_MANAGER_MODIFY_BOOT_CONFIG As Integer = 32
    Private Const SC_MANAGER_ALL_ACCESS As Integer = &HF003F

    ''' <summary>
    ''' SERVICE_ALL_ACCESS likewise combines &amp;HF0000 with the nine bits below, 1 through 256
    ''' summing to 511 = &amp;H1FF, giving &amp;HF01FF; it is requested both when creating the
    ''' service and when opening it for deletion.
    ''' </summary>
    Private Const SERVICE_QUERY_CONFIG As Integer = 1
    Private Const SERVICE_CHANGE_CONFIG As Integer = 2
    Private Const SERVICE_QUERY_STATUS As Integer = 4
    Private Const SERVICE_ENUMERATE_DEPENDENTS As Integer = 8
    Private Const SERVICE_START As Integer = 16
    Private Const SERVICE_STOP As Integer = 32
    Private Const SERVICE_PAUSE_CONTINUE As Integer = 64
    Private Const SERVICE_INTERROGATE As Integer = 128
    Private Const SERVICE_USER_DEFINED_CONTROL As Integer = 256
    Private Const SERVICE_ALL_ACCESS As Integer = &HF01FF

    ''' <summary>
    ''' Creation settings passed to CreateService: the service runs in its own process, starts
    ''' automatically at boot, and a start failure is logged without halting system startup.
    ''' </summary>
    Private Const SERVICE_WIN32_OWN_PROCESS As Integer = 16
    Private Const SERVICE_AUTO_START As Integer = 2
    Private Const SERVICE_ERROR_NORMAL As Integer = 1

#End Region
    

    ''' <summary>
    ''' Stops the service if it is not already stopped, then starts it if it is not running, and
    ''' each phase has its own wait limit. Returns False only when a wait timed out or the existence
    ''' probe failed. Returns True when the controller could not even be constructed.
    ''' </summary>
    Public Function Restart() As Boolean
        Const LOOP_INTERVAL As Integer = 1000
        ' The / operator yields a Double, so 120 * (1000 / 1000) = 120.0 becomes the Integer 120;
        ' with a one-second interval that allows about two minutes per wait.
        Const MAX_RETRIES As Integer = 120 * (1000 / LOOP_INTERVAL)
        Dim nTries As Integer = 0
        Dim bTimeout As Boolean = False

        ' Declare and instantiate a new process component.
        Dim service As ServiceProcess.ServiceController = Nothing
        ' If construction throws, service stays Nothing, no action is taken and the method returns
        ' True.
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Dim bServiceExists As Boolean = True
            ' Reading ServiceName makes the controller resolve the name against installed
            ' services; any exception here is treated as the service not existing.
            Try
                szServiceName = service.ServiceName
            Catch ex As Exception
                bServiceExists = False
            End Try

            If bServiceExists = True Then

                ' Stop Service
                If service.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                    Try
                        service.Stop()
                    Catch ex As Exception
                        ' Only a message containing "cannot open", compared in lower case, marks
                        ' the service as missing and skips the wait. Any other Stop failure is
                        ' swallowed, and the wait still runs, bounded by MAX_RETRIES.
                        If ex.Message.ToLower.IndexOf("cannot open") > -1 Then
                            bServiceExists = False
                        End If
                    End Try

                    If bServiceExists = True Then
                        nTries = 0
                        ' Wait for stop
                        While (service.Status <> ServiceProcess.ServiceControllerStatus.Stopped)
                            System.Threading.Thread.Sleep(LOOP_INTERVAL)
                            nTries += 1
                            If nTries > MAX_RETRIES Then
                                bTimeout = True
                                Exit While
                            End If
                            service.Refresh()
                        End While
                    End If
                End If

                ' Start Service
                If service.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    Try
                        service.Start()
                    Catch ex As Exception
                        ' A "cannot open" start failure skips the wait and leaves bTimeout
                        ' unchanged, so the result then depends only on the stop phase.
                        If ex.Message.ToLower.IndexOf("cannot open") > -1 Then
                            bServiceExists = False
                        End If
                    End Try

                    If bServiceExists = True Then
                        nTries = 0
                        ' Wait for start
                        While (service.Status <> ServiceProcess.ServiceControllerStatus.Running)
                            System.Threading.Thread.Sleep(LOOP_INTERVAL)
                            nTries += 1
                            If nTries > MAX_RETRIES Then
                                bTimeout = True
                                Exit While
                            End If
                            service.Refresh()
                        End While
                    End If
                End If
            Else
                ' Can't find the service
                bTimeout = True      ' Will flag this as being a failure
            End If

            ' Each method disposes its own controller here, so neither the handle nor the cached
            ' status carries over to the next call.
            service.Dispose()
            service = Nothing
        End If

        Return Not bTimeout
    End Function

    ''' <summary>
    ''' Stop-only counterpart used by UninstallService; it returns False on a timeout of about 121
    ''' seconds or a failed existence probe. Unlike Restart, the wait runs even after a "cannot
    ''' open" error, since bServiceExists is not tested again after Stop.
    ''' </summary>
    Private Function StopService() As Boolean
        Const LOOP_INTERVAL As Integer = 1000
        Const MAX_RETRIES As Integer = 120 * (1000 / LOOP_INTERVAL)
        Dim nTries As Integer = 0
        Dim bTimeout As Boolean = False

        ' Declare and instantiate a new process component.
        Dim service As ServiceProcess.ServiceController = Nothing
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Dim bServiceExists As Boolean = True
            Try
                szServiceName = service.ServiceName
            Catch ex As Exception
                bServiceExists = False
            End Try

            If bServiceExists = True Then

                ' Stop Service
                If service.Status <> ServiceProcess.ServiceControllerStatus.Stopped Then
                    Try
                        service.Stop()
                    Catch ex As Exception
                        If ex.Message.ToLower.IndexOf("cannot open") > -1 Then
                            bServiceExists = False
                        End If
                    End Try

                    nTries = 0
                    ' Wait for stop
                    While (service.Status <> ServiceProcess.ServiceControllerStatus.Stopped)
                        System.Threading.Thread.Sleep(LOOP_INTERVAL)
                        nTries += 1
                        If nTries > MAX_RETRIES Then
                            bTimeout = True
                            Exit While
                        End If
                        service.Refresh()
                    End While
                End If
            Else
                ' Can't find the service
                bTimeout = True  ' Will flag this as being a failure
            End If

            service.Dispose()
            service = Nothing
        End If

        Return Not bTimeout
    End Function

    ''' <summary>
    ''' Sets a control's text from any thread. Off the owning thread, Invoke re-enters this same
    ''' method through the delegate; there InvokeRequired is False and the direct branch runs.
    ''' </summary>
    Private Sub UpdateControlText(ByVal objControl As System.Windows.Forms.Control, ByVal szText As String)
        If Not objControl Is Nothing Then
            If objControl.InvokeRequired Then
                Dim objDelegate As New DelegateUpdateControlText(AddressOf UpdateControlText)
                ' Any Invoke failure, such as a disposed control, is discarded so a status display
                ' never interrupts the service operation that called it.
                Try
                    objControl.Invoke(objDelegate, objControl, szText)
                Catch ex As Exception

                End Try
            Else
                objControl.Text = szText
                ' Update repaints at once, which matters when the caller is a wait loop sleeping
                ' on the UI thread and messages are not being processed.
                objControl.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Gives display text for a status; Stopped and StartPending get wording about waiting for a
    ''' start. A value outside the seven known states includes its number, e.g. a status of 99
    ''' yields "Unknown Service Status 99".
    ''' </summary>
    Public Function StateString(ByVal eState As ServiceProcess.ServiceControllerStatus) As String
        Dim szResult As String = String.Empty

        Select Case eState
            Case ServiceProcess.ServiceControllerStatus.ContinuePending
                szResult = "ContinuePending"

            Case ServiceProcess.ServiceControllerStatus.Paused
                szResult = "Paused"

            Case ServiceProcess.ServiceControllerStatus.PausePending
                szResult = "PausePending"

            Case ServiceProcess.ServiceControllerStatus.Running
                szResult = "Running"

            Case ServiceProcess.ServiceControllerStatus.StartPending
                szResult = "Service Starting"

            Case ServiceProcess.ServiceControllerStatus.Stopped
                szResult = "Waiting For Service To Start"

            Case ServiceProcess.ServiceControllerStatus.StopPending
                szResult = "StopPending"

            Case Else
                szResult = "Unknown Service Status " & CInt(eState)
        End Select

        Return szResult
    End Function

    ''' <summary>
    ''' Signature matches UpdateControlText so Control.Invoke can marshal that call with the same
    ''' two arguments.
    ''' </summary>
    Private Delegate Sub DelegateUpdateControlText(ByVal objControl As System.Windows.Forms.Control, ByVal szText As String)
    ''' <summary>
    ''' Same state mapping as StateString but with SQL wording and no number for unknown states; the
    ''' text goes through UpdateControlText, so WaitForStart may call this off the UI thread.
    ''' </summary>
    Private Sub DisplayServiceState(ByRef objLabel As Label, ByVal eState As ServiceProcess.ServiceControllerStatus)
        Dim szText As String = String.Empty
        Select Case eState
            Case ServiceProcess.ServiceControllerStatus.ContinuePending
                szText = "SQL ContinuePending"

            Case ServiceProcess.ServiceControllerStatus.Paused
                szText = "SQL Paused"

            Case ServiceProcess.ServiceControllerStatus.PausePending
                szText = "SQL PausePending"

            Case ServiceProcess.ServiceControllerStatus.Running
                szText = "SQL Is Running"

            Case ServiceProcess.ServiceControllerStatus.StartPending
                szText = "SQL Service Starting"

            Case ServiceProcess.ServiceControllerStatus.Stopped
                szText = "Waiting For SQL Service To Start"

            Case ServiceProcess.ServiceControllerStatus.StopPending
                szText = "SQL StopPending"

            Case Else
                szText = "Unknown SQL Service Status"
        End Select
        UpdateControlText(objLabel, szText)

    End Sub

    ''' <summary>
    ''' Ensures the service is running, calling Start only when it is Stopped, and shows each polled
    ''' state in objLabel, which may be Nothing. Waiting uses a one-minute wall-clock deadline
    ''' rather than a retry count. Returns False on that deadline, a "Cannot open" start error or a
    ''' failed existence probe.
    ''' </summary>
    Public Function WaitForStart(ByRef objLabel As Label) As Boolean
        Const LOOP_INTERVAL As Integer = 1000
        Const MAX_RETRIES As Integer = 120 * (1000 / LOOP_INTERVAL)
        Dim bTimeout As Boolean = False
        Dim nTries As Integer = 0

        ' Declare and instantiate a new process component.
        Dim service As ServiceProcess.ServiceController = Nothing
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Dim bServiceExists As Boolean = True
            Try
                szServiceName = service.ServiceName
            Catch ex As Exception
                bServiceExists = False
            End Try


            Dim szError As String = String.Empty
            If bServiceExists = True Then
                DisplayServiceState(objLabel, service.Status)

                If service.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    ' Try to start the service
                    If service.Status = ServiceProcess.ServiceControllerStatus.Stopped Then
                        Try
                            service.Start()
                            service.Refresh()
                        Catch ex As Exception
                            szError = ex.Message
                        End Try
                    End If

                    ' This match is case-sensitive and embeds the service name, e.g. a name of
                    ' "MySvc" needs "Cannot open MySvc service on computer" in the message; any
                    ' other start error falls through to the wait.
                    If szError.IndexOf("Cannot open " & ServiceName & " service on computer") > -1 Then
                        bTimeout = True
                    Else
                        Dim dTimeout As DateTime
                        ' The deadline is fixed before the first poll. Because the check comes
                        ' before the one-second sleep, the loop exits on the first poll after 60
                        ' seconds, about 61 seconds at most.
                        dTimeout = DateTime.Now.AddMinutes(1)
                        While (service.Status <> ServiceProcess.ServiceControllerStatus.Running)
                            service.Refresh()

                            ' Make sure we aren't stuck here
                            If service.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                                DisplayServiceState(objLabel, service.Status)
                                If DateTime.Compare(DateTime.Now, dTimeout) > 0 Then
                                    bTimeout = True
                                    Exit While
                                End If
                                System.Threading.Thread.Sleep(LOOP_INTERVAL)
                            End If
                        End While
                    End If
                End If
            Else
                bTimeout = True
            End If

            service.Dispose()
            service = Nothing
        End If

        Return Not bTimeout
    End Function

    ''' <summary>
    ''' Probes by name lookup rather than by enumeration: True only when a controller is built and
    ''' its ServiceName is read without an exception.
    ''' </summary>
    Public Function ServiceExists() As Boolean
        Dim service As ServiceProcess.ServiceController = Nothing
        Dim bServiceExists As Boolean = False
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Try
                szServiceName = service.ServiceName
                bServiceExists = True
            Catch ex As Exception

            End Try

            service.Dispose()
            service = Nothing
        End If

        Return bServiceExists
    End Function

    ''' <summary>
    ''' Starts the service unless it already reports Running, in which case True is returned without
    ''' a Start call. With bWaitForStart, success means Running was seen within about 121 seconds.
    ''' </summary>
    Public Function StartService(ByVal bWaitForStart As Boolean) As Boolean
        Const LOOP_INTERVAL As Integer = 1000
        Const MAX_RETRIES As Integer = 120 * (1000 / LOOP_INTERVAL)
        Dim nTries As Integer = 0
        Dim bTimeout As Boolean = False

        ' Declare and instantiate a new process component.
        Dim service As ServiceProcess.ServiceController = Nothing
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Dim bServiceExists As Boolean = True
            Try
                szServiceName = service.ServiceName
            Catch ex As Exception
                bServiceExists = False
            End Try

            If bServiceExists = True Then
                If service.Status <> ServiceProcess.ServiceControllerStatus.Running Then
                    Dim bError As Boolean = False
                    ' Try to start the service
                    Try
                        service.Start()
                    Catch ex As Exception
                        bError = True
                    End Try

                    ' A Start that threw is still waited on when the status reads StartPending,
                    ' treating it as a start already under way.
                    If Not bError OrElse service.Status = ServiceProcess.ServiceControllerStatus.StartPending Then
                        ' Without waiting, True only means the start request did not throw or the
                        ' service was already starting.
                        If bWaitForStart = True Then
                            nTries = 0
                            ' Wait for start
                            While (service.Status <> ServiceProcess.ServiceControllerStatus.Running)
                                System.Threading.Thread.Sleep(LOOP_INTERVAL)
                                nTries += 1
                                If nTries > MAX_RETRIES Then
                                    bTimeout = True
                                    Exit While
                                End If
                                service.Refresh()
                            End While
                        End If
                    Else
                        ' ServiceState uses a fresh controller, so this sees the current status.
                        ' The start error counts as failure only if the service is not running
                        ' now; if another caller started it meanwhile, the result is still True.
                        If ServiceState() <> ServiceProcess.ServiceControllerStatus.Running Then
                            bTimeout = True
                        End If
                    End If
                End If
            Else
                bTimeout = True
            End If

            service.Dispose()
            service = Nothing
        End If

        Return Not bTimeout
    End Function

    ''' <summary>
    ''' Stops the service only when it reports Running; any other state, including StartPending or
    ''' Paused, returns True without a Stop call. With bWaitForStop, success means Stopped was seen
    ''' within about 121 seconds.
    ''' </summary>
    Public Function StopService(ByVal bWaitForStop As Boolean) As Boolean
        Const LOOP_INTERVAL As Integer = 1000
        Const MAX_RETRIES As Integer = 120 * (1000 / LOOP_INTERVAL)
        Dim nTries As Integer = 0
        Dim bTimeout As Boolean = False

        ' Declare and instantiate a new process component.
        Dim service As ServiceProcess.ServiceController = Nothing
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Dim bServiceExists As Boolean = True
            Try
                szServiceName = service.ServiceName
            Catch ex As Exception
                bServiceExists = False
            End Try

            If bServiceExists = True Then
                If service.Status = ServiceProcess.ServiceControllerStatus.Running Then
                    Dim bError As Boolean = False
                    ' Try to stop the service
                    Try
                        service.Stop()
                    Catch ex As Exception
                        bError = True
                    End Try

                    If Not bError Then
                        If bWaitForStop Then
                            nTries = 0
                            ' Wait for stop
                            While (service.Status <> ServiceProcess.ServiceControllerStatus.Stopped)
                                System.Threading.Thread.Sleep(LOOP_INTERVAL)
                                nTries += 1
                                If nTries > MAX_RETRIES Then
                                    bTimeout = True
                                    Exit While
                                End If
                                service.Refresh()
                            End While
                        End If
                    Else
                        ' A failed Stop is forgiven unless a fresh ServiceState read still shows
                        ' Running. ServiceState reports Stopped for a missing service, so a
                        ' service that vanished meanwhile counts as success.
                        If ServiceState() = ServiceProcess.ServiceControllerStatus.Running Then
                            bTimeout = True
                        End If
                    End If
                End If
            Else
                bTimeout = True
            End If

            service.Dispose()
            service = Nothing
        End If

        Return Not bTimeout
    End Function


    ''' <summary>
    ''' Stores all four values as given; nothing is checked until an operation uses them.
    ''' </summary>
    Public Sub New(ByVal szServiceName As String, ByVal szDisplayName As String, ByVal szEXELocation As String, ByVal szDependancy As String)
        m_szServiceName = szServiceName
        m_szDisplayName = szDisplayName
        m_szEXELocation = szEXELocation
        m_szDependancy = szDependancy
    End Sub

    Public Property ServiceName() As String
        Get
            Return m_szServiceName
        End Get
        Set(ByVal Value As String)
            m_szServiceName = Value
        End Set
    End Property

    Public Property DisplayName() As String
        Get
            Return m_szDisplayName
        End Get
        Set(ByVal Value As String)
            m_szDisplayName = Value
        End Set
    End Property

    ''' <summary>
    ''' Binary path passed to CreateService for the new service; only InstallService reads it.
    ''' </summary>
    Public Property EXELocation() As String
        Get
            Return m_szEXELocation
        End Get
        Set(ByVal Value As String)
            m_szEXELocation = Value
        End Set
    End Property

    Public Property Dependancy() As String
        Get
            Return m_szDependancy
        End Get
        Set(ByVal Value As String)
            m_szDependancy = Value
        End Set
    End Property

    ''' <summary>
    ''' Registers the service unless ServiceInstalled already finds it, in which case True is
    ''' returned without contacting the service control manager. Returns False when the manager
    ''' cannot be opened with full access or CreateService fails.
    ''' </summary>
    Public Function InstallService() As Boolean
        Dim bSuccess = ServiceInstalled()

        If bSuccess = False Then
            Dim hSCM As IntPtr

            ' Nothing for machine and database opens the active database on the local computer;
            ' full access includes SC_MANAGER_CREATE_SERVICE, which CreateService needs.
            hSCM = NativeMethods.OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)

            If hSCM = IntPtr.Zero Then
                Return False
            End If


            ' CreateService takes dependencies as names, each ended by a null, with one more null
            ' ending the list. Appending vbNullChar supplies the name's terminator ahead of the
            ' string's own, and Nothing means no dependencies.
            Dim szDependancy As String = Nothing
            If Not m_szDependancy Is Nothing AndAlso m_szDependancy.Length > 0 Then
                szDependancy = m_szDependancy & vbNullChar
            End If

            ' The Nothing and 0 arguments leave load order group, tag, account and password unset;
            ' with no account given, the service runs as LocalSystem.
            Dim hService As IntPtr = NativeMethods.CreateService(hSCM, ServiceName, DisplayName, SERVICE_ALL_ACCESS, SERVICE_WIN32_OWN_PROCESS, SERVICE_AUTO_START, SERVICE_ERROR_NORMAL, m_szEXELocation, Nothing, 0, szDependancy, Nothing, Nothing)
            If hService = IntPtr.Zero Then
                NativeMethods.CloseServiceHandle(hSCM)
                Return False
            End If

            ' The service handle is closed before the manager handle, and each early return above
            ' closes whatever was already opened.
            NativeMethods.CloseServiceHandle(hService)

            NativeMethods.CloseServiceHandle(hSCM)
            Return True
        End If

        Return bSuccess
    End Function

    ''' <summary>
    ''' Removes the service if ServiceInstalled finds it and returns True when it is not there at
    ''' all. It first stops the service with the private StopService, so a stop that does not finish
    ''' within about 121 seconds returns False before any deletion.
    ''' </summary>
    Public Function UninstallService() As Boolean
        Dim bSuccess = ServiceInstalled()

        If bSuccess = True Then
            bSuccess = StopService()

            If bSuccess = True Then
                Dim hSCM As IntPtr = NativeMethods.OpenSCManager(Nothing, Nothing, SC_MANAGER_ALL_ACCESS)

                If hSCM = IntPtr.Zero Then
                    Return False
                End If

                Dim hService As IntPtr = NativeMethods.OpenService(hSCM, ServiceName, SERVICE_ALL_ACCESS)

                If hService = IntPtr.Zero Then
                    NativeMethods.CloseServiceHandle(hSCM)
                    Return False
                End If

                ' DeleteService only marks the service for deletion; the entry goes once all
                ' handles to it are closed, so both handles are closed on every path.
                If Not NativeMethods.DeleteService(hService) Then
                    NativeMethods.CloseServiceHandle(hService)
                    NativeMethods.CloseServiceHandle(hSCM)
                    Return False
                End If

                NativeMethods.CloseServiceHandle(hService)
                NativeMethods.CloseServiceHandle(hSCM)
                Return True
            Else
                Return False
            End If
        End If

        Return True
    End Function

    ''' <summary>
    ''' Enumerates installed services and compares key names in lower case, so "MyService" matches
    ''' "myservice"; display names are not considered. A failed enumeration gives False.
    ''' </summary>
    Public Function ServiceInstalled() As Boolean
        Dim services As ServiceProcess.ServiceController() = Nothing
        Try
            services = ServiceProcess.ServiceController.GetServices()
        Catch ex As Exception
            services = Nothing
        End Try

        If Not services Is Nothing Then
            Dim i As Integer
            For i = 0 To services.Length - 1
                If services(i).ServiceName.ToLower() = ServiceName.ToLower() Then
                    Return True
                End If
            Next i
        End If
        Return False
    End Function

    ''' <summary>
    ''' Returns the live status from a new controller. It defaults to Stopped when the controller
    ''' cannot be built or the name does not resolve, so callers cannot tell a missing service from
    ''' a stopped one.
    ''' </summary>
    Public Function ServiceState() As ServiceProcess.ServiceControllerStatus
        Dim eState As ServiceProcess.ServiceControllerStatus = ServiceProcess.ServiceControllerStatus.Stopped

        ' Declare and instantiate a new process component.
        Dim service As ServiceProcess.ServiceController = Nothing
        Try
            service = New ServiceProcess.ServiceController(ServiceName)
        Catch ex As Exception
            service = Nothing
        End Try

        If Not service Is Nothing Then
            Dim szServiceName As String = String.Empty
            Dim bServiceExists As Boolean = True
            Try
                szServiceName = service.ServiceName
            Catch ex As Exception
                bServiceExists = False
            End Try

            If bServiceExists = True Then
                eState = service.Status
            End If

            service.Dispose()
            service = Nothing
        End If

        Return eState
    End Function

End Class
