' Stands in for Windows Explorer (explorer.exe): instead of opening a window on the folder it is given, it
' prints the folder's path and the names of its entries to standard output, and returns 0.
Imports System.IO

Module Program

    Function Main(args As String()) As Integer
        Dim folder = String.Join(" ", args)
        Console.WriteLine(folder)
        If Directory.Exists(folder) Then
            Dim names = Directory.GetFileSystemEntries(folder).Select(Function(entry) Path.GetFileName(entry)).ToList()
            names.Sort(StringComparer.Ordinal)
            For Each name In names
                Console.WriteLine(name)
            Next
        End If
        Return 0
    End Function

End Module
