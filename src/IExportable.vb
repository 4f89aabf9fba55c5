''' <summary>
''' Marks records that can be exported; CDbSessionObject implements it.
''' </summary>
Public Interface IExportable
End Interface
