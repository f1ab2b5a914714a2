Imports System.Configuration.Install
Imports System.Reflection
Imports Microsoft.Win32
Imports TrustInstaller
Imports Xunit

''' <summary>
''' These tests use the current user's inclusion list in the registry, so tests that add entries
''' delete them again in Finally blocks.
''' </summary>
Public Class TrustInstallerTests

    Private Const InstallPath As String = "/opt/TrustTest/"
    Private Const Manifest As String = "TrustTest.vsto"
    ''' <summary>
    ''' This is the Url value the tests expect for Manifest under InstallPath.
    ''' </summary>
    Private Const ManifestUrl As String = "file:///opt/TrustTest/TrustTest.vsto"

    Private ReadOnly installer As New vbTrustInstaller()

    ' The (Url, PublicKey) pairs of the current user's inclusion list.
    Private Shared Function Entries() As List(Of String())
        ' An inclusion key that does not exist yet gives an empty list, and each array holds the
        ' Url first and the PublicKey second.
        Dim result As New List(Of String())
        Using list As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\Microsoft\VSTO\Security\Inclusion")
            If list Is Nothing Then Return result
            For Each name As String In list.GetSubKeyNames()
                Using key As RegistryKey = list.OpenSubKey(name)
                    result.Add({CStr(key.GetValue("Url")), CStr(key.GetValue("PublicKey"))})
                End Using
            Next
        End Using
        Return result
    End Function

    ''' <summary>
    ''' Variants 1 to 3 expect index 0 of the W, E and P key arrays, and variants 4 to 6 expect
    ''' index 1, so variant 5 expects RSA_PublicKey_E(1).
    ''' </summary>
    <Theory>
    <InlineData(1, "W", 0)>
    <InlineData(2, "E", 0)>
    <InlineData(3, "P", 0)>
    <InlineData(4, "W", 1)>
    <InlineData(5, "E", 1)>
    <InlineData(6, "P", 1)>
    Public Sub TrustAddsOneEntryWithTheVariantsKey(swWEP As Integer, publisher As String, index As Integer)
        ' The expected key is read from the installer's private instance field by reflection, not
        ' copied into the test.
        Dim keys = CType(GetType(vbTrustInstaller).GetField("RSA_PublicKey_" & publisher, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(installer), String())
        installer.Office_Reg_setting(swWEP, InstallPath, Manifest)
        Try
            Dim added = Entries().FindAll(Function(e) e(0) = ManifestUrl)
            ' Single also fails if one manifest was added twice.
            Assert.Single(added)
            Assert.Equal(keys(index), added(0)(1))
        Finally
            installer.Office_Reg_Delete(InstallPath, Manifest)
        End Try
    End Sub

    <Fact>
    Public Sub VariantOutsideOneToSixAddsNoEntry()
        ' Variant 7 must neither throw nor add an entry.
        installer.Office_Reg_setting(7, InstallPath, Manifest)
        Assert.DoesNotContain(Entries(), Function(e) e(0) = ManifestUrl)
    End Sub

    <Theory>
    <InlineData(Nothing)>
    <InlineData("http://[x")>
    Public Sub MissingOrInvalidManifestThrowsAndAddsNothing(manifestName As String)
        Dim before = Entries().Count
        Dim ex = Assert.Throws(Of InstallException)(Sub() installer.Office_Reg_setting(1, InstallPath, manifestName))
        Assert.Equal("The location of the deployment manifest is missing or invalid.", ex.Message)
        ' Comparing counts shows that a failed call leaves the list unchanged.
        Assert.Equal(before, Entries().Count)
    End Sub

    <Fact>
    Public Sub RemoveDeletesThatManifestsEntryAndLeavesAnother()
        installer.Office_Reg_setting(1, InstallPath, Manifest)
        ' A second manifest under the same path checks that removal matches the full Url, not only
        ' the path.
        installer.Office_Reg_setting(2, InstallPath, "Other.vsto")
        Try
            installer.Office_Reg_Delete(InstallPath, Manifest)
            Assert.DoesNotContain(Entries(), Function(e) e(0) = ManifestUrl)
            Assert.Contains(Entries(), Function(e) e(0) = "file:///opt/TrustTest/Other.vsto")
        Finally
            ' Cleanup deletes a manifest that may already be gone, which the test expects not to
            ' throw.
            installer.Office_Reg_Delete(InstallPath, Manifest)
            installer.Office_Reg_Delete(InstallPath, "Other.vsto")
        End Try
    End Sub

End Class
