' Stand-in for the installed program that the updater replaces and starts: it only says that it started and from where.
Module Program
    Sub Main()
        Console.WriteLine("Traffic Accumulator started from " & Reflection.Assembly.GetEntryAssembly().Location)
    End Sub
End Module
