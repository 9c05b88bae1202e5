Option Explicit On

Module EventsSettings
    ''' <summary>Called whenever settings are applied: reads the constants in force.</summary>
    Public Sub OnSet()
        glStimLength = CInt(Val(gconstExp(0).varValue))
        glPulsePeriod = CInt(Val(gconstExp(1).varValue))
        gsRovingLevel = CSng(Val(gconstExp(2).varValue))
        gsAdaptationStep = CSng(Val(gconstExp(3).varValue))
    End Sub
End Module
