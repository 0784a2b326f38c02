Namespace EeeStorageCommander.Handler

    ' Values of the suite that Updater reads and stores, under the key that the Module1 fetcher uses.
    Public Class RegistryHandler

        Private Const KeyName As String = "software\briveria\Eee Arena"

        ' Returns "" when the key or the value is missing.
        Public Shared Function GetBriveriaEeeArenaValue(ByVal name As String) As String
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(KeyName, False)
            If key Is Nothing Then
                Return ""
            End If
            Return key.GetValue(name, "").ToString()
        End Function

        Public Shared Sub SetBriveriaEeeArenaValue(ByVal name As String, ByVal value As String)
            Registry.CurrentUser.CreateSubKey(KeyName).SetValue(name, value)
        End Sub

    End Class

End Namespace
