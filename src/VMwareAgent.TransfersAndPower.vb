' Moves files between this machine and a virtual machine's guest OS through vSphere guest
' operations, reports datastore capacity, and changes a VM's power state. Public entry points that
' take an InstanceUUID or MoRef look the VM up with getVMByInstanceUUID or getVMByMoRef and hand
' it to a private or public worker that takes a VirtualMachine. File workers build a
' GuestOperationsManager and GuestFileManager from the shared vmClient session and turn a
' DeviceCredential into guest name/password authentication. They then ask the server for a
' per-file transfer URL and move the bytes with a plain HTTP PUT or GET, checked by
' CheckRemoteserverCertificate. Failures are caught and returned as a VMActionResult with Status
' False and a message, or as False or Nothing for the power and datastore calls, rather than as
' exceptions.
Imports System.Net
Imports VMware.Vim
Imports System.Text
Imports System.IO
Imports System.IO.File
Imports PelbeVel

Partial Public Class VMwareAgent

    ''' <summary>
    ''' Looks the VM up by its instance UUID and delegates to DeleteFileInGuest. An empty or null
    ''' UUID, a VM that cannot be found, or an exception during lookup each come back as a Status
    ''' False result whose text says which case occurred.
    ''' </summary>
    Public Function DeleteFileInGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Credential As DeviceCredential, ByVal FilePath As String) As VMActionResult
        Dim tmpVM As VirtualMachine
        Dim agentResult As New VMActionResult
        Try
            If (Not String.IsNullOrEmpty(InstanceUUID)) Then
                tmpVM = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(tmpVM) Then
                    Return DeleteFileInGuest(tmpVM, FilePath, Credential)
                Else
                    agentResult.Status = False
                    agentResult.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return agentResult
                End If
            Else
                agentResult.Status = False
                agentResult.StatusText = "Missing InstanceUUID"
                Return agentResult
            End If
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = "Error in DeleteFileInGuestByInstanceUUID " & ex.Message
            Return agentResult
        Finally
            ' Clearing the local only drops this method's reference, because the value to return
            ' has already been chosen by the Return that ran before Finally.
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Deletes one guest file and then checks that it is gone, so success comes from the follow-up
    ''' existence check and not from the delete call alone. vm must be non-null. Cred may be
    ''' Nothing, in which case the authentication object is sent with no name or password set.
    ''' </summary>
    Public Function DeleteFileInGuest(ByVal vm As VirtualMachine, ByVal FilePath As String, ByVal Cred As DeviceCredential) As VMActionResult
        Dim agentResult As New VMActionResult
        Dim guestOpMan As GuestOperationsManager
        Dim npa As New NamePasswordAuthentication
        Try
            If (Not IsNothing(vm)) Then
                ' Both managers have their view data loaded before use, because the file manager's
                ' reference is read from the guest operations manager's FileManager property.
                guestOpMan = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                guestOpMan.UpdateViewData()
                Dim fileMan As New GuestFileManager(vm.Client, guestOpMan.FileManager)
                fileMan.UpdateViewData()
                If Not IsNothing(Cred) Then
                    ' A domain is joined in front of the user name with a backslash, so domain
                    ' "LAB" and user "admin" become "LAB\admin". Without a domain the user name is
                    ' used alone.
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        npa.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        npa.Username = Cred.Username
                    End If
                    npa.Password = Cred.Password
                End If
                fileMan.DeleteFileInGuest(vm.MoRef, npa, FilePath)
                ' A Status True from CheckFileExistInGuest is read as the file still existing.
                ' That makes the delete count as failed, and the check's text is carried into the
                ' message.
                Dim CheckStatus = CheckFileExistInGuest(vm, FilePath, Cred)
                If CheckStatus.Status Then
                    agentResult.Status = False
                    agentResult.StatusText = "Could not delete file " & CheckStatus.StatusText
                Else
                    agentResult.Status = True
                    agentResult.StatusText = "Deleted file Succesfully " & FilePath
                End If
            Else
                agentResult.Status = False
                agentResult.StatusText = "Could Not access Virtual Machine"
            End If
            Return agentResult
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = ex.Message
            Return agentResult
        Finally
            guestOpMan = Nothing
            npa = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup-and-delegate shape as DeleteFileInGuestByInstanceUUID. Files and PathInGuest are
    ''' passed through unchecked to UploadFilesToGuest.
    ''' </summary>
    Public Function UploadFilesToGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal Files As List(Of String), ByVal PathInGuest As String, ByVal Credential As DeviceCredential) As VMActionResult
        Dim tmpVM As VirtualMachine
        Dim agentResult As New VMActionResult
        Try
            If (Not String.IsNullOrEmpty(InstanceUUID)) Then
                tmpVM = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(tmpVM) Then
                    Return UploadFilesToGuest(tmpVM, Files, PathInGuest, Credential)
                Else
                    agentResult.Status = False
                    agentResult.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return agentResult
                End If
            Else
                agentResult.Status = False
                agentResult.StatusText = "Missing InstanceUUID"
                Return agentResult
            End If
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = "Error in UploadFilesToGuestByInstanceUUID " & ex.Message
            Return agentResult
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Same lookup-and-delegate shape as the upload wrapper. DownloadFiles and DownloadPath go
    ''' unchanged to DownloadFilesFromGuest.
    ''' </summary>
    Public Function DownloadFilesFromGuestByInstanceUUID(ByVal InstanceUUID As String, ByVal DownloadFiles As List(Of String), ByVal DownloadPath As String, ByVal Credential As DeviceCredential) As VMActionResult
        Dim tmpVM As VirtualMachine
        Dim agentResult As New VMActionResult
        Try
            If (Not String.IsNullOrEmpty(InstanceUUID)) Then
                tmpVM = getVMByInstanceUUID(InstanceUUID)
                If Not IsNothing(tmpVM) Then
                    Return DownloadFilesFromGuest(tmpVM, DownloadFiles, DownloadPath, Credential)
                Else
                    agentResult.Status = False
                    agentResult.StatusText = "Could not find Virtual Machine by InstanceUUID " & InstanceUUID
                    Return agentResult
                End If
            Else
                agentResult.Status = False
                agentResult.StatusText = "Missing InstanceUUID"
                Return agentResult
            End If
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = "Error in DownloadFilesFromGuestByInstanceUUID " & ex.Message
            Return agentResult
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Uploads each local path in Files into the guest folder PathInGuest, one transfer per file,
    ''' and collects one status line per file. The overall Status is True once the loop finishes
    ''' even if individual files failed, so callers must read StatusText for per-file outcomes. An
    ''' exception from the server for any file, such as a rejected credential, stops the remaining
    ''' files and returns only that exception's message. A null Files list also ends in the Catch.
    ''' </summary>
    Public Function UploadFilesToGuest(ByVal vm As VirtualMachine, ByVal Files As List(Of String), ByVal PathInGuest As String, ByVal Cred As DeviceCredential) As VMActionResult

        Dim agentResult As New VMActionResult
        Dim guestOpMan As GuestOperationsManager
        Dim fileMan As GuestFileManager
        Dim npa As New NamePasswordAuthentication
        Try
            If (Not IsNothing(vm)) Then
                guestOpMan = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                guestOpMan.UpdateViewData()
                fileMan = New GuestFileManager(vm.Client, guestOpMan.FileManager)
                fileMan.UpdateViewData()
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        npa.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        npa.Username = Cred.Username
                    End If
                    npa.Password = Cred.Password
                End If
                Dim StatusMessage As New StringBuilder
                For Each File As String In Files
                    ' FileInfo does not require the file to exist. Its timestamps and Exists flag
                    ' are read here to describe the file to the server before any bytes move.
                    Dim fi = New FileInfo(File)
                    Dim guestAttributes As GuestFileAttributes = New GuestFileAttributes()
                    guestAttributes.AccessTime = fi.LastAccessTime
                    guestAttributes.ModificationTime = fi.LastWriteTimeUtc
                    ' The guest path is PathInGuest, a backslash and the local file name, e.g.
                    ' "C:\Temp" and "D:\out\a.log" give "C:\Temp\a.log". The last argument allows
                    ' an existing guest file to be overwritten. A missing local file is announced
                    ' with size 0, and the Exists check in UploadFileToVM then reports it.
                    Dim transferUrl As String = fileMan.InitiateFileTransferToGuest(vm.MoRef, npa, PathInGuest & "\" & Path.GetFileName(File), guestAttributes, If(fi.Exists, fi.Length, 0), True)
                    ' UploadFileToVM returns a result on every path, so each file adds exactly one
                    ' line to the status text.
                    Dim UploadStatus = UploadFileToVM(transferUrl, File)
                    If Not IsNothing(UploadStatus) Then
                        StatusMessage.AppendLine(UploadStatus.StatusText)
                    End If
                Next
                agentResult.StatusText = StatusMessage.ToString
                agentResult.Status = True
                Return agentResult
            Else
                agentResult.Status = False
                agentResult.StatusText = "Could Not access Virtual Machine"
                Return agentResult
            End If
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = ex.Message
            Return agentResult
        Finally
            guestOpMan = Nothing
            fileMan = Nothing
            npa = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Sends one local file to a guest transfer URL with an HTTP PUT, streaming it in 4096-byte
    ''' chunks. Because write buffering is off, ContentLength has to be set before the request
    ''' stream is opened, and it must match the bytes written. The timeout is in milliseconds, so
    ''' 1000000 is about 16.7 minutes. A missing local file gives Status False without any request
    ''' being made.
    ''' </summary>
    Private Function UploadFileToVM(ByVal UploadURL As String, ByVal UploadFile As String) As VMActionResult
        Dim agentResult As New VMActionResult()
        Try
            If Exists(UploadFile) Then
                Dim Fi As New FileInfo(UploadFile)
                Dim req As HttpWebRequest = WebRequest.Create(New Uri(UploadURL))
                req.Timeout = 1000000
                req.Method = WebRequestMethods.Http.Put
                req.ContentLength = Fi.Length
                req.AllowWriteStreamBuffering = False
                ' The certificate check is attached to this request only, so other HTTP traffic in
                ' the process is unaffected.
                req.ServerCertificateValidationCallback = AddressOf Me.CheckRemoteserverCertificate
                Using srcStream As FileStream = OpenRead(UploadFile)
                    Using reqStream = req.GetRequestStream()
                        Dim buffer_size As Integer = 4096
                        Dim chunk(buffer_size - 1) As Byte
                        Dim bytesRead As Integer = 0
                        bytesRead = srcStream.Read(chunk, 0, buffer_size)
                        Do While bytesRead > 0
                            reqStream.Write(chunk, 0, bytesRead)
                            bytesRead = srcStream.Read(chunk, 0, buffer_size)
                        Loop
                    End Using
                End Using
                ' Fetching the response completes the PUT. An HTTP error status from the server
                ' surfaces here as a WebException, which the Catch reports as a failed upload.
                req.GetResponse.Close()
                agentResult.Status = True
                agentResult.StatusText = "File " & UploadFile & " successfully uploaded"
            Else
                agentResult.Status = False
                agentResult.StatusText = "File " & UploadFile & " does not exist"
            End If
            Return agentResult
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = "Failed to Upload File " & ex.Message
            Return agentResult
        End Try

    End Function

    ''' <summary>
    ''' Downloads each guest path in Files into the local folder Path, using one transfer URL per
    ''' file. Each file is saved under its file name only, so guest files "C:\a\log.txt" and
    ''' "C:\b\log.txt" both land on the same local name and the later one replaces the earlier. As
    ''' with uploads, Status is True after the loop and per-file outcomes are only in StatusText.
    ''' </summary>
    Public Function DownloadFilesFromGuest(ByVal vm As VirtualMachine, ByVal Files As List(Of String), ByVal Path As String, ByVal Cred As DeviceCredential) As VMActionResult

        Dim agentResult As New VMActionResult
        Dim guestOpMan As GuestOperationsManager
        Dim fileMan As GuestFileManager
        Dim npa As New NamePasswordAuthentication
        Try
            If (Not IsNothing(vm)) Then
                guestOpMan = New GuestOperationsManager(vmClient, vmClient.ServiceContent.GuestOperationsManager)
                guestOpMan.UpdateViewData()
                fileMan = New GuestFileManager(vm.Client, guestOpMan.FileManager)
                fileMan.UpdateViewData()
                If Not IsNothing(Cred) Then
                    If Not String.IsNullOrEmpty(Cred.Domain) Then
                        npa.Username = Cred.Domain & "\" & Cred.Username
                    Else
                        npa.Username = Cred.Username
                    End If
                    npa.Password = Cred.Password
                End If
                Dim StatusMessage As New StringBuilder
                For Each File As String In Files
                    ' The returned transfer information carries the URL from which the guest
                    ' file's bytes are fetched over HTTP.
                    Dim fileTransfer = fileMan.InitiateFileTransferFromGuest(vm.MoRef, npa, File)
                    Dim DownloadStatus = DownloadFileFromVM(fileTransfer.Url, File, Path, True)
                    If Not IsNothing(DownloadStatus) Then
                        StatusMessage.AppendLine(DownloadStatus.StatusText)
                    End If
                Next
                agentResult.StatusText = StatusMessage.ToString
                agentResult.Status = True
                Return agentResult
            Else
                agentResult.Status = False
                agentResult.StatusText = "Could Not access Virtual Machine"
                Return agentResult
            End If
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = ex.Message
            Return agentResult
        Finally
            guestOpMan = Nothing
            fileMan = Nothing
            npa = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Fetches one guest file with an HTTP GET and writes it to DownloadPath plus the guest file's
    ''' name, so "C:\in" and guest file "C:\logs\a.txt" give "C:\in\a.txt". FileMode.Create
    ''' truncates an existing local file of that name as soon as it is opened, before the response
    ''' is read. When DownloadPath is not an existing folder, nothing is requested and Status is
    ''' False.
    ''' </summary>
    Private Function DownloadFileFromVM(ByVal DownloadURL As String, ByVal DownloadFile As String, ByVal DownloadPath As String, Optional ByVal Overwrite As Boolean = True) As VMActionResult
        Dim agentResult As New VMActionResult()
        Dim st As WebResponse
        Dim req As HttpWebRequest
        Try
            If Directory.Exists(DownloadPath) Then
                req = WebRequest.Create(New Uri(DownloadURL))
                req.Timeout = 1000000
                req.Method = WebRequestMethods.Http.Get
                req.AllowWriteStreamBuffering = False
                req.ServerCertificateValidationCallback = AddressOf Me.CheckRemoteserverCertificate
                Using dlStream = File.Open(DownloadPath & "\" & Path.GetFileName(DownloadFile), FileMode.Create, FileAccess.Write, FileShare.Write)
                    st = req.GetResponse
                    ' Data is copied unless the response reports a length of zero. A length that
                    ' is not reported (-1), as with chunked transfer, is read to the end.
                    If st.ContentLength <> 0 Then
                        Using reqStream = req.GetResponse.GetResponseStream()
                            Dim buffer_size As Integer = 4096
                            Dim chunk(buffer_size - 1) As Byte
                            Dim bytesRead As Integer = 0
                            bytesRead = reqStream.Read(chunk, 0, buffer_size)
                            Do While bytesRead > 0
                                dlStream.Write(chunk, 0, bytesRead)
                                bytesRead = reqStream.Read(chunk, 0, buffer_size)
                            Loop
                        End Using
                    End If
                    ' Closing the first response releases its connection. The Using block around
                    ' the file stream then flushes and closes the local file.
                    st.Close()
                End Using
                agentResult.Status = True
                agentResult.StatusText = "File " & DownloadFile & " successfully downloaded"
            Else
                agentResult.Status = False
                agentResult.StatusText = "File " & DownloadFile & " does not exist"
            End If
            Return agentResult
        Catch ex As Exception
            agentResult.Status = False
            agentResult.StatusText = "Failed to Download File " & ex.Message
            Return agentResult
        Finally
            req = Nothing
            st = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Serves as the TLS certificate check for the transfer requests. A server certificate is
    ''' accepted only when the platform reports no SSL policy errors, such as a name mismatch or an
    ''' untrusted chain. If the comparison ever threw, the empty Catch would let the function end
    ''' and return the Boolean default, False.
    ''' </summary>
    Private Function CheckRemoteserverCertificate(ByVal sender As Object, ByVal certificate As System.Security.Cryptography.X509Certificates.X509Certificate, ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal policyErrors As System.Net.Security.SslPolicyErrors) As Boolean
        Try
            Return policyErrors = System.Net.Security.SslPolicyErrors.None
        Catch ex As Exception

        End Try
    End Function

    ''' <summary>
    ''' Lists every datastore the session can see and maps each one to a vmDatastore holding its
    ''' name, identifier, capacity figures, type, URL and accessibility. It returns an empty list
    ''' when none are found and Nothing on any error.
    ''' </summary>
    Public Function getDataStores() As List(Of vmDatastore)
        Dim DataStores As New List(Of EntityViewBase)
        Dim retList As New List(Of vmDatastore)
        Try
            DataStores = vmClient.FindEntityViews(GetType(Datastore), Nothing, Nothing, Nothing)
            If Not IsNothing(DataStores) Then
                For Each dsView As Datastore In DataStores
                    ' Asks the server to refresh the datastore's free-space and capacity figures
                    ' before the summary is read, so the values reflect current usage.
                    dsView.RefreshDatastore()
                    Dim tmp As New vmDatastore
                    tmp.Name = dsView.Name
                    tmp.vmID = dsView.Summary.Datastore.Value
                    tmp.FreeStorage = dsView.Summary.FreeSpace
                    tmp.TotalStorage = dsView.Summary.Capacity
                    ' Used space is derived rather than read, so a capacity of 500 GB with 120 GB
                    ' free gives 380 GB used.
                    tmp.UsedStorage = tmp.TotalStorage - tmp.FreeStorage
                    tmp.DatastoreType = dsView.Summary.Type
                    tmp.DatastoreURL = dsView.Summary.Url
                    tmp.Accessable = dsView.Summary.Accessible
                    retList.Add(tmp)
                Next
            End If
            Return retList
        Catch ex As Exception
            Return Nothing
        Finally
            ' Finally runs after the Return value has been taken, so clearing these locals does
            ' not affect the list handed to the caller.
            If Not IsNothing(DataStores) Then
                DataStores.Clear()
            End If
            DataStores = Nothing
            retList = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reports free, total and used storage for one datastore, plus how long the server lookup
    ''' took. Only the first matching datastore is used. When the lookup gives Nothing, the result
    ''' has Loss 100 and only the response time. An empty result list or an exception gives Nothing.
    ''' </summary>
    Public Function getDatastoreData(ByVal DataStore As String) As StorageData
        Dim DataStores As List(Of EntityViewBase)
        Dim vmFilter As New Specialized.NameValueCollection
        Try
            Dim sw = Stopwatch.StartNew()
            ' The filter value is matched as a regular expression, so the name is escaped and
            ' anchored to match exactly. This way "ds1" does not also match "ds10", and dots or
            ' brackets in the name are taken literally. Summary.Datastore is the same value
            ' getDataStores stores as vmID.
            vmFilter.Add("Summary.Datastore", "^" & Regex.Escape(DataStore) & "$")
            DataStores = vmClient.FindEntityViews(GetType(Datastore), Nothing, vmFilter, Nothing)
            ' Only the server lookup is timed. The refresh and mapping below are not included in
            ' the reported response time.
            sw.Stop()
            If Not IsNothing(DataStores) Then
                For Each dsView As Datastore In DataStores
                    dsView.RefreshDatastore()
                    Dim tmp As New StorageData
                    tmp.freestorage = dsView.Summary.FreeSpace
                    tmp.totalstorage = dsView.Summary.Capacity
                    ' Same derivation as in getDataStores, so a capacity of 200 with 50 free gives
                    ' 150 used.
                    tmp.usedstorage = tmp.totalstorage - tmp.freestorage
                    tmp.Loss = 0
                    tmp.response = sw.ElapsedMilliseconds
                    Return tmp
                Next
            Else
                Return New StorageData With {.response = sw.ElapsedMilliseconds, .Loss = 100}
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
            DataStores = Nothing
            vmFilter = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns False when no VM has this MoRef or the lookup throws. Otherwise it returns whatever
    ''' StartVM reports.
    ''' </summary>
    Public Function PowerOnGuestByMoref(ByVal vmId As String, Optional ByVal HostId As String = "") As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByMoRef(vmId)
            If Not IsNothing(tmpVM) Then
                Return StartVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    Public Function PowerOnGuestByInstanceUUID(ByVal InstanceUUID As String, Optional ByVal HostId As String = "") As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpVM) Then
                Return StartVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' True means only that the power-on call raised no exception. With an empty HostId, which is
    ''' what both callers pass, the VM is powered on against the host its runtime information
    ''' currently names.
    ''' </summary>
    Private Function StartVM(ByVal vm As VirtualMachine, Optional ByVal HostId As String = "") As Boolean
        Try
            If String.IsNullOrEmpty(HostId) Then
                vm.PowerOnVM(vm.Runtime.Host)
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' A hard power-off by MoRef. Unlike ShutdownGuestByMoref, it does not ask the guest OS to shut
    ''' down first.
    ''' </summary>
    Public Function PowerOffGuest(ByVal vmid As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByMoRef(vmid)
            If Not IsNothing(tmpVM) Then
                Return PowerOffVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    Public Function PowerOffGuestByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpVM) Then
                Return PowerOffVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' PowerOffVM cuts power to the VM directly, whereas ShutDownVM asks the guest OS to shut down
    ''' and RestartVM asks it to reboot. True only reflects that no exception was raised.
    ''' </summary>
    Private Function PowerOffVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.PowerOffVM()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A graceful shutdown by instance UUID. A missing VM or any error gives False.
    ''' </summary>
    Public Function ShutdownGuestByInstannceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpVM) Then
                Return ShutDownVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function
    Public Function ShutdownGuestByMoref(ByVal vmid As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByMoRef(vmid)
            If Not IsNothing(tmpVM) Then
                Return ShutDownVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function


    ''' <summary>
    ''' ShutdownGuest is a request to the guest operating system and depends on VMware Tools running
    ''' inside it. True means the request raised no exception, not that the guest has already
    ''' stopped.
    ''' </summary>
    Private Function ShutDownVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.ShutdownGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks the VM up by instance UUID and suspends it through SuspendVM. A missing VM or any
    ''' error gives False.
    ''' </summary>
    Public Function SuspendGuestByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpVM) Then
                Return SuspendVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Looks the VM up by MoRef and asks its guest OS to enter standby through StandbyVM.
    ''' </summary>
    Public Function StandbyGuest(ByVal vmId As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByMoRef(vmId)
            If Not IsNothing(tmpVM) Then
                Return StandbyVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' StandbyGuest asks the guest OS to enter standby, while SuspendVM suspends the VM itself and
    ''' keeps its memory state. Both report True only when the call raises no exception.
    ''' </summary>
    Private Function StandbyVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.StandbyGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Function SuspendVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.SuspendVM()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Looks the VM up by MoRef and asks its guest OS to reboot through RestartVM. A missing VM
    ''' gives False.
    ''' </summary>
    Public Function RestartGuest(ByVal vmId As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByMoRef(vmId)
            If Not IsNothing(tmpVM) Then
                Return RestartVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    Public Function RestartGuestByInstanceUUID(ByVal InstanceUUID As String) As Boolean
        Dim tmpVM As VirtualMachine
        Try
            tmpVM = getVMByInstanceUUID(InstanceUUID)
            If Not IsNothing(tmpVM) Then
                Return RestartVM(tmpVM)
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
            tmpVM = Nothing
        End Try
    End Function

    ''' <summary>
    ''' RebootGuest asks the guest OS to restart rather than resetting the VM's power. As with the
    ''' other wrappers, True reflects only that no exception was raised.
    ''' </summary>
    Private Function RestartVM(ByVal vm As VirtualMachine) As Boolean
        Try
            vm.RebootGuest()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Class
