' Connects to a vSphere server and runs guest operations on its virtual machines. Login connects
' over HTTPS and logs in, and keeps the server, credential and session key so that isConnected can
' test the session and log in again. The public by-InstanceUUID methods find a VM with
' getVMByInstanceUUID and hand it to private helpers. Those helpers build guest operation and
' process managers from vmClient and start or end programs in the guest, using a name and password
' taken from a DeviceCredential. Guest calls report through VMActionResult.Status and StatusText,
' while the connection methods report through StatusMessage and the ErrorMessage event, so Login
' has to succeed before any guest method can reach vmClient.ServiceContent.
Imports System.IO
Imports FGGeneral

Imports System.Net
Imports System.Net.Security
Imports System.Security.Policy
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography

Imports VMware.Vim
Imports System.Reflection
Imports VMware.Vim.ZeusConsoleClient

Partial Public Class VMwareAgent

    ''' <summary>
    ''' Created once by LoginVMware and reused by every later login, and every guest helper builds
    ''' its managers from its ServiceContent, so it must be connected and logged in before those
    ''' helpers run.
    ''' </summary>
    Public vmClient As VMware.Vim.VimClientImpl
    ''' <summary>
    ''' Refreshed by each Connect call in LoginVMware, and Login reads its SessionManager reference
    ''' to build vmSessionMgr.
    ''' </summary>
    Public vmContent As VMware.Vim.ServiceContent
    Public vmUserSession As VMware.Vim.UserSession
    Public vmSessionMgr As VMware.Vim.SessionManager
    Public g As VMware.Vim.GuestAuthManager

    ''' <summary>
    ''' Holds the text of the last connection outcome, overwritten by Login and isConnected, so it
    ''' describes only the latest call.
    ''' </summary>
    Public StatusMessage As String
    ''' <summary>
    ''' Kept together with _Server so that isConnected can call Login again with the same values
    ''' when the session has ended.
    ''' </summary>
    Dim _vmCredential As DeviceCredential
    ''' <summary>
    ''' Key of the session from the last successful Login, which isConnected passes to
    ''' SessionIsActive.
    ''' </summary>
    Dim _SessionID As String
    Dim _Server As String

#Region " Events "
    ''' <summary>
    ''' Raised with plain status text on successes as well as failures (for example "Connected to
    ''' host"), so listeners get progress messages as well as errors.
    ''' </summary>
    Public Event ErrorMessage As ErrorMessageEventHandler
#End Region
#Region " Publics "

    ''' <summary>
    ''' Returns True only when a session is obtained, and otherwise fills StatusMessage with the
    ''' reason; failure paths in this method raise no event themselves, although LoginVMware raises
    ''' one when its own call throws.
    ''' </summary>
    Public Function Login(Server As String, VMCredential As DeviceCredential) As Boolean
        Try

            ' The server is checked before the credential, so when both are missing the message
            ' names only the server.
            If Not String.IsNullOrEmpty(Server) Then
                If Not IsNothing(VMCredential) Then
                    ' Both values are stored before the login attempt, so a failed attempt still
                    ' replaces the server and credential that isConnected will use to reconnect.
                    _vmCredential = VMCredential
                    _Server = Server

                    vmUserSession = LoginVMware(Server, VMCredential.Username, VMCredential.Password)
                    If Not IsNothing(vmUserSession) Then
                        ' Saved before the session manager is built, because isConnected checks
                        ' this key against the server.
                        _SessionID = vmUserSession.Key
                        ' This needs vmContent, which LoginVMware has just filled from Connect.
                        ' The session manager is what isConnected later asks whether _SessionID
                        ' is still active.
                        vmSessionMgr = New VMware.Vim.SessionManager(vmClient, vmContent.SessionManager)
                        vmSessionMgr.UpdateViewData()
                        StatusMessage = "Connected to " & _Server
                        RaiseEvent ErrorMessage(StatusMessage)
                        Return True

                    Else
                        ' A Nothing session comes from LoginVMware, which has already raised the
                        ' exception text when the failure came from an exception.
                        StatusMessage = "Failed to connect to " & _Server
                        Return False

                    End If
                Else
                    StatusMessage = "No Credentials submitted, please submit Credentials"
                    Return False

                End If
            Else
                StatusMessage = "No Servername submitted, please submit an IP Address or Hostname"
                Return False

            End If

        Catch ex As Exception
            StatusMessage = "Failed to connect to " & _Server & " " & ex.Message
            Return False

        End Try

    End Function

    ''' <summary>
    ''' Logs out and disconnects through the session manager's client first and then through
    ''' vmClient, and returns False if any step throws, which also skips the steps after it. The
    ''' fields keep their values afterwards, so isConnected still reaches the session check instead
    ''' of returning False at once.
    ''' </summary>
    Public Function Disconnect() As Boolean
        Try

            If Not IsNothing(vmSessionMgr) Then
                vmSessionMgr.Client.Logout()
                vmSessionMgr.Client.Disconnect()

            End If

            If Not IsNothing(vmClient) Then
                vmClient.Logout()
                vmClient.Disconnect()

            End If
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region
#Region " Privates "

    ''' <summary>
    ''' Returns the server's UserSession, or Nothing when Connect gives no service content or any
    ''' call throws, and in the throwing case passes the exception text to ErrorMessage.
    ''' </summary>
    Private Function LoginVMware(ByVal Server As String, ByVal Username As String, ByVal Password As String) As UserSession

        Try
            'establish the connection to the server.
            If IsNothing(vmClient) Then
                vmClient = New VMware.Vim.VimClientImpl

            End If

            ' Always uses HTTPS on port 443, whatever the Server string holds, so the string
            ' should be a bare host name or IP address.
            vmContent = vmClient.Connect(Server, CommunicationProtocol.https, 443)

            If Not IsNothing(vmContent) Then
                ' The plain username is sent here, without the domain prefix that the guest
                ' helpers add to their own credentials.
                Return vmClient.Login(Username, Password)

            Else
                Return Nothing

            End If

        Catch ex As VimException
            ' Both catch blocks do the same thing, so a VimException and any other exception are
            ' reported alike.
            RaiseEvent ErrorMessage(ex.Message)
            Return Nothing

        Catch ex As Exception
            RaiseEvent ErrorMessage(ex.Message)
            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Returns True when the stored session is still active or a fresh Login succeeds. A
    ''' VimException from the session check also leads to a new login, while a WebException returns
    ''' False with no retry, and anything else reaches the outer Catch. With no vmClient it returns
    ''' False without setting StatusMessage or raising an event.
    ''' </summary>
    Public Function isConnected() As Boolean
        Try

            If Not IsNothing(vmClient) Then

                If Not IsNothing(vmSessionMgr) Then
                    Try
                        ' Needs _vmCredential, which Login always sets before it can create
                        ' vmSessionMgr, so the credential is present whenever this line runs.
                        If vmSessionMgr.SessionIsActive(_SessionID, _vmCredential.Username) Then
                            StatusMessage = "SessionerManager Connected " & _SessionID
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return True

                        Else
                            ' Login replaces vmUserSession, vmSessionMgr and _SessionID, so the
                            ' message below shows the new session key, not the one that was
                            ' checked.
                            If Login(_Server, _vmCredential) = False Then
                                StatusMessage = "Reconnect Failed"
                                RaiseEvent ErrorMessage(StatusMessage)
                                Return False

                            Else
                                StatusMessage = "Reconnect Success " & _SessionID
                                RaiseEvent ErrorMessage(StatusMessage)
                                Return True

                            End If

                        End If

                    Catch ex As VimException
                        ' An exception of this kind is handled the same way as an inactive
                        ' session: log in again with the stored server and credential.
                        If Login(_Server, _vmCredential) = False Then
                            StatusMessage = "Reconnect Failed"
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return False

                        Else
                            StatusMessage = "Reconnect Success " & _SessionID
                            RaiseEvent ErrorMessage(StatusMessage)
                            Return True

                        End If

                    Catch ex As Net.WebException
                        ' A network failure is reported with the session key it was checking, and
                        ' no reconnect is tried because the server could not be reached.
                        StatusMessage = ex.Message & " " & _SessionID
                        RaiseEvent ErrorMessage(StatusMessage)
                        Return False

                    End Try
                Else
                    StatusMessage = "No SessionManager"
                    RaiseEvent ErrorMessage(StatusMessage)
                    Return False

                End If

            Else
                Return False
            End If
        Catch ex As Exception
            StatusMessage = ex.Message
            RaiseEvent ErrorMessage(StatusMessage)
            Return False

        End Try
    End Function

