Namespace Integrity

    ''' <summary>
    ''' The areas the integrity check runs over, by their subsystem numbers.
    ''' </summary>
    Public Enum SubSystems As Short
        GeneralLedger = 1
        Salary = 2
        FixedAssets = 3
        Materials = 4
        ShortLifeItems = 5
    End Enum

    ''' <summary>
    ''' Progress of one area in a check run.
    ''' </summary>
    Public Enum SubsystemRowState
        None
        Checking
        FinishedOk
        FinishedError
        Canceled
    End Enum

End Namespace
