''' <summary>
''' The kind of one line of an action file (ActionFileLoader), kept in ReportEntry.Context.
''' </summary>
Public Enum ExecutionContext
    Delay
    ClickButton
    Dropdown
    SelectCombobox
    Disk
    Raid
    DiskPartition
    RaidPartition
    ClearDiskSelection
    ClearRaidSelection
    AwaitButton
    AwaitLabel
    ConfigReset
    ConfigSetBoolTrue
    ConfigSetBoolFalse
    CloseApp
    IgnoreBtrfsChunks
    TestSetBool
    AddTextPassword
    AddHexPassword
    AddFilePassword
End Enum
