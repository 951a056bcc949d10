' Stands in for ToggleState of the .NET Framework assembly UIAutomationTypes, which Mono lacks.
Namespace Global.System.Windows.Automation
    Public Enum ToggleState
        Off = 0
        [On] = 1
        Indeterminate = 2
    End Enum
End Namespace
