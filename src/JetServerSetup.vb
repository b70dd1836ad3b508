' Prepares the machine so the program can serve HTTP on a URL and accept inbound TCP on a port, by
' running netsh as a child process. EnsureServerEnvironment must run elevated. Without
' administrator rights it relaunches the program and ends the process. With them, it deletes and
' recreates the URL reservation and then the firewall rule, so each ends up with the settings
' passed in. RunNetsh and the rule check write failures to the console instead of throwing them.
Imports System.Diagnostics
Imports System.Security.Principal

Module JetServerSetup

    Public Sub EnsureServerEnvironment(url As String, user As String, port As Integer, ruleName As String)
        If Not IsRunAsAdmin() Then
            RestartAsAdmin()
            Exit Sub
        End If

        ' Any existing reservation for this URL is removed first, so the add registers the given
        ' user rather than running into the old entry.
        If IsUrlAclRegistered(url) Then
            DeleteUrlAcl(url)
        End If
        RegisterUrlAcl(url, user)

        If IsFirewallRuleExists(ruleName) Then
            DeleteFirewallRule(ruleName)
        End If
        AddFirewallRule(port, ruleName)
    End Sub
    Public Function IsRunAsAdmin() As Boolean
        Dim identity = WindowsIdentity.GetCurrent()
        Dim principal = New WindowsPrincipal(identity)
        Return principal.IsInRole(WindowsBuiltInRole.Administrator)
    End Function

    Public Sub RestartAsAdmin()
        ' The "runas" verb only takes effect with UseShellExecute set to True, and it shows the
        ' elevation prompt. If the user declines, Process.Start throws and the message box
        ' appears.
        Dim exeName As String = Process.GetCurrentProcess().MainModule.FileName
        Dim psi As New ProcessStartInfo(exeName)
        psi.UseShellExecute = True
        psi.Verb = "runas"
        Try
            Process.Start(psi)
        Catch ex As Exception
            MsgBox("請使用系統管理員權限執行本程式。", vbCritical)
        End Try
        ' The current process exits whether or not the relaunch started, so nothing the caller
        ' runs after RestartAsAdmin is reached.
        Environment.Exit(0)
    End Sub

    Public Function IsUrlAclRegistered(url As String) As Boolean
        Using p = Process.Start(New ProcessStartInfo("netsh", "http show urlacl") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .CreateNoWindow = True
        })
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' This is a case-insensitive substring test over the whole listing, so it also returns
            ' True when the URL text appears inside a longer reserved URL.
            Return output.ToLower().Contains(url.ToLower())
        End Using
    End Function

    Private Sub RegisterUrlAcl(url As String, user As String)
        RunNetsh($"http add urlacl url={CleanToken(url)} user={CleanToken(user)}", "URLACL 註冊")
    End Sub

    Private Sub DeleteUrlAcl(url As String)
        RunNetsh($"http delete urlacl url={CleanToken(url)}", "URLACL 刪除")
    End Sub

    Public Function IsFirewallRuleExists(ruleName As String) As Boolean
        Try
            Using proc = Process.Start(New ProcessStartInfo("netsh", $"advfirewall firewall show rule name=""{CleanArg(ruleName)}""") With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True
        })
                ' netsh returns exit code 0 only when a rule with this name was found, so any
                ' other code counts as absent.
                proc.WaitForExit()
                Return proc.ExitCode = 0
            End Using
        Catch ex As Exception
            Console.WriteLine("檢查防火牆規則時發生錯誤：" & ex.Message)
            Return False
        End Try
    End Function


    Private Sub AddFirewallRule(port As Integer, ruleName As String)
        RunNetsh($"advfirewall firewall add rule name=""{CleanArg(ruleName)}"" dir=in action=allow protocol=TCP localport={port}", "防火牆新增")
    End Sub

    Private Sub DeleteFirewallRule(ruleName As String)
        RunNetsh($"advfirewall firewall delete rule name=""{CleanArg(ruleName)}""", "防火牆刪除")
    End Sub

    Private Function CleanArg(value As String) As String
        Return Replace(value, """", "")
    End Function

    ''' <summary>
    ''' The url and user values are passed unquoted, so spaces are stripped as well as quotes. For
    ''' example, "Domain User" becomes "DomainUser".
    ''' </summary>
    Private Function CleanToken(value As String) As String
        Return Replace(Replace(value, """", ""), " ", "")
    End Function

    Private Sub RunNetsh(arguments As String, description As String)
        Dim psi As New ProcessStartInfo("netsh", arguments) With {
            .UseShellExecute = False,
            .RedirectStandardOutput = True,
            .RedirectStandardError = True,
            .CreateNoWindow = True,
            .Verb = "runas"
        }

        Try
            Using p = Process.Start(psi)
                Dim output = p.StandardOutput.ReadToEnd()
                Dim errOutput = p.StandardError.ReadToEnd()
                p.WaitForExit()

                If p.ExitCode = 0 Then
                    Console.WriteLine($"✅ {description} 成功")
                Else
                    Console.WriteLine($"❌ {description} 失敗: {errOutput}")
                End If
            End Using
        Catch ex As Exception
            Console.WriteLine($"錯誤於 {description}: {ex.Message}")
        End Try
    End Sub
End Module
