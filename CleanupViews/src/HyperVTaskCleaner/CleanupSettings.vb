' Holds five public Boolean cleanup choices, each False until a caller sets it.
Namespace HyperVTaskCleaner
Public Class CleanupSettings

    Public CleanupScheduleTasks As Boolean = False
    Public CleanupStoredProfiles As Boolean = False
    Public CleanupWorkerFiles As Boolean = False
    Public UninstallProduct As Boolean = False
    Public CleanUpEntireDatabase As Boolean = False

End Class
End Namespace
