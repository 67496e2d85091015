''' <summary>
''' Declares a class with no members, so its instances hold no state or behavior.
''' </summary>
Class GMLog
End Class
