''' <summary>
''' Checks that FindProcessByName returns the ID of a running process, whether given only a name or
''' also the local machine name, and returns 0 when no process matches.
''' </summary>
Public Class UtilityTests

    <Fact>
    Public Sub FindsRunningProcessByNameLocallyAndByMachineName()
        Dim name = Process.GetCurrentProcess().ProcessName, utility As New Utility
        Assert.Equal(name, Process.GetProcessById(utility.FindProcessByName(name)).ProcessName)
        Assert.Equal(name, Process.GetProcessById(utility.FindProcessByName(name, Environment.MachineName)).ProcessName)
        Assert.Equal(0, utility.FindProcessByName("cyvalor-no-such-process"))
    End Sub

End Class
