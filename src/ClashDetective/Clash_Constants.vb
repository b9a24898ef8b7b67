Namespace ClashDetective
Public Enum ClashType
    Hard        ' Actual geometric intersection
    Clearance   ' Distance violation
    Duplicate   ' Same Element IDs
    TimeBased   ' Schedule conflicts (requires 4D)
End Enum

''' <summary>
''' Unset ClashStatus fields default to NewClash, the zero value.
''' </summary>
Public Enum ClashStatus
    NewClash
    Active
    Reviewed
    Approved
    Resolved
End Enum
End Namespace
