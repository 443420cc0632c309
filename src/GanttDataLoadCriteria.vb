''' <summary>
''' Load* fields hold the requested settings and Loaded* fields sit beside them as matching pairs;
''' keep each pair in step when adding an option. DataSets and lists start empty, never Nothing.
''' </summary>
Public Class GanttDataLoadCriteria
    Public From As Date                                 ' Date from which we want to retrieve schedules
    Public [To] As Date                                      ' Date to which we want to retrieve schedules
    Public ForceReload As Boolean
    Public LoadCompletionInfo As Boolean     ' Tells if we want to load information about the completed operation for the specified schedules.
    Public VisibleDay As Date
    Public LoadedFrom, LoadedTo As Date
    Public LoadedCompletionInfo As Boolean
    Public LoadDependencies As Boolean
    Public LoadedDependencies As Boolean

    Public dtsBCSchedules As New DataSet
    Public dtsWCResource As New DataSet
    Public dtsDependencies As New DataSet

    Public LoadBatchCardStatus As New List(Of Long)
    Public LoadedBatchCardStatus As New List(Of Long)

    Public LoadWorkCentres As New List(Of Long)
    Public LoadedWorkCentres As New List(Of Long)

End Class
