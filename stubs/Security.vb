' Stand-in for the Office add-in runtime's security API (Windows-only, not served by any registry):
' only the members this library calls. The user inclusion list is kept in the current user's registry.
Imports Microsoft.Win32

Namespace Microsoft.VisualStudio.Tools.Office.Runtime.Security

    Public Class AddInSecurityEntry

        Public ReadOnly Property Url As Uri
        Public ReadOnly Property PublicKey As String

        Public Sub New(ByVal manifestUri As Uri, ByVal publicKey As String)
            Me.Url = manifestUri
            Me.PublicKey = publicKey
        End Sub

    End Class

    Public Class UserInclusionList

        Private Const InclusionKey As String = "Software\Microsoft\VSTO\Security\Inclusion"

        Public Shared Sub Add(ByVal entry As AddInSecurityEntry)
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey(InclusionKey & "\" & Guid.NewGuid().ToString("B"))
                key.SetValue("Url", entry.Url.AbsoluteUri)
                key.SetValue("PublicKey", entry.PublicKey)
            End Using
        End Sub

        Public Shared Sub Remove(ByVal manifestUri As Uri)
            Using list As RegistryKey = Registry.CurrentUser.OpenSubKey(InclusionKey, True)
                If list Is Nothing Then Return
                For Each name As String In list.GetSubKeyNames()
                    Dim url As Object
                    Using key As RegistryKey = list.OpenSubKey(name)
                        url = key.GetValue("Url")
                    End Using
                    If manifestUri.AbsoluteUri.Equals(url) Then list.DeleteSubKeyTree(name)
                Next
            End Using
        End Sub

    End Class

End Namespace
