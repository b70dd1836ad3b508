' Declares an empty class that has only a parameterless constructor.
Imports System.Security.Permissions

Public Class IniFile
    Public Sub New()

    End Sub

End Class
