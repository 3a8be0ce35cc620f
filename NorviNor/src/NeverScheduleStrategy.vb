' Turns off automatic syncing: both methods ignore their inputs and return Nothing, which the
' interface allows in place of a date.
Namespace NorviNor
Public Class NeverScheduleStrategy
    Inherits SchedulingStrategy
    Implements ISchedulingStrategy

#Region "Implement ISchedulingStrategy"

    Public Function GetFirstSyncDate(
            startingAt As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetFirstSyncDate

        ' Returns an empty Date?, not the one-day fallback that the other strategies use on error.
        Return Nothing
    End Function

    Public Function GetNextSyncDate(
            lastSyncDate As Date,
            settings As AlroRex.Settings.CoreSettings) As Date? Implements ISchedulingStrategy.GetNextSyncDate

        Return Nothing
    End Function

#End Region
End Class
End Namespace
