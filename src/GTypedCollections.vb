''' <summary>
''' Names GGenericCollection for each element type so callers can declare it without type arguments;
''' each subclass adds no members, and since it declares no constructors it gets only a
''' parameterless one.
''' </summary>
Public Class GCollectionLong
    Inherits GGenericCollection(Of Long)
End Class

Public Class GCollectionInteger
    Inherits GGenericCollection(Of Integer)
End Class

Public Class GCollectionString
    Inherits GGenericCollection(Of String)
End Class

Public Class GCollectionDouble
    Inherits GGenericCollection(Of Double)
End Class

Public Class GCollectionBoolean
    Inherits GGenericCollection(Of Boolean)
End Class

Public Class GCollectionGBString
    Inherits GGenericCollection(Of GBString)
End Class

Public Class GCollectionGMessage
    Inherits GGenericCollection(Of GMessage)
End Class

Public Class GCollectionGBDate
    Inherits GGenericCollection(Of GBDate)
End Class

Public Class GCollectionGBDouble
    Inherits GGenericCollection(Of GBDouble)
End Class
