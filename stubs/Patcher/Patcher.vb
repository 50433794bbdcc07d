' Stands in for the maker's patcher that Talmedor.Deployment.UpdateManager.StartPatchingProcess
' starts (embedded in Near as GenericPatcher.exe). Its command line, as the code builds it:
'   "<exe name> Patcher" "<icon path>" "<exe path>" "<download dir>\<file>" ...
' It copies each downloaded file over the file of the same name in the exe's folder.
Imports System.IO

Module Patcher

    Function Main(args As String()) As Integer
        If args.Length < 3 Then
            Console.Error.WriteLine("usage: Patcher ""<title>"" ""<icon>"" ""<exe>"" ""<downloaded file>"" ...")
            Return 2
        End If
        Dim targetFolder = Path.GetDirectoryName(Local(args(2)))
        For Each downloaded In args.Skip(3).Select(AddressOf Local)
            Dim target = Path.Combine(targetFolder, Path.GetFileName(downloaded))
            File.Copy(downloaded, target, True)
            Console.WriteLine($"{downloaded} -> {target}")
        Next
        Return 0
    End Function

    ''' <summary>
    ''' The code joins the download folder and file name with "\": read either separator.
    ''' </summary>
    Private Function Local(p As String) As String
        Return p.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
    End Function

End Module
