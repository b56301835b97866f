' Stand-in for Visual Basic's GetObject on hosts without COM: "WinMgmts:" gives WMI's service over
' the machine that wmi.xml describes (see stubs/System.Management); each instance late-binds.
Module WinMgmts
    Public Function GetObject(ByVal PathName As String) As Object
        If PathName <> "WinMgmts:" Then Return Interaction.GetObject(PathName)
        Return New SWbemServices
    End Function
End Module

Public Class SWbemServices
    Public Function InstancesOf(ByVal className As String) As Object
        Return New System.Management.ManagementObjectSearcher("SELECT * FROM " & className).Get()
    End Function
End Class
