Imports System.Reflection

Public Module AppInfo

    ''' <summary>
    ''' The product name and the assembly's version, e.g. "DVXtract 1.0.0".
    ''' </summary>
    Public Function GetAppVersionString() As String
        Dim v = Assembly.GetExecutingAssembly().GetName().Version
        Return $"DVXtract {v.Major}.{v.Minor}.{v.Build}"
    End Function

End Module
