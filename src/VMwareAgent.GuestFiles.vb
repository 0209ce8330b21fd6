' Runs process and file checks inside a virtual machine's guest operating system through the
' vSphere guest operations managers, and reports outcomes as a VMActionResult, a plain list or a
' guest file record. Each public ...ByInstanceUUID entry point checks the UUID, resolves the VM
' with getVMByInstanceUUID and hands it to a worker that takes the VirtualMachine directly. Every
' worker follows the same sequence: it builds a GuestOperationsManager view from the shared
' vmClient connection, loads it with UpdateViewData, wraps its process or file manager reference
' in a view, and turns the DeviceCredential into NamePasswordAuthentication before making its
' guest call. The directory create and delete workers then call CheckDirectoryExistInGuest to
' confirm the outcome. Exceptions are caught inside every method and become a failed status, an
' empty list or Nothing, so none are rethrown to callers.
Imports System.IO
Imports VMware.Vim
Imports FGGeneral

Partial Public Class VMwareAgent

    ''' <summary>
    ''' Resolves the VM, fetches its whole guest process list once, and filters it locally by name.
    ''' On a match, Status is True and DataString receives one PID string for each process that
    ''' carries the name, so the caller learns how many instances run as well as whether any run.
    ''' </summary>
    Public Function checkIfExistRunningProcessInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal ProcessName As String) As VMActionResult
        Dim vmItem As VirtualMachine = Nothing
        Dim checkResult As New VMActionResult
        Dim listOfProcesses As List(Of vmProcessInfo) = Nothing
        Dim foundProcess As List(Of vmProcessInfo) = Nothing
        Try
            ' An empty or Nothing UUID is rejected before any server call is made.
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    listOfProcesses = getAllRunningProcessesInGuest(vmItem, Credential)
                    ' If the list were Nothing, this method would set neither Status nor
                    ' StatusText and the result would keep whatever defaults VMActionResult starts
                    ' with.
                    If Not IsNothing(listOfProcesses) Then
                        ' getAllRunningProcessesInGuest returns an empty list on failure, so a
                        ' failed listing arrives here as Count = 0. It is reported as "Could not
                        ' retrieve prcesslist from VM", the same text a guest with no listed
                        ' processes would produce.
                        If listOfProcesses.Count > 0 Then
                            ' The whole name is compared with =, so a partial name does not match.
                            ' For example, asking for "notepad" does not match a process listed as
                            ' "notepad.exe".
                            foundProcess = listOfProcesses.Where(Function(x) x.ProcessName = ProcessName).ToList
                            If Not IsNothing(foundProcess) Then
                                If foundProcess.Count > 0 Then
                                    For Each p As vmProcessInfo In foundProcess
                                        ' For example, two matches with PIDs 412 and 980 leave
                                        ' DataString holding "412" and "980" in listing order.
                                        checkResult.DataString.Add(p.ProcessID.ToString)
                                    Next
                                    checkResult.Status = True
                                    checkResult.StatusText = "Process found with ProcessName : " & ProcessName
                                Else
                                    checkResult.Status = False
                                    checkResult.StatusText = "No Process found with the name : " & ProcessName
                                End If
                            Else
                                checkResult.Status = False
                                checkResult.StatusText = "No Process found with the name : " & ProcessName
                            End If
                        Else
                            checkResult.Status = False
                            checkResult.StatusText = "Could not retrieve prcesslist from VM"
                        End If
                    End If
                Else
                    checkResult.Status = False
                    checkResult.StatusText = "could not find VM to check for running process"
                End If

            Else
                checkResult.Status = False
                checkResult.StatusText = "No InstanceUUID applied, can't run check"
            End If
            Return checkResult
        Catch ex As Exception
            ' Lookup, listing and filtering errors all end here with the method name prefixed to
            ' the exception message.
            checkResult.Status = False
            checkResult.StatusText = "Error in checkIfExistRunningProcessInguestByInstanceUUID " & ex.Message
            Return checkResult
        Finally
            ' Clearing these locals has no effect on the returned checkResult, which is already
            ' built by this point.
            If Not IsNothing(foundProcess) Then
                foundProcess = Nothing
            End If
            If Not IsNothing(listOfProcesses) Then
                listOfProcesses = Nothing
            End If
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Copies every process the guest reports for the given account into vmProcessInfo records. An
    ''' exception partway through the loop goes to the Catch, which raises ErrorMessage and returns
    ''' the entries added so far, so the caller can receive a partial list rather than an empty one.
    ''' </summary>
    Private Function getAllRunningProcessesInGuest(ByVal vm As VirtualMachine, ByVal Cred As DeviceCredential) As List(Of vmProcessInfo)
        ' answer is never returned. Only its StatusText from the Catch leaves the method, through
        ' the ErrorMessage event.
        Dim answer As New VMActionResult
        Dim processList As New List(Of vmProcessInfo)
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                ' UpdateViewData reads the view's properties from the server, which fills
                ' gom.ProcessManager and gom.FileManager. Without it, the two manager views below
                ' would have no managed object reference to wrap.
                gom.UpdateViewData()

                ' The process manager view is bound through vm.Client, while gom itself is bound
                ' through the class-level vmClient.
                Dim guestProcManager As New GuestProcessManager(vm.Client, gom.ProcessManager)
                guestProcManager.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                ' With a domain, the login becomes domain and user joined by a backslash; for
                ' example, Domain "corp" and Username "svc" give "corp\svc". With Cred Nothing,
                ' the authentication object goes to the server with no username or password set.
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If

                ' Passing Nothing for the PID filter asks for the listing without restricting it
                ' to particular process IDs.
                Dim listOfProcs As GuestProcessInfo() = guestProcManager.ListProcessesInGuest(vm.MoRef, cont, Nothing)
                If Not IsNothing(listOfProcs) Then
                    For Each p As GuestProcessInfo In listOfProcs
                        Dim tmpProc As New vmProcessInfo
                        tmpProc.ProcessName = p.Name
                        ' Pid is converted with CInt, so a value beyond Int32 range throws
                        ' OverflowException. That exception ends the loop and routes to the Catch.
                        tmpProc.ProcessID = CInt(p.Pid)
                        tmpProc.Owner = p.Owner
                        ' A missing exit code is stored as 0, so a missing code and a real exit
                        ' code of 0 look the same in vmProcessInfo.
                        If IsNothing(p.ExitCode) Then
                            tmpProc.ExitCode = 0
                        Else
                            tmpProc.ExitCode = p.ExitCode.Value
                        End If
                        tmpProc.StartTime = p.StartTime
                        If IsNothing(p.EndTime) Then
                            tmpProc.EndTime = Nothing
                        Else
                            tmpProc.EndTime = p.EndTime.Value
                        End If
                        ' CmdLine is normalized so it is never Nothing; an absent command line
                        ' becomes an empty string.
                        If Not String.IsNullOrEmpty(p.CmdLine) Then
                            tmpProc.CmdLine = p.CmdLine
                        Else
                            tmpProc.CmdLine = ""
                        End If
                        processList.Add(tmpProc)
                    Next
                End If
                ' Every path returns a list, never Nothing. Failures give an empty list; the text of
                ' an error goes out through ErrorMessage.
                Return processList
            Else
                ' A Nothing vm returns the empty list without raising ErrorMessage, so this
                ' failure is silent to event listeners.
                answer.Status = False
                answer.StatusText = "Could Not access Virtual Machine"
                Return processList
            End If
        Catch ex As Exception
            answer.Status = False
            answer.StatusText = ex.Message
            ' This is the only place in the method that raises ErrorMessage, and it carries the
            ' raw exception text.
            RaiseEvent ErrorMessage(answer.StatusText)
            Return processList
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
        End Try

    End Function