#End Region

#Region "Testing Unused"
    ''' <summary>
    ''' Walks SessionManager.SessionList without using its entries and swallows any error, so its
    ''' only effect is reading that property; having no As clause, it returns Nothing as an Object.
    ''' </summary>
    Public Function ListSessions(SessionMgr As VMware.Vim.SessionManager)
        Try
            If Not IsNothing(SessionMgr) Then
                For Each vmsession In SessionMgr.SessionList
                Next
            End If

        Catch ex As Exception

        End Try
    End Function

    Public Function verifyVMGuestConnection(InstanceUUID As String, Credential As DeviceCredential)
        Try

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Turns a missing InstanceUUID or an unknown VM into a failed VMActionResult with its own
    ''' StatusText, and otherwise returns whatever StartWindowsServiceInGuest gives back.
    ''' </summary>
    Public Function StartWindowsServiceInGuestByInstanceUUID(InstanceUUID As String, Cred As DeviceCredential, WinDowsServiceName As String) As VMActionResult
        Dim vm As VirtualMachine
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)

                If Not IsNothing(vm) Then
                    Return StartWindowsServiceInGuest(vm, Cred, WinDowsServiceName)
                Else
                    result.Status = False
                    result.StatusText = "No Virtual Machine found with InstanceUUID " & InstanceUUID
                    Return result
                End If
            Else
                result.Status = False
                result.StatusText = "No InstanceUUID Applied, could not contact VM"
                Return result
            End If
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in StartWindowsServiceInGuestByInstanceUUID : " & ex.Message
            Return result
        Finally
            ' Clears only the local reference, which does not end or release anything on the
            ' server.
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Starts a Windows service by running net.exe in the guest with guest operations. Status True
    ''' means only that the program was started, because the exit code of net.exe is not read here.
    ''' </summary>
    Private Function StartWindowsServiceInGuest(vm As VirtualMachine, cred As DeviceCredential, WindowsServiceName As String) As VMActionResult
        Dim result As New VMActionResult
        Dim gpm As GuestProcessManager
        Dim gm As GuestOperationsManager
        Dim gnpa As New NamePasswordAuthentication
        Try
            ' The operations manager comes from vmClient's service content, while the process
            ' manager uses the VM's own client, so both must point at the server that Login
            ' connected to.
            gm = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
            gm.UpdateViewData()
            gpm = New GuestProcessManager(vm.Client, gm.ProcessManager)
            gpm.UpdateViewData()

            If Not IsNothing(cred) Then
                ' A domain gives a name like "CORP\svc" for Domain "CORP" and Username "svc"; with
                ' no credential the username and password stay unset.
                If Not String.IsNullOrEmpty(cred.Domain) Then
                    gnpa.Username = cred.Domain & "\" & cred.Username
                Else
                    gnpa.Username = cred.Username
                End If
                gnpa.Password = cred.Password
            End If

            If Not IsNothing(vm) Then
                Dim gps As New GuestProgramSpec
                ' The fixed path assumes a Windows guest with its system folder at C:\windows.
                gps.ProgramPath = "C:\windows\system32\net.exe"
                ' For WindowsServiceName "Spooler" this gives the command line
                ' "C:\windows\system32\net.exe start Spooler".
                gps.Arguments = "start " & WindowsServiceName
                If IsNothing(gpm.StartProgramInGuest(vm.MoRef, gnpa, gps)) Then
                    result.Status = False
                    result.StatusText = "Failed to run : " & gps.ProgramPath & " " & gps.Arguments
                Else
                    result.Status = True
                    result.StatusText = "Sub to run : " & gps.ProgramPath & " " & gps.Arguments
                End If
            Else
                result.Status = False
                result.StatusText = "Could Not access Virtual Machine"
            End If

            Return result

        Catch ex As Exception
            result.Status = False
            result.StatusText = ex.Message

            Return result

        Finally
            gpm = Nothing
            gm = Nothing
            gnpa = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Works like StartWindowsServiceInGuestByInstanceUUID but calls StopWindowsServiceInGuest, and
    ''' returns its failed result from a single Return after the If.
    ''' </summary>
    Public Function StopWindowsServiceInGuestByInstanceUUID(InstanceUUID As String, Cred As DeviceCredential, WinDowsServiceName As String) As VMActionResult
        Dim vm As VirtualMachine
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)

                If Not IsNothing(vm) Then
                    Return StopWindowsServiceInGuest(vm, Cred, WinDowsServiceName)
                Else
                    result.Status = False
                    result.StatusText = "Could not retrieve VM with InstanceUUID : " & InstanceUUID
                End If
            Else
                result.Status = False
                result.StatusText = "No InstanceUUID Applied, could not contact VM"
            End If

            Return result
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in StopWindowsServiceInGuestByInstanceUUID : " & ex.Message
            Return result
        Finally
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors StartWindowsServiceInGuest step for step; only the net.exe verb is different.
    ''' </summary>
    Private Function StopWindowsServiceInGuest(vm As VirtualMachine, cred As DeviceCredential, WindowsServiceName As String) As VMActionResult
        Dim result As New VMActionResult
        Dim gpm As GuestProcessManager
        Dim gm As GuestOperationsManager
        Dim gnpa As New NamePasswordAuthentication
        Try
            gm = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
            gm.UpdateViewData()
            gpm = New GuestProcessManager(vm.Client, gm.ProcessManager)
            gpm.UpdateViewData()

            If Not IsNothing(cred) Then
                If Not String.IsNullOrEmpty(cred.Domain) Then
                    gnpa.Username = cred.Domain & "\" & cred.Username
                Else
                    gnpa.Username = cred.Username
                End If
                gnpa.Password = cred.Password
            End If

            If Not IsNothing(vm) Then
                Dim gps As New GuestProgramSpec
                gps.ProgramPath = "C:\windows\system32\net.exe"
                ' For WindowsServiceName "Spooler" the guest runs "net.exe stop Spooler".
                gps.Arguments = "stop " & WindowsServiceName
                If IsNothing(gpm.StartProgramInGuest(vm.MoRef, gnpa, gps)) Then
                    result.Status = False
                    result.StatusText = "Failed to run : " & gps.ProgramPath & " " & gps.Arguments
                Else
                    result.Status = True
                    result.StatusText = "Sub to run : " & gps.ProgramPath & " " & gps.Arguments
                End If
            Else
                result.Status = False
                result.StatusText = "Could Not access Virtual Machine"
            End If


            Return result

        Catch ex As Exception
            result.Status = False
            result.StatusText = ex.Message

            Return result

        Finally
            gpm = Nothing
            gm = Nothing
            gnpa = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds an event filter for the whole inventory, creates a history collector on the server,
    ''' reads its view once and destroys it, and throws away anything it read or any error.
    ''' </summary>
    Private Function VMwareEvents(vmc As VimClient)
        Try

            Dim eventManager As New EventManager(vmc, vmc.ServiceContent.EventManager)
            eventManager.UpdateViewData()

            Dim eventMgrDescription = eventManager.Description

            Dim eventFilterByEntity As New EventFilterSpecByEntity()
            ' Starting at the root folder with recursion set to all makes the filter cover events
            ' for every entity in the inventory.
            eventFilterByEntity.Entity = vmc.ServiceContent.RootFolder
            eventFilterByEntity.Recursion = EventFilterSpecRecursionOption.all

            Dim eventFilterBySpec As New EventFilterSpec()
            eventFilterBySpec.Entity = eventFilterByEntity

            Dim eventHistoryCollector As New EventHistoryCollector(vmc, eventManager.CreateCollectorForEvents(eventFilterBySpec))

            eventHistoryCollector.UpdateViewData()
            ' The collector is an object held on the server, so it is destroyed as soon as its
            ' view has been read.
            eventHistoryCollector.DestroyCollector()

        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Passes the credential as the last argument, because RunProcessInGuest takes its parameters
    ''' in a different order from this method.
    ''' </summary>
    Public Function RunProcessInGuestByInstanceUUID(InstanceUUID As String, Credential As DeviceCredential, Path As String, Arguments As String, WorkingDirectory As String) As VMActionResult
        Dim vm As VirtualMachine
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)

                If Not IsNothing(vm) Then
                    Return RunProcessInGuest(vm, Path, Arguments, WorkingDirectory, Credential)
                Else
                    result.Status = False
                    result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return result
                End If
            Else
                result.Status = False
                result.StatusText = "Missing InstanceUUID"
                Return result
            End If
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in RunProcessInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs a program in the guest after first checking that its path exists there, and returns
    ''' "File not found" without starting anything when CheckFileExistInGuest reports a Status of
    ''' False.
    ''' </summary>
    Private Function RunProcessInGuest(vm As VirtualMachine, Path As String, Arguments As String, WorkingDirectory As String, Cred As DeviceCredential) As VMActionResult
        Dim result As New VMActionResult
        Dim gpm As GuestProcessManager
        Dim gm As GuestOperationsManager
        Dim gnpa As New NamePasswordAuthentication
        Dim gps As New GuestProgramSpec
        Try
            ' The VM is checked before any manager is built here, unlike the service helpers, so a
            ' Nothing VM gives the "Could Not access Virtual Machine" result.
            If Not IsNothing(vm) Then
                gm = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gm.UpdateViewData()
                gpm = New GuestProcessManager(vm.Client, gm.ProcessManager)
                gpm.UpdateViewData()
                Dim gfm As New GuestFileManager(vm.Client, gm.FileManager)
                gfm.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        gnpa.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        gnpa.Username = Cred.Username
                    End If
                    gnpa.Password = Cred.Password
                End If

                ' The file check gets the DeviceCredential itself rather than gnpa, so it builds
                ' its own guest login from the same values.
                If CheckFileExistInGuest(vm, Path, Cred).Status Then
                    gps.ProgramPath = Path
                    gps.Arguments = Arguments
                    ' The working directory is passed through unchanged and is interpreted inside
                    ' the guest.
                    gps.WorkingDirectory = WorkingDirectory


                    ' As with the service helpers, success means only that the guest program was
                    ' started and not that it finished or succeeded.
                    If IsNothing(gpm.StartProgramInGuest(vm.MoRef, gnpa, gps)) Then
                        result.Status = False
                        result.StatusText = "Failed to run : " & Path & " " & Arguments
                    Else
                        result.Status = True
                        result.StatusText = "Sub to run : " & Path & " " & Arguments
                    End If
                Else
                    result.Status = False
                    result.StatusText = "File not found"

                End If
            Else
                result.Status = False
                result.StatusText = "Could Not access Virtual Machine"

            End If

            Return result

        Catch ex As Exception
            result.Status = False
            result.StatusText = ex.Message

            Return result

        Finally
            gpm = Nothing
            gm = Nothing
            gnpa = Nothing
            gps = Nothing
        End Try
    End Function

    Public Function StopRunningProcessInGuestByInstanceUUID(InstanceUUID As String, Credential As DeviceCredential, Path As String, Arguments As String, WorkingDirectory As String) As VMActionResult
        Dim vm As VirtualMachine
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)

                If Not IsNothing(vm) Then
                    Return RunProcessInGuest(vm, Path, Arguments, WorkingDirectory, Credential)
                Else
                    result.Status = False
                    result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return result
                End If
            Else
                result.Status = False
                result.StatusText = "Missing InstanceUUID"
                Return result
            End If
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in StopRunningProcessInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            vm = Nothing
        End Try
    End Function

    Private Function StopRunningProcessInGuest(vm As VirtualMachine, ProcessID As Int64, Cred As DeviceCredential) As VMActionResult
        Dim result As New VMActionResult
        Dim terminateResult As VMActionResult
        Dim gm As GuestOperationsManager
        Dim gnpa As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' The managers depend on vmClient being logged in, and any failure here ends up as
                ' ex.Message in StatusText.
                gm = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gm.UpdateViewData()
                Dim gpm As New GuestProcessManager(vm.Client, gm.ProcessManager)
                gpm.UpdateViewData()
                Dim gfm As New GuestFileManager(vm.Client, gm.FileManager)
                gfm.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        gnpa.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        gnpa.Username = Cred.Username
                    End If
                    gnpa.Password = Cred.Password
                End If

                ' The process is identified by its ProcessID in the guest, so the ID must come
                ' from the same guest, for example from getAllRunningProcessesInGuest.
                ' TerminateProcessInGuest throws when the guest cannot stop the process, so
                ' reaching the next line means it was stopped.
                gpm.TerminateProcessInGuest(vm.MoRef, gnpa, ProcessID)
                terminateResult = New VMActionResult With {.Status = True}

                If IsNothing(terminateResult) Then
                    result.Status = False
                    result.StatusText = "Failed to stop processID : " & ProcessID
                Else
                    result.Status = True
                    ' For ProcessID 4321 the text is "Stopped ProcessID : 4321".
                    result.StatusText = "Stopped ProcessID : " & ProcessID
                End If

            Else
                result.Status = False
                result.StatusText = "Could Not access Virtual Machine"
            End If

            Return result

        Catch ex As Exception
            result.Status = False
            result.StatusText = ex.Message

            Return result

        Finally
            gm = Nothing
            gnpa = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Answers whether a process ID is running in the guest by fetching the whole process list and
    ''' searching it, and never changes the process itself.
    ''' </summary>
    Public Function CheckIfExistRunningProcessIDInGuestByInstanceUUID(InstanceUUID As String, Credential As DeviceCredential, ProcessID As Int64) As VMActionResult
        Dim vm As VirtualMachine
        Dim result As New VMActionResult


        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)

                If Not IsNothing(vm) Then
                    ' FirstOrDefault gives Nothing when the list has no matching entry or is
                    ' empty; if getAllRunningProcessesInGuest returns Nothing, the query throws
                    ' and the outer Catch reports the error.
                    Dim vmprocess = (From v In getAllRunningProcessesInGuest(vm, Credential) Where v.ProcessID = ProcessID).FirstOrDefault
                    If Not IsNothing(vmprocess) Then
                        If vmprocess.ProcessID = ProcessID Then
                            result.Status = True
                            result.StatusText = "ProcessID Exist : " & ProcessID
                        Else
                            result.Status = False
                            result.StatusText = "Could Not Find ProcessID : " & ProcessID
                        End If
                    Else
                        result.Status = False
                        result.StatusText = "Could Not Find ProcessID : " & ProcessID
                    End If
                    Return result

                Else
                    result.Status = False
                    result.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return result
                End If
            Else
                result.Status = False
                result.StatusText = "Missing InstanceUUID"
                Return result
            End If
        Catch ex As Exception
            result.Status = False
            result.StatusText = "Error in CheckIfExistRunningProcessIDInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            vm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' The return value depends on the input: an empty InstanceUUID returns Nothing, while an
    ''' unknown VM or any exception returns an empty list, so callers have to handle both before
    ''' they read the result.
    ''' </summary>
    Public Function getAllRunningProcessesInGuestByInstanceUUID(InstanceUUID As String, Credential As DeviceCredential) As List(Of vmProcessInfo)
        Dim vm As VirtualMachine
        Dim vmProcessList As New List(Of vmProcessInfo)

        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vm = getVMByInstanceUUID(InstanceUUID)

                If Not IsNothing(vm) Then
                    Return getAllRunningProcessesInGuest(vm, Credential)

                Else

                    ' An empty list here means the VM was not found, which a caller cannot tell
                    ' apart from a guest that returned no processes.
                    Return vmProcessList
                End If
            Else

                ' This path alone returns Nothing, so enumerating the result without a check fails
                ' only when the InstanceUUID is missing.
                Return Nothing
            End If
        Catch ex As Exception

            Return vmProcessList
        Finally
            vm = Nothing
        End Try

    End Function
#End Region
End Class
