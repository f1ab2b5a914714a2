' Adds or removes the current user's Office add-in trust entry for a deployment manifest. Both
' public methods first demand unrestricted security permission, then resolve the manifest URI from
' an install directory and a relative manifest path. Office_Reg_setting pairs that URI with one of
' six stored RSA public keys chosen by a number. Office_Reg_Delete removes the entry for the URI.
Imports System.Configuration.Install
Imports Microsoft.VisualStudio.Tools.Office
Imports System.Security.Permissions
Imports Microsoft.VisualStudio.Tools.Office.Runtime.Security

Public Class vbTrustInstaller
    Inherits Installer

    Dim stateSaver As IDictionary

    ''' <summary>
    ''' Each key array holds two XML-format RSA public keys: index 0 serves switch values 1 to 3,
    ''' and index 1 serves 4 to 6.
    ''' </summary>
    Private RSA_PublicKey_W() As String = New String() {"<RSAKeyValue><Modulus>tJdQjgo7EZ4lfNVIHLAkEdB7MLpiqawA586953rsiOSTUKVLrMb1qDpI5NPbx4m5mdckAG9nP/oVlUZhZgJ2+1/6bWYz4XLspv7lDVHH3MVTHx+F7AyKT7llYXgEmcDzM4eqJ8lDQfhForp4Rs5HS3Gh34Lgvz5auGZR5lNQEu0=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", "<RSAKeyValue><Modulus>iNNJpDTcYPpgLdLciugi+UZfrEzeCLi3lhflCO5K8BTiVxGZP9cpBpqtSfBMDR8TXVWknHhgY+gXk15IHVabE3j7uP6zQzBhUtSMIBouCoTVeZSovcm3PXlpUoZaqJltzK93CU1hSukqGh9/p0FlZOKtn3siZVTWyJ/E7o4bLgs=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"}

    Private RSA_PublicKey_E() As String = New String() {"<RSAKeyValue><Modulus>zHvTt9LqpHAP0lRYQkLRum47H8lYN67k1cnMv+Ku/0wD220uKJDaYFXp+UxbhgqShORxFaLdfsN8lh9wn2+P+Py+XxXuU6U+NoWvqaYqwTIC9uFsb6h+aK8utOz9bPRZgIDBNZ67ZyeXLn2GRcHK3JXsEjuV1X8AL+sWZm5MImU=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", "<RSAKeyValue><Modulus>18gw0zoPoRKxrf5KXksxUFp3iwMlpY7lK0rok/eKdk6b2o6XeaH/pgmOO/y+bNRGEHf5m2112jOeV73WMshSwEiqHpzbVxsptWqnbiEjzLXglU/OslxiLfuHSiMSJxdoCItSiAZffCk4DhfWJwILVl3dqvN7WJJA+hbpdvzUcdc=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"}

    Private RSA_PublicKey_P() As String = New String() {"<RSAKeyValue><Modulus>9bbdoyGkglZiNq9jZcZjccKDO/pFBj0aZQrWbZ2S8cnNHYuXB5U84VkF2dn+edAmw4tegP1xkO7Aw+nQA2zXqJLlmWHm4NN6zFrie7mmlGNH3UKRDqKU04VIng5xiYzs25v/1h6mVag2XSTRybRrSAABhVa1uakAsuH+XHfhSUc=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>", "<RSAKeyValue><Modulus>240M253C4Ct+Q1bgGaTGc/ygopP/Ixgr/k3ZVixAa1Zr/3SReP6tWfmYGxALB5XnemayuTs87pp4rzL/bAqGa9wRob3ByMBSaspi0ojosCDdVTZyGhB250AY1HiyLef07ZhNRPrCxpWfZv+ZkfXNEaVauFMyZHj/74tHA1Fe/cc=</Modulus><Exponent>AQAB</Exponent></RSAKeyValue>"}

    ''' <summary>
    ''' swWEP maps 1 to W(0), 2 to E(0), 3 to P(0), 4 to W(1), 5 to E(1) and 6 to P(1); any other
    ''' value passes both checks and returns without adding anything.
    ''' </summary>
    Public Sub Office_Reg_setting(ByVal swWEP As Integer, ByVal strInstPath As String, ByVal strVsto As String)

        Try
            Dim perm As SecurityPermission = New SecurityPermission(PermissionState.Unrestricted)
            ' A failed demand raises SecurityException, which is rethrown as InstallException so
            ' the installer shows a readable message.
            perm.Demand()
        Catch ex As Security.SecurityException
            Throw New InstallException("You have insufficient privileges to register a trust relationship. Start Excel and confirm the trust dialog to run the addin.")
        End Try

        Dim manifestUri As Uri = Nothing
        ' A relative or malformed strInstPath throws UriFormatException here, not
        ' InstallException.
        Dim baseDirectory As Uri = New Uri(strInstPath)


        If Not Uri.TryCreate(baseDirectory, strVsto, manifestUri) Then
            Throw New InstallException("The location of the deployment manifest is missing or invalid.")
        End If

        Select Case swWEP

            Case 1

                Dim trustEntry As AddInSecurityEntry = New AddInSecurityEntry(manifestUri, Me.RSA_PublicKey_W(0))
                ' The entry ties the manifest URI to the chosen public key in the current user's
                ' inclusion list.
                UserInclusionList.Add(trustEntry)

            Case 2

                Dim trustEntry As AddInSecurityEntry = New AddInSecurityEntry(manifestUri, Me.RSA_PublicKey_E(0))
                UserInclusionList.Add(trustEntry)

            Case 3

                Dim trustEntry As AddInSecurityEntry = New AddInSecurityEntry(manifestUri, Me.RSA_PublicKey_P(0))
                UserInclusionList.Add(trustEntry)

            Case 4

                Dim trustEntry As AddInSecurityEntry = New AddInSecurityEntry(manifestUri, Me.RSA_PublicKey_W(1))
                UserInclusionList.Add(trustEntry)

            Case 5

                Dim trustEntry As AddInSecurityEntry = New AddInSecurityEntry(manifestUri, Me.RSA_PublicKey_E(1))
                UserInclusionList.Add(trustEntry)

            Case 6

                Dim trustEntry As AddInSecurityEntry = New AddInSecurityEntry(manifestUri, Me.RSA_PublicKey_P(1))
                UserInclusionList.Add(trustEntry)

        End Select

    End Sub

    ''' <summary>
    ''' Runs the same permission demand and URI resolution as Office_Reg_setting before removing.
    ''' </summary>
    Public Sub Office_Reg_Delete(ByVal strInstPath As String, ByVal strVsto As String)

        Try
            Dim perm As SecurityPermission = New SecurityPermission(PermissionState.Unrestricted)
            perm.Demand()
        Catch ex As Security.SecurityException
            Throw New InstallException("You have insufficient privileges to register a trust relationship. Start Excel and confirm the trust dialog to run the addin.")
        End Try

        Dim manifestUri As Uri = Nothing
        Dim baseDirectory As Uri = New Uri(strInstPath)

        If Not Uri.TryCreate(baseDirectory, strVsto, manifestUri) Then
            Throw New InstallException("The location of the deployment manifest is missing or invalid.")
        End If

        ' Removal matches by URI only, with no key. strInstPath and strVsto must therefore resolve
        ' to the same URI used when the entry was added.
        UserInclusionList.Remove(manifestUri)

    End Sub

End Class