#Region "File functions"
    ''' <summary>
    ''' Resolves the UUID and delegates to CheckFileExistInGuest. Only the missing-UUID and
    ''' VM-not-found cases are answered at this layer, with texts that name the UUID.
    ''' </summary>
    Public Function CheckFileExistInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal Path As String) As VMActionResult
        Dim vmItem As VirtualMachine = Nothing
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    ' The worker's result is passed through unchanged. Finally still runs after
                    ' this Return, but it only clears a local.
                    Return CheckFileExistInGuest(vmItem, Path, Credential)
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
            ' The prefix marks exceptions thrown during the VM lookup. Exceptions inside the
            ' worker come back with unprefixed text instead.
            result.StatusText = "Error in CheckFileExistInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Lists the given guest path and treats exactly one returned entry as proof that the file
    ''' exists.
    ''' </summary>
    Public Function CheckFileExistInGuest(ByVal vm As VirtualMachine, ByVal Path As String, ByVal Cred As DeviceCredential) As VMActionResult
        Dim answer As New VMActionResult
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gom.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If

                ' The three Nothing arguments leave the match pattern, start index and result
                ' limit to the server's defaults. Credentials are sent on this call, not when the
                ' views are built.
                Dim listOfFiles As GuestListFileInfo = guestFileManager.ListFilesInGuest(vm.MoRef, cont, Path, Nothing, Nothing, Nothing)
                If Not IsNothing(listOfFiles) Then
                    If Not IsNothing(listOfFiles.Files) Then
                        ' Exactly one entry counts as found. Zero entries, or several (for
                        ' example, a directory path that lists three children), give "file not
                        ' found".
                        If listOfFiles.Files.Count = 1 Then
                            answer.Status = True
                            answer.StatusText = "File Exist : " & Path
                        Else
                            answer.Status = False
                            answer.StatusText = "file not found"
                        End If
                    Else
                        answer.Status = False
                        answer.StatusText = "file not found"
                    End If
                Else
                    answer.Status = False
                    answer.StatusText = "file not found"
                End If
            Else
                answer.Status = False
                answer.StatusText = "Could Not access Virtual Machine"
            End If
            Return answer
        Catch ex As Exception
            ' The exception message goes back without a prefix, so a listing failure for the path
            ' reaches the caller as the server's raw text with Status False.
            answer.Status = False
            answer.StatusText = ex.Message
            Return answer
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns a RemoteFileInfo for one guest file, or Nothing when the UUID is empty, the VM is
    ''' unknown, the file is not found or an exception occurs. Those paths reach End Function
    ''' without a Return, and Visual Basic then returns the default value Nothing.
    ''' </summary>
    Public Function getFileInfoFromFileInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal Path As String) As RemoteFileInfo
        Dim vmItem As VirtualMachine = Nothing
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    Dim guestFile As GuestFileInfo = getFileInfoFromFileInGuest(vmItem, Path, Credential)
                    If Not IsNothing(guestFile) Then
                        ' FullPath is the path the caller asked for, not the entry's own Path. A
                        ' missing modification time becomes the default Date value through
                        ' GetValueOrDefault.
                        Return New RemoteFileInfo With {.FullPath = Path, .Size = guestFile.Size, .ModificationTime = guestFile.ModificationTime.GetValueOrDefault}
                    End If
                End If
            End If
        Catch ex As Exception
            ' Only exceptions raised here are announced through ErrorMessage. The worker swallows
            ' its own exceptions and returns Nothing, so those failures reach this method as a
            ' plain not-found.
            RaiseEvent ErrorMessage(ex.Message)

        Finally
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Performs the same listing as CheckFileExistInGuest but returns the single entry itself.
    ''' Every other outcome, including any exception, becomes Nothing with no message, so callers
    ''' cannot tell a missing file from a failed call.
    ''' </summary>
    Public Function getFileInfoFromFileInGuest(ByVal vm As VirtualMachine, ByVal Path As String, ByVal Cred As DeviceCredential) As GuestFileInfo
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gom.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If

                Dim listOfFiles As GuestListFileInfo = guestFileManager.ListFilesInGuest(vm.MoRef, cont, Path, Nothing, Nothing, Nothing)
                If Not IsNothing(listOfFiles) Then
                    If Not IsNothing(listOfFiles.Files) Then
                        If listOfFiles.Files.Count = 1 Then
                            ' Only a listing with exactly one entry yields a result, and that
                            ' entry is the first and only item.
                            Return listOfFiles.Files(0)
                        Else
                            Return Nothing
                        End If
                    Else
                        Return Nothing
                    End If
                Else
                    Return Nothing
                End If
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
        End Try
    End Function

