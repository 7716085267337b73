Namespace Environment
    ''' <summary>
    ''' What the running machine and session show, read by AcquireLicense to refuse a virtual
    ''' machine and a machine license in a remote or GO-Global session.
    ''' </summary>
    Public NotInheritable Class AppEnvironment

        Private Declare Function GetSystemMetrics Lib "user32.dll" (ByVal index As Integer) As Integer
        Private Const SM_REMOTESESSION As Integer = &H1000

        Private Sub New()
        End Sub

        ''' <summary>
        ''' True when the firmware's vendor or product name is that of a hypervisor.
        ''' </summary>
        Public Shared ReadOnly Property IsVirtualMachine() As Boolean
            Get
                Dim firmware As String
                If OperatingSystem.IsWindows() Then
                    Dim bios As String = "HKEY_LOCAL_MACHINE\HARDWARE\DESCRIPTION\System\BIOS"
                    firmware = Microsoft.Win32.Registry.GetValue(bios, "SystemManufacturer", "") & " " & _
                               Microsoft.Win32.Registry.GetValue(bios, "SystemProductName", "")
                Else
                    Dim dmi As String = "/sys/class/dmi/id/"
                    firmware = If(IO.File.Exists(dmi & "sys_vendor"), IO.File.ReadAllText(dmi & "sys_vendor"), "") & " " & _
                               If(IO.File.Exists(dmi & "product_name"), IO.File.ReadAllText(dmi & "product_name"), "")
                End If
                For Each hypervisor In {"VMware", "VirtualBox", "innotek", "QEMU", "KVM", "Xen", "Virtual Machine", "Parallels", "Bochs"}
                    If firmware.IndexOf(hypervisor, StringComparison.OrdinalIgnoreCase) >= 0 Then Return True
                Next
                Return False
            End Get
        End Property

        ''' <summary>
        ''' True in a Remote Desktop session (Windows) or under an SSH login (elsewhere).
        ''' </summary>
        Public Shared ReadOnly Property IsRemoteSession() As Boolean
            Get
                If OperatingSystem.IsWindows() Then Return GetSystemMetrics(SM_REMOTESESSION) <> 0
                ' The process's ancestors, from /proc: a remote login has sshd among them.
                Dim pid As Integer = System.Environment.ProcessId
                While pid > 1 AndAlso IO.File.Exists("/proc/" & pid & "/stat")
                    Dim stat As String = IO.File.ReadAllText("/proc/" & pid & "/stat")
                    Dim nameEnd As Integer = stat.LastIndexOf(")"c)
                    If stat.Substring(stat.IndexOf("("c) + 1, nameEnd - stat.IndexOf("("c) - 1) = "sshd" Then Return True
                    pid = CInt(stat.Substring(nameEnd + 2).Split(" "c)(1))
                End While
                Return False
            End Get
        End Property

        ''' <summary>
        ''' The session the process runs in (0 is the Windows services session).
        ''' </summary>
        Public Shared ReadOnly Property TerminalSessionId() As Integer
            Get
                Return Process.GetCurrentProcess().SessionId
            End Get
        End Property

        ''' <summary>
        ''' True when GO-Global's Application Publishing Service (aps) runs on this machine.
        ''' </summary>
        Public Shared ReadOnly Property IsGoGlobal() As Boolean
            Get
                Return Process.GetProcessesByName("aps").Length > 0
            End Get
        End Property

    End Class
End Namespace
