' Stand-in for the Outlook object model (a host program that is not rebuilt here): the enum values
' that the sync library uses, with the numbers the object model gives them.
Public Enum OlItemType
    olMailItem = 0
    olAppointmentItem = 1
    olContactItem = 2
    olTaskItem = 3
    olJournalItem = 4
End Enum

Public Enum OlDefaultFolders
    olFolderInbox = 6
    olFolderCalendar = 9
    olFolderContacts = 10
    olFolderTasks = 13
    olFolderDrafts = 16
End Enum

Public Enum OlUserPropertyType
    olText = 1
End Enum

Public Enum OlTaskStatus
    olTaskInProgress = 1
    olTaskComplete = 2
End Enum

Public Enum OlDaysOfWeek
    olSunday = 1
    olMonday = 2
    olTuesday = 4
    olWednesday = 8
    olThursday = 16
    olFriday = 32
    olSaturday = 64
End Enum

Public Enum OlRecurrenceType
    olRecursDaily = 0
    olRecursWeekly = 1
    olRecursMonthly = 2
    olRecursMonthNth = 3
    olRecursYearly = 5
    olRecursYearNth = 6
End Enum

Public Enum OlBodyFormat
    olFormatPlain = 1
    olFormatHTML = 2
End Enum

Public Delegate Sub ItemEvents_10_CloseEventHandler(ByRef Cancel As Boolean)
Public Delegate Sub ItemEvents_10_WriteEventHandler(ByRef Cancel As Boolean)
Public Delegate Sub ItemEvents_10_SendEventHandler(ByRef Cancel As Boolean)

''' <summary>The item events the sync library handles: each may be cancelled by a handler.</summary>
Public Interface ItemEvents_10_Event
    Event Close As ItemEvents_10_CloseEventHandler
    Event Write As ItemEvents_10_WriteEventHandler
    Event Send As ItemEvents_10_SendEventHandler
End Interface
