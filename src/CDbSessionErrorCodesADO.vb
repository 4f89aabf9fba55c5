''' <summary>
''' Kind of the last failure of a CDbSession; an OleDbException stores its ErrorCode here instead.
''' </summary>
Public Enum CDbSessionErrorCodesADO
    Concurrency = 1
    Other = 2
End Enum