#End Region

#Region "Directory functions"
    ''' <summary>
    ''' Resolves the UUID and delegates to CheckDirectoryExistInGuest, answering the missing-UUID
    ''' and unknown-VM cases at this layer.
    ''' </summary>
    Public Function CheckDirectoryExistInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal FilePath As String) As VMActionResult
        Dim vmItem As VirtualMachine = Nothing
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    Return CheckDirectoryExistInGuest(vmItem, FilePath, Credential)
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
            result.StatusText = "Error in CheckDirectoryExistInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Tests a directory by listing its parent and looking for an entry whose name equals the last
    ''' path segment, rather than by listing the directory itself.
    ''' </summary>
    Public Function CheckDirectoryExistInGuest(ByVal vm As VirtualMachine, ByVal filePath As String, ByVal Cred As DeviceCredential) As VMActionResult
        Dim answer As New VMActionResult
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gom.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If

                ' One trailing backslash is removed so that GetDirectoryName returns the parent.
                ' Without the trim, "C:\Temp\Logs\" would yield "C:\Temp\Logs", the directory
                ' itself. A Nothing filePath throws here, and the Catch returns the exception
                ' text.
                If filePath.EndsWith("\") Then
                    filePath = filePath.Remove(filePath.Length - 1, 1)
                End If
                Dim longDirectoryString = Path.GetDirectoryName(filePath)
                ' For "C:\Temp\Logs", the short name is "Logs" and the parent that is listed below
                ' is "C:\Temp".
                Dim shortDirectoryString As String = New DirectoryInfo(filePath).Name

                ' The maximum result count is Int32.MaxValue so that a large parent directory is
                ' not cut off before the wanted entry. The path is split using System.IO on the
                ' machine running this code, not by the guest.
                Dim listOfFiles As GuestListFileInfo = guestFileManager.ListFilesInGuest(vm.MoRef, cont, System.IO.Path.GetDirectoryName(filePath), Nothing, Int32.MaxValue, Nothing)
                If Not IsNothing(listOfFiles) Then
                    If Not IsNothing(listOfFiles.Files) Then
                        ' search the exact last directory
                        Dim matchingDirectoryListItems As List(Of GuestFileInfo) =
                        listOfFiles.Files.Where(Function(x) x.Path = shortDirectoryString).ToList
                        ' Exactly one entry must carry the short name. Only Path is compared, so
                        ' an entry of any type with that name, including a file, satisfies the
                        ' check.
                        If matchingDirectoryListItems.Count = 1 Then
                            answer.Status = True
                            answer.StatusText = "directory Exist : " & filePath
                        Else
                            answer.Status = False
                            answer.StatusText = "directory not found"
                        End If
                    Else
                        answer.Status = False
                        answer.StatusText = "directory not found"
                    End If
                Else
                    answer.Status = False
                    answer.StatusText = "directory not found"
                End If
            Else
                answer.Status = False
                answer.StatusText = "Could Not access Virtual Machine"
            End If
            Return answer
        Catch ex As Exception
            answer.Status = False
            ' Exceptions, including a failed parent listing, become Status False with the raw
            ' message. The create and delete workers read that status as "not present".
            answer.StatusText = ex.Message
            Return answer
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resolves the UUID and delegates to CreateDirectoryInGuest, passing CreateParentDirectories
    ''' through unchanged.
    ''' </summary>
    Public Function CreateDirectoryInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal DirectoryPath As String, ByVal CreateParentDirectories As Boolean) As VMActionResult
        Dim vmItem As VirtualMachine = Nothing
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    Return CreateDirectoryInGuest(vmItem, DirectoryPath, CreateParentDirectories, Credential)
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
            result.StatusText = "Error in CreateDirectoryInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks the guest to create the directory, then confirms it with a separate existence check.
    ''' Success is judged by that check, not by the create call.
    ''' </summary>
    Public Function CreateDirectoryInGuest(ByVal vm As VirtualMachine, ByVal DirectoryPath As String, ByVal CreateDirectoryParents As Boolean, ByVal Cred As DeviceCredential) As VMActionResult
        Dim answer As New VMActionResult
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gom.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If

                ' If this call throws, for example when the guest refuses the creation, control
                ' goes straight to the Catch and the verification below never runs.
                guestFileManager.MakeDirectoryInGuest(vm.MoRef, cont, DirectoryPath, CreateDirectoryParents)
                ' The check receives the original Cred, not cont, and builds its own managers and
                ' authentication, so it makes a second round trip to the server.
                Dim response As VMActionResult = CheckDirectoryExistInGuest(vm, DirectoryPath, Cred)
                If response.Status = True Then
                    answer.Status = True
                    answer.StatusText = "Created directory Succesfully " & DirectoryPath
                Else
                    answer.Status = False
                    ' The check's text is appended, so a missing directory reads as "Could not
                    ' create directory directory not found".
                    answer.StatusText = "Could not create directory " & response.StatusText
                End If
            Else
                answer.Status = False
                answer.StatusText = "Could Not access Virtual Machine"
            End If

            Return answer
        Catch ex As Exception
            answer.Status = False
            answer.StatusText = ex.Message
            Return answer
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Resolves the UUID and delegates to DeleteDirectoryInGuest, passing DeleteRecursive through
    ''' unchanged.
    ''' </summary>
    Public Function DeleteDirectoryInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal DirectoryPath As String, ByVal DeleteRecursive As Boolean) As VMActionResult
        Dim vmItem As VirtualMachine = Nothing
        Dim result As New VMActionResult
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    Return DeleteDirectoryInGuest(vmItem, DirectoryPath, DeleteRecursive, Credential)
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
            result.StatusText = "Error in DeleteDirectoryInGuestByInstanceUUID " & ex.Message
            Return result
        Finally
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks the guest to delete the directory, then uses the existence check in reverse: the delete
    ''' counts as successful when the directory can no longer be found.
    ''' </summary>
    Public Function DeleteDirectoryInGuest(ByVal vm As VirtualMachine, ByVal DirectoryPath As String, ByVal Recursive As Boolean, ByVal Cred As DeviceCredential) As VMActionResult
        Dim answer As New VMActionResult
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gom.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If

                ' Recursive is passed straight to the guest call. An exception thrown here skips
                ' the verification and returns the raw message.
                guestFileManager.DeleteDirectoryInGuest(vm.MoRef, cont, DirectoryPath, Recursive)
                Dim response As VMActionResult = CheckDirectoryExistInGuest(vm, DirectoryPath, Cred)
                ' Any False from the check counts as a successful delete, including a False caused
                ' by an exception inside the check, such as a failed listing of the parent.
                If response.Status = True Then
                    answer.Status = False
                    answer.StatusText = "Could not delete directory " & response.StatusText
                Else
                    answer.Status = True
                    answer.StatusText = "Deleted directory Succesfully " & DirectoryPath
                End If
            Else
                answer.Status = False
                answer.StatusText = "Could Not access Virtual Machine"
            End If

            Return answer
        Catch ex As Exception
            answer.Status = False
            answer.StatusText = ex.Message
            Return answer
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
        End Try
    End Function

    ''' <summary>
    ''' we #only give back files in a list, and not directories#
    ''' </summary>
    Public Function getFileListInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal FilePath As String) As List(Of String)
        ' Returns the file paths from getFileListInGuest for the VM behind the UUID. An empty
        ' UUID, an unknown VM or an exception all give an empty list, with no status or event to
        ' tell them apart.
        Dim vmItem As VirtualMachine = Nothing
        Dim fileList As New List(Of String)
        Try
            If Not String.IsNullOrEmpty(InstanceUUID) Then
                vmItem = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(vmItem) Then
                    Return getFileListInGuest(vmItem, FilePath, Credential)
                Else
                    Return fileList
                End If
            Else
                Return fileList
            End If
        Catch ex As Exception
            Return fileList
        Finally
            If Not IsNothing(vmItem) Then
                vmItem = Nothing
            End If
            ' Visual Basic evaluates the Return expression before Finally runs, so clearing
            ' fileList here does not change the list the caller receives.
            If Not IsNothing(fileList) Then
                fileList = Nothing
            End If

        End Try
    End Function

    ''' <summary>
    ''' we #only give back files in a list, and not directories#
    ''' </summary>
    Public Function getFileListInGuest(ByVal vm As VirtualMachine, ByVal Path As String, ByVal Cred As DeviceCredential) As List(Of String)
        ' Lists one guest directory and returns full paths of its file entries. Only fileList
        ' leaves the method; the status written to answer stays local.
        Dim answer As New VMActionResult
        Dim gom As GuestOperationsManager = Nothing
        Dim cont As New NamePasswordAuthentication
        Dim fileList As New List(Of String)
        Try
            If Not IsNothing(vm) Then
                ' create guestopsmanager managers
                gom = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                gom.UpdateViewData()

                Dim guestFileManager As New GuestFileManager(vm.Client, gom.FileManager)
                guestFileManager.UpdateViewData()

                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        cont.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        cont.Username = Cred.Username
                    End If
                    cont.Password = Cred.Password
                End If
                ' A single listing call is made, so only entries directly in Path are seen and
                ' nothing descends into subdirectories.
                Dim listOfFiles As GuestListFileInfo = guestFileManager.ListFilesInGuest(vm.MoRef, cont, Path, Nothing, Nothing, Nothing)
                If Not IsNothing(listOfFiles) Then
                    If Not IsNothing(listOfFiles.Files) Then
                        If listOfFiles.Files.Count > 0 Then
                            For Each l As GuestFileInfo In listOfFiles.Files
                                ' Each entry's Type text is compared with the name of
                                ' GuestFileType.file, so entries of any other type, such as
                                ' directories, are skipped. For example, Path "C:\Temp" with
                                ' "a.txt" (a file) and "sub" (a directory) gives only
                                ' "C:\Temp\a.txt". A trailing backslash on Path is kept, which
                                ' doubles the separator.
                                If l.Type = GuestFileType.file.ToString = True Then
                                    ' always only take files, not folders
                                    fileList.Add(Path & "\" & l.Path)
                                End If
                            Next
                        Else
                            ' An empty listing returns the still-empty list, the same result a
                            ' failed call produces.
                            answer.Status = False
                            answer.StatusText = "file not found"
                            Return fileList
                        End If
                    Else
                        answer.Status = False
                        answer.StatusText = "file not found"
                        Return fileList
                    End If
                Else
                    answer.Status = False
                    answer.StatusText = "file not found"
                    Return fileList
                End If
            Else
                answer.Status = False
                answer.StatusText = "Could Not access Virtual Machine"
                Return fileList
            End If
            Return fileList
        Catch ex As Exception
            answer.Status = False
            answer.StatusText = ex.Message
            Return fileList
        Finally
            If Not IsNothing(gom) Then
                gom = Nothing
            End If
            If Not IsNothing(cont) Then
                cont = Nothing
            End If
            ' As in the wrapper, the return value has already been captured, so clearing the local
            ' here leaves the caller's list intact.
            If Not IsNothing(fileList) Then
                fileList = Nothing
            End If
        End Try
    End Function
#End Region
End Class
