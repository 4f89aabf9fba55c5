''' <summary>
''' Type of a configuration value. The values are the ids of the configType rows that name these
''' types, since SysSetProfile(name, Object) stores those ids.
''' </summary>
Public Enum CProfileValueType
    type_undefined = 0
    type_int = 1
    type_double = 2
    type_boolean = 3
    type_string = 4
End Enum
