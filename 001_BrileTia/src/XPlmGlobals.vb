''' <summary>
''' The suite's global values of the add-in side. 024_CyleRel names it through an alias and calls
''' none of its members.
''' </summary>
Public Module XPlmGlobals
End Module
