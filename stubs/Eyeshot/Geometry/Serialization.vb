' Stand-in for devDept.Eyeshot, written from the program's callers (devDept.Serialization).

Namespace devDept.Serialization

    ''' <summary>How a file is serialised (only carried by the file writer's parameters).</summary>
    Public Enum serializationType As Byte
        Standard = 0
    End Enum

End Namespace
