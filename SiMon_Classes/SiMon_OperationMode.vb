Option Strict On
Option Explicit On

''' <summary>
''' Edit is 0 and is the default. ReadOnly needs brackets because it is a Visual Basic keyword.
''' </summary>
Public Enum SiMon_OperationMode
    Edit
    EditStoredInNewlyCreatedFile
    EditStoredInSameFile
    EditStoredInSameFileAndDeleteOldFile

    ''' <summary>
    ''' used, when loading checklists that should not be changed or saved later
    ''' no FILE is not actualy the right word.. but for now we are lazy
    ''' </summary>
    NO_FILE
    ''' <summary>
    ''' used, when loading checklists that should not be changed or saved later
    ''' </summary>
    [ReadOnly]
End Enum
