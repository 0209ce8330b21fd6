Imports System.IO
Imports FGGeneral
Imports Xunit

''' <summary>
''' Each test creates its own StandIn in a Using block, so it is disposed when the test ends; every
''' guest job is reached through s.Agent and targets a VM by instance UUID plus a credential.
''' </summary>
Public Class GuestTests
    ''' <summary>
    ''' Shared credential for most calls; tests that need a login without a domain, a wrong password
    ''' or another VM's account build their own DeviceCredential.
    ''' </summary>
    Private Shared ReadOnly Cred As DeviceCredential = StandIn.GuestCredential

    <Fact>
    Public Sub Windows_service_start_and_stop_launch_net_exe_in_the_guest()
        Using s As New StandIn()
            ' A started service is checked through the command it launches: StatusText echoes the
            ' full net.exe command line.
            Dim started = s.Agent.StartWindowsServiceInGuestByInstanceUUID(StandIn.Web01, Cred, "Spooler")
            Assert.True(started.Status)
            Assert.Equal("Sub to run : C:\windows\system32\net.exe start Spooler", started.StatusText)
            Assert.True(s.Agent.StopWindowsServiceInGuestByInstanceUUID(StandIn.Web01, Cred, "Spooler").Status)
            ' The guest's process list afterwards proves both start and stop ran: filtered to
            ' net.exe, it must hold exactly the start line and then the stop line, in that order.
            Dim netCommands = s.Agent.getAllRunningProcessesInGuestByInstanceUUID(StandIn.Web01, Cred).Where(Function(p) p.ProcessName = "net.exe")
            Assert.Equal({"C:\windows\system32\net.exe start Spooler", "C:\windows\system32\net.exe stop Spooler"}, netCommands.Select(Function(p) p.CmdLine))
            ' The launched process is expected to carry a domain-qualified owner in the form
            ' Domain\User.
            Assert.Equal("LAB\svc-monitor", netCommands.First().Owner)
        End Using
    End Sub

    <Fact>
    Public Sub RunProcess_launches_a_present_program_and_refuses_a_missing_one()
        Using s As New StandIn()
            ' The program path and the arguments are joined by one space in the echoed StatusText;
            ' the last argument is passed empty here.
            Dim run = s.Agent.RunProcessInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Windows\System32\taskkill.exe", "/IM notepad.exe", "")
            Assert.True(run.Status)
            Assert.Equal("Sub to run : C:\Windows\System32\taskkill.exe /IM notepad.exe", run.StatusText)
            ' A program path that does not exist in the guest fails with Status False and "File
            ' not found", and nothing is launched.
            Dim missing = s.Agent.RunProcessInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Tools\missing.exe", "", "")
            Assert.False(missing.Status)
            Assert.Equal("File not found", missing.StatusText)
            ' A process is stopped by running taskkill with a /PID argument, so it shows up in the
            ' process list like any launched program.
            Assert.True(s.Agent.StopRunningProcessInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Windows\System32\taskkill.exe", "/PID 3120", "").Status)
            Dim processes = s.Agent.getAllRunningProcessesInGuestByInstanceUUID(StandIn.Web01, Cred)
            ' Exactly two taskkill entries are expected, the /IM run and the /PID run; the missing
            ' program added none.
            Assert.Equal(2, processes.Where(Function(p) p.ProcessName = "taskkill.exe").Count())
            Assert.Contains(processes, Function(p) p.CmdLine = "C:\Windows\System32\taskkill.exe /PID 3120")
        End Using
    End Sub

    <Fact>
    Public Sub Process_checks_match_whole_names_and_process_IDs()
        Using s As New StandIn()
            Dim processes = s.Agent.getAllRunningProcessesInGuestByInstanceUUID(StandIn.Web01, Cred)
            ' Names come back in guest order and duplicates are kept, so both notepad.exe
            ' processes appear.
            Assert.Equal({"System", "svchost.exe", "w3wp.exe", "notepad.exe", "notepad.exe"}, processes.Select(Function(p) p.ProcessName))
            ' A process without a command line reports an empty string, not Nothing.
            Assert.Equal("", processes(0).CmdLine)
            Dim found = s.Agent.checkIfExistRunningProcessInGuestByInstanceUUID(StandIn.Web01, Cred, "notepad.exe")
            Assert.True(found.Status)
            ' DataString holds the PID of every matching process as a string, one entry per match.
            Assert.Equal({"3120", "3388"}, found.DataString)
            ' Matching is on the whole process name: "notepad" without its extension finds
            ' nothing, even though two notepad.exe processes run.
            Dim partName = s.Agent.checkIfExistRunningProcessInGuestByInstanceUUID(StandIn.Web01, Cred, "notepad")
            Assert.False(partName.Status)
            Assert.Equal("No Process found with the name : notepad", partName.StatusText)
            ' On no match DataString is an empty collection rather than Nothing.
            Assert.Empty(partName.DataString)
            ' The PID check reports through StatusText; 2204 exists while the neighbouring 2205
            ' does not, so the ID must match exactly.
            Assert.Equal("ProcessID Exist : 2204", s.Agent.CheckIfExistRunningProcessIDInGuestByInstanceUUID(StandIn.Web01, Cred, 2204).StatusText)
            Assert.Equal("Could Not Find ProcessID : 2205", s.Agent.CheckIfExistRunningProcessIDInGuestByInstanceUUID(StandIn.Web01, Cred, 2205).StatusText)
        End Using
    End Sub

    <Fact>
    Public Sub Files_are_checked_described_listed_and_deleted()
        Using s As New StandIn()
            Assert.True(s.Agent.CheckFileExistInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\app.log").Status)
            ' A credential with no Domain still authenticates, so the domain part is optional for
            ' guest logins.
            Dim withoutDomain As New DeviceCredential With {.Username = "svc-monitor", .Password = "Guest#2026"}
            Assert.Equal("File Exist : C:\Data\readme.txt", s.Agent.CheckFileExistInGuestByInstanceUUID(StandIn.Web01, withoutDomain, "C:\Data\readme.txt").StatusText)
            Assert.Equal("File C:\Data\Logs\old.log was not found.", s.Agent.CheckFileExistInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\old.log").StatusText)
            Dim info = s.Agent.getFileInfoFromFileInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\app.log")
            Assert.Equal("C:\Data\Logs\app.log", info.FullPath)
            Assert.Equal(CLng("2026-12-14 09:00:01 INFO started".Length), info.Size)
            ' Only a recent modification time is required, within the last five minutes, not a
            ' fixed value.
            Assert.InRange(info.ModificationTime, DateTime.Now.AddMinutes(-5), DateTime.Now)
            ' An unknown file yields Nothing instead of an info object with empty fields.
            Assert.Null(s.Agent.getFileInfoFromFileInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\old.log"))
            ' Listing C:\Data returns readme.txt but neither the Logs folder nor the files inside
            ' it, so listing is files-only and not recursive.
            Assert.Equal({"C:\Data\readme.txt"}, s.Agent.getFileListInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data"))
            Assert.True(s.Agent.DeleteFileInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\app.log").Status)
            Assert.Equal({"C:\Data\Logs\error.log"}, s.Agent.getFileListInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs"))
            ' Deleting the same file a second time fails with the not-found text instead of
            ' reporting success again.
            Assert.Equal("File C:\Data\Logs\app.log was not found.", s.Agent.DeleteFileInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\app.log").StatusText)
        End Using
    End Sub

    <Fact>
    Public Sub Folders_are_checked_created_and_deleted()
        Using s As New StandIn()
            Assert.True(s.Agent.CheckDirectoryExistInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs").Status)
            ' A trailing backslash does not change the directory check.
            Assert.True(s.Agent.CheckDirectoryExistInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Logs\").Status)
            Assert.Equal("directory not found", s.Agent.CheckDirectoryExistInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Data\Reports").StatusText)
            ' Without the create-parents flag, a path whose parent C:\Reports\2026 is missing
            ' fails, and the message names the full requested path.
            Assert.Equal("The parent folder of C:\Reports\2026\12 was not found.", s.Agent.CreateDirectoryInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Reports\2026\12", False).StatusText)
            Assert.Equal("Created directory Succesfully C:\Reports\2026\12", s.Agent.CreateDirectoryInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Reports\2026\12", True).StatusText)
            ' Once the first call with the flag has created C:\Reports\2026, a sibling folder can
            ' be created without it.
            Assert.True(s.Agent.CreateDirectoryInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Reports\2026\11", False).Status)
            ' Deleting a non-empty folder without the recursive flag is refused; with it, the
            ' whole tree under C:\Reports is removed.
            Assert.Equal("The directory C:\Reports is not empty.", s.Agent.DeleteDirectoryInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Reports", False).StatusText)
            Assert.Equal("Deleted directory Succesfully C:\Reports", s.Agent.DeleteDirectoryInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Reports", True).StatusText)
            Assert.False(s.Agent.CheckDirectoryExistInGuestByInstanceUUID(StandIn.Web01, Cred, "C:\Reports").Status)
        End Using
    End Sub

    <Fact>
    Public Sub Files_go_up_to_the_guest_and_come_back_intact()
        Using s As New StandIn()
            ' A unique folder under the local temp path keeps runs apart; its "down" subfolder
            ' receives the downloads.
            Dim local = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(local, "down"))
            ' 10000 bytes cycling through 0 to 250 make a binary payload with many byte values;
            ' index 251 wraps back to 0.
            Dim bytes = Enumerable.Range(0, 10000).Select(Function(i) CByte(i Mod 251)).ToArray()
            File.WriteAllBytes(Path.Combine(local, "a.bin"), bytes)
            File.WriteAllText(Path.Combine(local, "b.txt"), "second file")
            ' Upload takes a list of local paths and one guest folder; each file keeps its name
            ' there, which is why C:\Temp\a.bin and C:\Temp\b.txt can be downloaded next.
            Dim upload = s.Agent.UploadFilesToGuestByInstanceUUID(StandIn.Web01, New List(Of String) From {Path.Combine(local, "a.bin"), Path.Combine(local, "b.txt")}, "C:\Temp", Cred)
            Assert.True(upload.Status)
            ' StatusText gathers a line per uploaded file, so only the b.txt line is checked with
            ' Contains.
            Assert.Contains("File " & Path.Combine(local, "b.txt") & " successfully uploaded", upload.StatusText)
            Dim guestFiles As New List(Of String) From {"C:\Temp\a.bin", "C:\Temp\b.txt"}
            Assert.True(s.Agent.DownloadFilesFromGuestByInstanceUUID(StandIn.Web01, guestFiles, Path.Combine(local, "down"), Cred).Status)
            ' The binary file must come back byte for byte.
            Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(local, "down", "a.bin")))
            Assert.Equal("second file", File.ReadAllText(Path.Combine(local, "down", "b.txt")))
            ' Downloading into a local folder that does not exist still reports Status True; the
            ' failure shows only as one "does not exist" line per guest file in StatusText.
            Dim noFolder = s.Agent.DownloadFilesFromGuestByInstanceUUID(StandIn.Web01, guestFiles, Path.Combine(local, "missing"), Cred)
            Assert.True(noFolder.Status)
            Assert.Equal({"File C:\Temp\a.bin does not exist", "File C:\Temp\b.txt does not exist"}, noFolder.StatusText.Split({Environment.NewLine}, StringSplitOptions.RemoveEmptyEntries))
            Directory.Delete(local, True)
        End Using
    End Sub

    <Fact>
    Public Sub Guest_jobs_refuse_an_empty_or_unknown_UUID_a_wrong_password_and_a_VM_that_is_off()
        Using s As New StandIn()
            ' An empty UUID is refused before any VM lookup, and the wording differs by job, as
            ' the next line shows.
            Assert.Equal("Missing InstanceUUID", s.Agent.CheckFileExistInGuestByInstanceUUID("", Cred, "C:\Data\readme.txt").StatusText)
            Assert.Equal("No InstanceUUID Applied, could not contact VM", s.Agent.StopWindowsServiceInGuestByInstanceUUID("", Cred, "Spooler").StatusText)
            ' The process listing returns Nothing for an empty UUID but an empty list for an
            ' unknown one, so callers must handle both.
            Assert.Null(s.Agent.getAllRunningProcessesInGuestByInstanceUUID("", Cred))
            Dim unknown = "5011aa09-2b3c-4d5e-9f60-718293a4b109"
            ' An unknown UUID is named in the message; an empty upload list is enough to reach the
            ' lookup.
            Assert.Equal("Could not find Virtual Machine by InstanceUUID " & unknown, s.Agent.UploadFilesToGuestByInstanceUUID(unknown, New List(Of String), "C:\Temp", Cred).StatusText)
            Assert.Empty(s.Agent.getAllRunningProcessesInGuestByInstanceUUID(unknown, Cred))
            Dim wrongPassword As New DeviceCredential With {.Domain = "LAB", .Username = "svc-monitor", .Password = "guest#2026"}
            ' A failed guest login reports the authentication text for the directory delete, while
            ' the file listing just returns an empty list.
            Assert.Equal("Failed to authenticate with the guest operating system using the supplied credentials.", s.Agent.DeleteDirectoryInGuestByInstanceUUID(StandIn.Web01, wrongPassword, "C:\Temp", True).StatusText)
            Assert.Empty(s.Agent.getFileListInGuestByInstanceUUID(StandIn.Web01, wrongPassword, "C:\Data"))
            Dim root As New DeviceCredential With {.Username = "root", .Password = "App#2026"}
            ' App01 is powered off, so the job stops with a message naming the VM instead of
            ' touching the guest.
            Assert.Equal("The virtual machine app01 is not powered on.", s.Agent.CreateDirectoryInGuestByInstanceUUID(StandIn.App01, root, "/var/tmp", False).StatusText)
            ' The running-process check has its own wording for a VM it cannot find.
            Assert.Equal("could not find VM to check for running process", s.Agent.checkIfExistRunningProcessInGuestByInstanceUUID(unknown, root, "systemd").StatusText)
        End Using
    End Sub
End Class
