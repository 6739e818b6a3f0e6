' Looks up a running process by name, on the local machine or on a named one, and returns the id
' of the first match, or 0 when none is found.
Option Compare Text

<ComClass(Utility.ClassId, Utility.InterfaceId, Utility.EventsId)> _
Public Class Utility

#Region "COM GUIDs"
    Public Const ClassId As String = "33e171d6-3ab1-4883-8e05-0caeb9cf8200"
    Public Const InterfaceId As String = "7b178666-fde5-4918-b945-77fc3f7d11d4"
    Public Const EventsId As String = "eb3c1e1f-b94f-4a0c-9192-df3079757d15"
#End Region

    ''' <summary>Finds a process by its name, pid returned if found, 0=not found.</summary>
    Public Function FindProcessByName(ByVal ProcessName As String, Optional ByVal SystemName As String = "") As Integer
        Dim ps() As System.Diagnostics.Process
        If SystemName.Length = 0 Then
            ps = System.Diagnostics.Process.GetProcessesByName(ProcessName)
        Else
            ps = System.Diagnostics.Process.GetProcessesByName(ProcessName, SystemName)
        End If
        If ps.Length = 0 Then Return 0
        ' With several same-named processes, the id is simply whichever the array lists first.
        Return ps(0).Id
    End Function

End Class
