Imports System.Configuration.Install
Imports TrustInstaller

' The caller's part: TrustExample add <variant> <installPath> <manifest> | remove <installPath> <manifest>
Module Program

    ''' <summary>
    ''' Only InstallException is turned into exit code 1; other exceptions, such as a missing
    ''' argument, propagate out of Main.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim installer As New vbTrustInstaller()
        Try
            If args(0) = "add" Then
                ' CInt converts args(1) to the variant number, and a missing manifest argument is
                ' passed on as Nothing.
                installer.Office_Reg_setting(CInt(args(1)), args(2), If(args.Length > 3, args(3), Nothing))
            Else
                installer.Office_Reg_Delete(args(1), If(args.Length > 2, args(2), Nothing))
            End If
        Catch ex As InstallException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        Return 0
    End Function

End Module
