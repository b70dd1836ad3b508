Imports System.Security.Principal

Module UrlAclHelper

    ''' <summary>
    ''' Checks the netsh URL ACL listing first; if the URL is missing, it registers it only when
    ''' running elevated, otherwise it hands off to an elevated copy of the program. The check
    ''' reruns on every call.
    ''' </summary>
    Public Sub EnsureUrlAcl(url As String, user As String)
        If Not IsUrlAclRegistered(url) Then
            Console.WriteLine("尚未註冊 URLACL，開始註冊...")

            ' Registering needs elevation, so a non-admin process relaunches itself instead.
            If Not IsRunAsAdmin() Then
                RestartAsAdmin()
                Return
            Else
                RegisterUrlAcl(url, user)
            End If

        Else
            Console.WriteLine("URLACL 已註冊，略過註冊。")
        End If
    End Sub

    ' 檢查是否為系統管理員執行
    Private Function IsRunAsAdmin() As Boolean
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)
        ' Under UAC, a member of the Administrators group running with a filtered token gets False
        ' here, so only an elevated process counts as admin.
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    ' 用管理員權限重新啟動程式
    Private Sub RestartAsAdmin()
        ' The relaunch passes no arguments, so the elevated instance starts with an empty command
        ' line and must reach this check on its own.
        Dim exePath = Process.GetCurrentProcess().MainModule.FileName
        Dim psi = New ProcessStartInfo(exePath) With {
            .UseShellExecute = True,
            .Verb = "runas"
        }

        Try
            ' Throws when the elevation prompt is declined; the process exits either way.
            Process.Start(psi)
        Catch ex As Exception
            MsgBox("需要以系統管理員權限執行，請手動重啟程式。", MsgBoxStyle.Critical)
        End Try

        Environment.Exit(0) ' 關閉當前非管理員執行個體
    End Sub

    ' 檢查是否已經註冊過該 URL
    Private Function IsUrlAclRegistered(url As String) As Boolean
        Using proc = Process.Start(New ProcessStartInfo("netsh", "http show urlacl") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .CreateNoWindow = True
        })

            ' Reading the output before waiting keeps a full pipe from blocking netsh.
            Dim output = proc.StandardOutput.ReadToEnd()
            proc.WaitForExit()

            ' Case-insensitive substring match against the whole listing.
            Return output.ToLower().Contains(url.ToLower())
        End Using
    End Function

    ' 實際註冊 URLACL
    Private Sub RegisterUrlAcl(url As String, user As String)
        Dim psi = New ProcessStartInfo("netsh") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        }
        psi.Arguments = $"http add urlacl url={url} user={user}"
        Using proc = Process.Start(psi)

            Dim output = proc.StandardOutput.ReadToEnd()
            Dim errorOutput = proc.StandardError.ReadToEnd()
            proc.WaitForExit()

            ' Success is judged only by netsh's exit code. On failure, only the standard error
            ' text is printed.
            If proc.ExitCode = 0 Then
                Console.WriteLine("✅ URLACL 註冊成功")
            Else
                Console.WriteLine("❌ 註冊失敗：" & errorOutput)
            End If
        End Using
    End Sub


End Module
