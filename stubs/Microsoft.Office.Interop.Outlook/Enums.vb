' Stand-in for Outlook's interop assembly (Microsoft.Office.Interop.Outlook) that keeps its data in one XML file.
' This file: the enumerations, with the values of the real interop assembly (olNone is an addition the callers use).
Namespace Microsoft.Office.Interop.Outlook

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
        olTaskNotStarted = 0
        olTaskInProgress = 1
        olTaskComplete = 2
    End Enum

    Public Enum OlRecurrenceType
        olRecursDaily = 0
        olRecursWeekly = 1
        olRecursMonthly = 2
        olRecursMonthNth = 3
        olRecursYearly = 5
        olRecursYearNth = 6
    End Enum

    <Flags>
    Public Enum OlDaysOfWeek
        olNone = 0
        olSunday = 1
        olMonday = 2
        olTuesday = 4
        olWednesday = 8
        olThursday = 16
        olFriday = 32
        olSaturday = 64
    End Enum

    Public Enum OlBodyFormat
        olFormatPlain = 1
        olFormatHTML = 2
    End Enum

End Namespace
