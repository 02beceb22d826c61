' Finds one running process by its executable or process name and shuts it down, asking it to
' close before killing it. Each of the four subs repeats the same search and shutdown steps for a
' different name, and only the first also tries a range of year-numbered names. They share no
' state: each takes its own snapshot of running processes, so they can be called in any order.
' Each call blocks the caller for up to about 15 seconds, plus 3-second rounds for each Kill that
' is needed.
Imports CompanyContactUpdater
Imports System.Security.Cryptography
Imports System.Web

Imports Act.Shared
Imports Act.Framework
Imports Microsoft.Win32

Namespace CompanyContactUpdater
Partial Public Module General

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Sub TerminateNamedProcesses()
        ' The snapshot is taken once, so processes started after this line are not seen, and only
        ' the first match is closed while any other instances keep running.
        Dim processes As Process() = System.Diagnostics.Process.GetProcesses
        Dim newInstance As Process = Nothing
        For i As Integer = 0 To processes.Length - 1
            ' The name is reset on each pass because the year loop below overwrites processName.
            Dim processName As String = "DalteTorMonkey"
            Try
                ' MainModule can throw for processes this one may not inspect, so the empty Catch
                ' falls through to the ProcessName check, which compares the name without ".exe".
                ' Both comparisons are case-sensitive.
                If (processes(i).MainModule.ModuleName.Equals(processName & ".exe")) Then
                    newInstance = processes(i)
                    ' Exit For here leaves the outer loop over processes, because it is not inside
                    ' the year loop.
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If (processes(i).ProcessName.Equals(processName)) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Dim d = Date.Now
            ' The range runs from the current year minus 1998 down to 7, so in 2024 it tries
            ' "DalteTor26" through "DalteTor7". Before 2005 the range is empty and only the base
            ' name is checked.
            For year As Integer = d.Year - 1998 To 7 Step -1
                processName = "DalteTor" & year
                Try
                    If (processes(i).MainModule.ModuleName.Equals(processName & ".exe")) Then
                        newInstance = processes(i)
                        ' This Exit For only leaves the year loop. The check after the year loop
                        ' then carries the match out of the outer loop.
                        Exit For
                    End If
                Catch ex As Exception
                End Try
                Try
                    If (processes(i).ProcessName.Equals(processName)) Then
                        newInstance = processes(i)
                        Exit For
                    End If
                Catch ex As Exception
                End Try
            Next year
            ' Without this check, a match found in the year loop would be overwritten by a later
            ' process, or checked again against the next process.
            If (newInstance IsNot Nothing) Then
                Exit For
            End If
        Next i
        If (newInstance Is Nothing) Then
            Return
        End If
        'close
        newInstance.CloseMainWindow()
        Try
            Dim startTime As DateTime = DateTime.Now
            ' Elapsed time comes from the tick difference, where one tick is 100 ns. The loop
            ' polls every 100 ms, so a process that never exits costs about 150 sleeps before Kill
            ' is tried.
            Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                System.Threading.Thread.Sleep(100)
            Loop
            ' Kill is repeated with a 3-second wait each round until HasExited is true. Any
            ' exception from Kill or HasExited ends all waiting silently, and the sub returns.
            Do While Not newInstance.HasExited
                newInstance.Kill()
                startTime = DateTime.Now
                Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    System.Threading.Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Sub TerminatePrintUtility()
        Dim processes As Process() = System.Diagnostics.Process.GetProcesses
        Dim newInstance As Process = Nothing
        ' This is the same search without the year-numbered names, so only "sfPrintUtility.exe" or
        ' the process name "sfPrintUtility" matches.
        For i As Integer = 0 To processes.Length - 1
            Dim processName As String = "sfPrintUtility"
            Try
                If (processes(i).MainModule.ModuleName.Equals(processName & ".exe")) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If (processes(i).ProcessName.Equals(processName)) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next i
        If (newInstance Is Nothing) Then
            Return
        End If
        'close
        newInstance.CloseMainWindow()
        ' A process that ignores the close request costs the full 15 seconds before the first
        ' Kill.
        Try
            Dim startTime As DateTime = DateTime.Now
            Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                System.Threading.Thread.Sleep(100)
            Loop
            Do While Not newInstance.HasExited
                newInstance.Kill()
                startTime = DateTime.Now
                Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    System.Threading.Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Sub TerminateSymphonyOrder()
        Dim processes As Process() = System.Diagnostics.Process.GetProcesses
        Dim newInstance As Process = Nothing
        ' The name is fixed, so each pass makes at most two comparisons before moving to the next
        ' process.
        For i As Integer = 0 To processes.Length - 1
            Dim processName As String = "SymphonyOrder"
            Try
                If (processes(i).MainModule.ModuleName.Equals(processName & ".exe")) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If (processes(i).ProcessName.Equals(processName)) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next i
        If (newInstance Is Nothing) Then
            Return
        End If
        'close
        newInstance.CloseMainWindow()
        Try
            Dim startTime As DateTime = DateTime.Now
            ' The loop condition uses And, not AndAlso, so HasExited and the elapsed time are both
            ' evaluated on every pass.
            Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                System.Threading.Thread.Sleep(100)
            Loop
            Do While Not newInstance.HasExited
                newInstance.Kill()
                startTime = DateTime.Now
                Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    System.Threading.Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Closes the process and forces it to end if needed, the same as the other helpers.
    ''' </summary>
    <Runtime.CompilerServices.MethodImpl(Runtime.CompilerServices.MethodImplOptions.NoInlining)> _
    Friend Sub TerminateKorLMMonkey()
        Dim processes As Process() = System.Diagnostics.Process.GetProcesses
        Dim newInstance As Process = Nothing
        ' The search matches either "KorLMMonkey.exe" as the main module or "KorLMMonkey" as the
        ' process name, and it stops at the first hit.
        For i As Integer = 0 To processes.Length - 1
            Dim processName As String = "KorLMMonkey"
            Try
                If (processes(i).MainModule.ModuleName.Equals(processName & ".exe")) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
            Try
                If (processes(i).ProcessName.Equals(processName)) Then
                    newInstance = processes(i)
                    Exit For
                End If
            Catch ex As Exception
            End Try
        Next i
        ' When nothing matches, the sub returns at once without waiting.
        If (newInstance Is Nothing) Then
            Return
        End If
        'close
        newInstance.CloseMainWindow()
        Try
            Dim startTime As DateTime = DateTime.Now
            Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 15
                System.Threading.Thread.Sleep(100)
            Loop
            ' After the 15-second grace period, each round kills the process and waits up to 3
            ' seconds for it to exit.
            Do While Not newInstance.HasExited
                newInstance.Kill()
                startTime = DateTime.Now
                Do While Not newInstance.HasExited And (New TimeSpan(DateTime.Now.Ticks - startTime.Ticks)).TotalSeconds < 3
                    System.Threading.Thread.Sleep(100)
                Loop
            Loop
        Catch ex As Exception
        End Try
    End Sub
End Module
End Namespace
