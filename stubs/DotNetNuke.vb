' Stand-in for DotNetNuke's exception logging (DotNetNuke.Services.Exceptions): writes a console line.
Namespace Global.DotNetNuke.Services.Exceptions
    Public Module Exceptions
        Public Sub LogException(ByVal exc As Exception)
            Console.WriteLine("exception: " & exc.Message)
        End Sub
    End Module
End Namespace
