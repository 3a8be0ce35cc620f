Imports AlroRex.Settings

Namespace NorviNor
''' <summary>
''' An interface for computing synchronizer schedule dates.
''' </summary>
Public Interface ISchedulingStrategy

    ''' <summary>
    ''' Compute the next sync date after the first sync.
    ''' </summary>
    ''' <param name="now">The starting date.</param>
    ''' <param name="settings">The synchronizer settings.</param>
    ''' <returns>the next sync date or Nothing</returns>
    Function GetFirstSyncDate(
            now As Date,
            settings As CoreSettings
        ) As Date?

    ''' <summary>
    ''' Compute the next sync date based on the last sync date.
    ''' </summary>
    ''' <param name="now">The starting date.</param>
    ''' <param name="settings">The synchronizer settings.</param>
    ''' <returns>the next sync date or Nothing</returns>
    Function GetNextSyncDate(
            now As Date,
            settings As CoreSettings
        ) As Date?
End Interface
End Namespace
