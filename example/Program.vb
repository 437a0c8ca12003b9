' Does the CAD host's part: opens the input drawing as the active document and calls
' PDSImport.Import, as the host's import command would.
Module Program
    Function Main(args As String()) As Integer
        If args.Length < 7 Then
            Console.WriteLine("usage: Example.exe <config.sqlite|.mdb> <template.dwg> <INPUT.DWG> <destination> <import type> <eraseDimensions 0|1> <symbol folder>")
            Return 2
        End If
        Dim doc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.Open(args(2), False)
        TORTERIO.Beltanor.PDSExchange.PDSImport.SymbolDirectory = IO.Path.GetFullPath(args(6))
        Dim format As String = ""
        Dim saved As String = TORTERIO.Beltanor.PDSExchange.PDSImport.Import(args(0), args(1), doc.Database, args(3), args(4), args(5) = "1", format)
        If saved = "" Then
            Console.WriteLine("Import returned """"")
            Return 1
        End If
        Console.WriteLine("saved: " & saved & " (format " & format & ")")
        Return 0
    End Function
End Module
