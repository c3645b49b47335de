''' <summary>
''' The README's example: builds a TIN from the layer named on the command line.
''' Usage: mono Example.exe points.shp out.tin [zfield]
''' </summary>
Module Example
    Function Main(ByVal args As String()) As Integer
        Dim job As New PelmeVik.PrivoViaRun()
        Dim result As Integer = job.CreateTin(args(0), args(1), If(args.Length > 2, args(2), ""), "")
        Console.WriteLine("CreateTin returned " & result)
        Return result
    End Function
End Module
