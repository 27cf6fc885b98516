' Lists update modes stored per app entry; the descriptions mark Manual and BETA as not yet
' implemented.
Imports System.ComponentModel

Public Enum UpdateType
    <Description("Normal")> Normal
    <Description("Forçada")> Forcada
    <Description("Manual (por implementar)")> Manual
    <Description("BETA (por implementar)")> BETA
End Enum
