Public Enum OpenState
    ''' <summary>
    ''' Being first, NotFound equals 0, so an unassigned OpenState reads as NotFound.
    ''' </summary>
    NotFound
    OpenedAsSearch
    OpenedAsPlace
End Enum
Public Enum AddressType
    NotFound
    Folder
    Document
End Enum
Public Enum SearchAction
    Find
    Change
    Undo
    Fail
End Enum
Public Enum SearchTechnique
    Normal
    RegularExpression
End Enum
Public Enum SessionState
    Found
    Changed
    Undone
    LoggedUndo
End Enum
Public Enum BackupState
    ''' <summary>
    ''' None equals 0, making it the default BackupState.
    ''' </summary>
    None
    Save
    Restore
End Enum
