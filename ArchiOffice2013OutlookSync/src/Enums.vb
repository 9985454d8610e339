''' <summary>
''' What save does with a record: BoNew inserts it, Dirty updates it. Clean, the default, writes
''' nothing for the record itself, so a Contact whose state was never assigned is not inserted again.
''' </summary>
Public Enum BoState
    Clean
    BoNew
    Dirty
End Enum

''' <summary>
''' Which side's values win when a database record and its Outlook item are merged.
''' </summary>
Public Enum Enm_RecordPeriority
    None
    ArchiOffice
    Outlook
End Enum

''' <summary>
''' What the tool asks of a single record.
''' </summary>
Public Enum Enm_Operation
    Add
End Enum

''' <summary>
''' Event types; the numbers are those of the event_type ids (see gf_GetEventTypeID).
''' </summary>
Public Enum gEventType
    Milestone = 1
    Todo = 2
    Appointment = 3
    Submittal = 4
    RFI = 5
End Enum

''' <summary>
''' Communication types as stored in system_type_id and item_image of the communications rows.
''' </summary>
Public Enum gCommunicationType
    BusinessPhone = 1
    Business2 = 2
    Mobile = 3
    EMail = 4
    FAX = 5
    HomePhone = 6
    Pager = 7
    Main_Phone = 8
    WebSite = 9
End Enum
