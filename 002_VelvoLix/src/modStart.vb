''' <summary>Start of the program: modMaster.main takes optional parameters, so it is called from here.</summary>
Module modStart
    Sub Main()
        modMaster.main()
    End Sub
End Module
