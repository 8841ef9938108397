' Stand-in for Dr_Pro3, the main program that OptimizeMDB starts again when it is done.

Module Program

    Sub Main()
        Console.WriteLine("Dr_Pro3 started")
    End Sub

End Module
