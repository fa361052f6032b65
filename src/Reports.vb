''' <summary>
''' Type of output for the report
''' </summary>
Public Enum ReportOutputType
    ''' <summary>
    ''' Values are implicit: PDF = 0, HTM = 1, TXT = 2; reordering changes them.
    ''' </summary>
    PDF
    HTM
    TXT
End Enum

''' <summary>
''' Type of file to return
''' </summary>
Public Enum ReportReturnFile
    Physical    'This creates a physical file that we can then download to the user
    Virtual     'This returns a virtual file from memory to the user
End Enum
