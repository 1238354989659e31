' Condition identifiers numbered from None at zero upward in declared order.
Option Strict On
Option Explicit On

Public Enum SystemOperationConditionDefinition
    None
    ActionActive
    ActionInactive
    ElectricalPowerOn
    ScanOn
    modeOn
    modeMes
    modeAuto
    PreviewSense
End Enum
