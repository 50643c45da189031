''' <summary>
''' Stand-in for the maker's updater, which Form1.CheckForUpdates starts from the program's folder
''' with "CheckForUpdates". It has no update source: it says what it was asked and that no update
''' can be had.
''' </summary>
Module Updater
    Function Main(ByVal args() As String) As Integer
        Console.WriteLine("Updater stand-in: request """ & String.Join(" ", args) & """; no update source, nothing to update.")
        Return 0
    End Function
End Module
