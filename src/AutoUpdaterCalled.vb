' Lists how an update run was triggered, each with a display description.
Imports System.ComponentModel

Public Enum AutoUpdaterCalled
    <Description("Automático")> A
    <Description("Manual")> M
    <Description("Serviço")> S
End Enum
