' Example: reads the INI file given on the command line with TELRATEC.CBKINIParser and prints its values.
' Usage: IniExample.exe file.ini [name ...]   (without names, every name = value line of the file is printed)
Module IniExample

    Function Main(ByVal args As String()) As Integer
        If args.Length = 0 Then
            Console.Error.WriteLine("Usage: IniExample file.ini [name ...]")
            Return 1
        End If
        Dim lIni As New TELRATEC.CBKINIParser()
        lIni.Open(args(0))
        Dim lNames As IEnumerable(Of String) = args.Skip(1)
        If args.Length = 1 Then
            lNames = File.ReadAllLines(args(0)).Where(Function(l) l.Contains("=") AndAlso Not l.TrimStart().StartsWith("#")).
                Select(Function(l) l.Substring(0, l.IndexOf("=")).Trim())
        End If
        For Each lName As String In lNames
            Console.WriteLine(lName & " = " & lIni.GetProperty(lName))
        Next
        Return 0
    End Function

End Module
